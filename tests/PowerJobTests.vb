Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports Xunit

''' <summary>
''' Jobs 13-16: heart attack, thrown lightning, disarm, vehicle hijack, driven as the game drives
''' them. The attack mode is chosen with its hotkey and fired with the controller's INPUT_DIVE
''' (lr -> kz(0)) or the keyboard's attack while running; the keyboard's quick tap of the menu
''' key always fires the super punch.
''' </summary>
Public Class PowerJobTests
    Private Const InputDive As Integer = 55

    ''' <summary>
    ''' Selects a mode by hotkey, waits three frames, then fires it the controller's way.
    ''' UsingController stays True afterwards, and later presses in the same test rely on that.
    ''' </summary>
    Private Shared Sub FireMode(hotkey As Keys)
        Host.PressKey(hotkey)
        Host.RunFrames(3)
        Host.UsingController = True
        Host.PressControl(InputDive)
        Host.RunFrame()
    End Sub

    ''' <summary>
    ''' Stops on wall-clock time rather than a frame count and returns the condition's final value,
    ''' so callers can assert the result directly.
    ''' </summary>
    Private Shared Function RunUntil(done As Func(Of Boolean), ms As Integer) As Boolean
        Dim until = Now.AddMilliseconds(ms)
        Do While Not done() AndAlso Now < until
            Host.RunFrame()
        Loop
        Return done()
    End Function

    ''' <summary>
    ''' Matches by prefix, so a prompt with anything appended still counts.
    ''' </summary>
    Private Shared Function Shown(text As String) As Boolean
        Return Host.DrawnText.Exists(Function(t) t.StartsWith(text))
    End Function

    ''' <summary>
    ''' The orb's trail effect stays active while the thrown lightning is held or in flight.
    ''' </summary>
    Private Shared Function OrbTrailRunning() As Boolean
        Return Host.ActiveLoopedEffects.ContainsValue("scr_tennis_ball_trail")
    End Function

    <Fact>
    Public Sub HeartAttackKillsAHumanInSight()
        StartScript()
        WearRedSuit()
        Dim victim = Host.CreatePed(New Vector3(0, 5, 1))
        Host.PressKey(Keys.D3)
        Host.RunFrames(3)
        Host.HoldControl(32) ' the keyboard fires the chosen mode with attack while running
        ' Two frames of forward movement put the runner into a run before the attack press.
        Host.RunFrames(2)
        Host.PressControl(24)
        Host.RunFrame()
        Host.ReleaseControl(32)
        Assert.True(RunUntil(Function() victim.IsDead, 4000))
    End Sub

    <Theory>
    <InlineData("beyond 10 m")>
    <InlineData("not human")>
    <InlineData("behind a wall")>
    Public Sub HeartAttackNeedsAHumanWithin10mInSight(rule As String)
        StartScript()
        WearRedSuit()
        ' The wall at y 2.4 to 2.6 stands between the player at the origin and the ped at 5 m; the
        ' far case places the ped at 12 m instead.
        If rule = "behind a wall" Then Host.AddWall(New Vector3(-2, 2.4F, 0), New Vector3(2, 2.6F, 3))
        Dim ped = Host.CreatePed(New Vector3(0, If(rule = "beyond 10 m", 12, 5), 1), human:=rule <> "not human")
        FireMode(Keys.D3)
        Host.RunFor(1500)
        ' Whichever rule fails, the ped keeps full health and the player has not moved from the
        ' start.
        Assert.Equal(200, ped.Health)
        Assert.True(Game.Player.Character.Position.DistanceTo(New Vector3(0, 0, 1)) < 0.5F)
    End Sub

    <Fact>
    Public Sub ThrownLightningFliesToTheTargetHurtsWhatIsNearAndIsReleased()
        StartScript()
        WearRedSuit()
        ' The car lies about 4.6 m from the target and the bystander 10.5 m away, so the damage
        ' radius falls between the two.
        Dim target = Host.CreatePed(New Vector3(1.5F, 8, 1))
        Dim car = Host.CreateVehicle(New Vector3(-3, 9, 0.5F), withDriver:=False)
        Dim bystander = Host.CreatePed(New Vector3(-9, 8, 1))
        FireMode(Keys.D4)
        Assert.True(RunUntil(Function() target.Health < 200, 3000))
        Assert.True(RunUntil(Function() Not OrbTrailRunning(), 2000))
        Host.RunFrames(10)
        Assert.Equal(50, target.Health)
        Assert.True(target.Position.DistanceTo(New Vector3(1.5F, 8, 1)) > 0.5F)
        Assert.True(car.EngineHealth < 0)
        Assert.Equal(200, bystander.Health)
        Assert.Equal(1.0F, Game.TimeScale)
        ' After the release, time runs normally and no prop, the orb included, remains within 30
        ' m.
        Assert.Empty(World.GetNearbyProps(Game.Player.Character.Position, 30))
    End Sub

    <Fact>
    Public Sub ThrownLightningIsReleasedWhenNotThrownWithin3s()
        StartScript()
        WearRedSuit()
        Host.AnimationLength = 100 ' the wind-up never reaches the throw
        FireMode(Keys.D4)
        Host.RunFor(1500)
        Assert.True(OrbTrailRunning())
        ' After 1.5 s the orb is still active and time runs at 0.55. Within a further 2.5 s it
        ' must be released, with time back at 1.
        Assert.Equal(0.55F, Game.TimeScale)
        Assert.True(RunUntil(Function() Not OrbTrailRunning(), 2500))
        Host.RunFrame()
        Assert.Equal(1.0F, Game.TimeScale)
        Host.PressControl(InputDive) ' released: the power can fire again
        Host.RunFrames(3)
        Assert.True(OrbTrailRunning())
    End Sub

    <Fact>
    Public Sub DisarmPromptAndPunchTakeTheWeapon()
        StartScript()
        WearRedSuit()
        Dim armed = Host.CreatePed(New Vector3(0, 6, 1))
        armed.Weapons.Give(WeaponHash.Pistol, 10, True, True)
        Host.RunFrames(2)
        ' An armed ped at 6 m shows the prompt. Once the weapon is taken the prompt goes, since
        ' the ped is now unarmed.
        Assert.True(Shown("R - Disarm target"))
        Host.PressKey(Keys.R)
        Assert.True(RunUntil(Function() armed.Weapons.Current.Hash = WeaponHash.Unarmed, 2000))
        Host.RunFor(1000)
        Assert.Equal(WeaponHash.Unarmed, armed.Weapons.Current.Hash)
        Assert.False(Shown("R - Disarm target"))
    End Sub

    <Theory>
    <InlineData("sultan", 12, 0.5F)>
    <InlineData("buzzard", 40, 4)> ' in the air: reached from 75 m on every frame, not only when the target is looked for
    Public Sub HijackDashesToTheDoorThrowsTheDriverOutAndSeatsThePlayer(model As String, y As Single, z As Single)
        StartScript()
        WearRedSuit()
        ' The helicopter sits 40 m ahead at a height of 4 m, and the car 12 m ahead on the ground.
        Dim car = Host.CreateVehicle(New Vector3(0, y, z), model)
        Dim driver = car.GetPedOnSeat(VehicleSeat.Driver)
        Host.RunFrames(5)
        Assert.True(Shown("F - Hijack"))
        Host.PressKey(Keys.F)
        ' Three frames after F, the player must be seated, the driver thrown out and ragdolled,
        ' and the prompt gone.
        Host.RunFrames(3)
        Assert.Same(car, Game.Player.Character.CurrentVehicle)
        Assert.Null(driver.CurrentVehicle)
        Assert.True(driver.IsRagdoll)
        Assert.False(Shown("F - Hijack"))
    End Sub

    <Theory>
    <InlineData("unarmed ped at 6 m")>
    <InlineData("armed ped at 12 m")>
    <InlineData("car at 25 m")>
    Public Sub DisarmAndHijackPromptsKeepToTheirRules(what As String)
        StartScript()
        WearRedSuit()
        Dim car As Vehicle = Nothing, ped As Ped = Nothing
        ' Each case breaks one rule. The unarmed ped has no weapon to take, the armed ped is 12 m
        ' away, and the car is 25 m away, beyond the 12 m that works for a ground car in the
        ' hijack test.
        If what.StartsWith("car") Then
            car = Host.CreateVehicle(New Vector3(0, 25, 0.5F))
        Else
            ped = Host.CreatePed(New Vector3(0, If(what.StartsWith("armed"), 12, 6), 1))
            If what.StartsWith("armed") Then ped.Weapons.Give(WeaponHash.Pistol, 10, True, True)
        End If
        Host.RunFrames(2)
        Assert.False(Shown("R - Disarm target"))
        Assert.False(Shown("F - Hijack"))
        ' Both keys are pressed anyway, and nothing may move the player, seat them or take the
        ' weapon.
        Host.PressKey(Keys.R)
        Host.PressKey(Keys.F)
        Host.RunFor(1000)
        Assert.Null(Game.Player.Character.CurrentVehicle)
        Assert.True(Game.Player.Character.Position.DistanceTo(New Vector3(0, 0, 1)) < 0.5F)
        If what.StartsWith("armed") Then Assert.Equal(WeaponHash.Pistol, ped.Weapons.Current.Hash)
    End Sub
End Class
