Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports Xunit

''' <summary>Attack mode, super punch, melee combos and tornado, driven as the game drives them.</summary>
Public Class AttackJobTests
    ''' <summary>
    ''' Game control indices passed to Host.PressControl, HoldControl and ReleaseControl; the tests
    ''' below also pass 32 and 21 as bare numbers.
    ''' </summary>
    Private Const INPUT_ATTACK As Integer = 24, INPUT_AIM As Integer = 25, INPUT_PICKUP As Integer = 38, INPUT_DIVE As Integer = 55

    ''' <summary>Plays until cond holds or ms passed; whether it held.</summary>
    Private Shared Function RunUntil(cond As Func(Of Boolean), ms As Integer) As Boolean
        ' The deadline is taken from the wall clock, not a frame count; the condition is checked
        ' before each frame, so one that already holds returns True without running any frame.
        Dim until = Now.AddMilliseconds(ms)
        Do Until cond()
            If Now > until Then Return False
            Host.RunFrame()
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Holding E opens the attack-mode menu with time slowed to 0.1. A mouse move of 0.06 moves the
    ''' selection from Supersonic Punch to Tornado. Releasing E closes the menu, restores time scale
    ''' 1 and saves attackMode=2.
    ''' </summary>
    <Fact>
    Public Sub AttackModeMenuHeldOpensMovesWithTheMouseAndSavesOnRelease()
        StartScript()
        WearRedSuit()
        Dim bystander = Host.CreatePed(New Vector3(0, 5, 1))
        Host.KeyDown(Keys.E)
        ' 400 ms of holding must count as a hold and not a tap: the menu is drawn and the time
        ' scale is already 0.1.
        Host.RunFor(400)
        Assert.Contains(Host.DrawnText, Function(t) t.StartsWith("> Supersonic Punch"))
        Assert.Equal(0.1F, Game.TimeScale)
        Host.MoveMouse(0, 0.06F)
        Host.RunFrame()
        Host.KeyUp(Keys.E)
        Host.RunFrame()
        Assert.Contains(Host.DrawnText, Function(t) t.StartsWith("> Tornado"))
        ' Within 30 frames after the release, the menu text must be gone.
        Host.RunFrames(30)
        Assert.Empty(Host.DrawnText.FindAll(Function(t) t.StartsWith("Attack mode")))
        Assert.Equal(1.0F, Game.TimeScale)
        Assert.Contains("attackMode=2", Settings())
        Assert.Equal(200, bystander.Health) ' choosing is not a tap: nothing fires
    End Sub

    ''' <summary>
    ''' A tap of E with a ped 5 m ahead must dash the player to within 2.5 m of it. Within 500 ms
    ''' after the first damage, the victim must be down to 50 health or less and thrown past y = 6.
    ''' </summary>
    <Fact>
    Public Sub SuperPunchTapDashesToTheTargetAndThrowsIt()
        StartScript()
        WearRedSuit()
        Dim victim = Host.CreatePed(New Vector3(0, 5, 1))
        ' The same three frames after which the crosshair test below looks for a target marker.
        Host.RunFrames(3)
        Host.PressKey(Keys.E)
        Assert.True(RunUntil(Function() victim.Health < 200, 3000))
        Assert.True(Game.Player.Character.Position.DistanceTo(victim.Position) < 2.5F, "the dash reached the target")
        Host.RunFor(500)
        Assert.True(victim.Health <= 50)
        Assert.True(victim.Position.Y > 6, "the victim flies away")
        ' A turbo run (move, sprint and aim held) that has stopped leaves the tap working.
        For Each c In {32, 21, INPUT_AIM} : Host.HoldControl(c) : Next
        Host.RunFrames(30)
        For Each c In {32, 21, INPUT_AIM} : Host.ReleaseControl(c) : Next
        ' The second ped is placed 5 m ahead of wherever the run left the player, so the tap must
        ' find a new target after the controls are released.
        Host.RunFrames(120)
        Dim another = Host.CreatePed(Game.Player.Character.Position + New Vector3(0, 5, 0))
        Host.RunFrames(3)
        Host.PressKey(Keys.E)
        Assert.True(RunUntil(Function() another.Health < 200, 3000), "punches after a turbo run")
    End Sub

    ''' <summary>
    ''' When not running, the attack control must land a blow on the ped 1.2 m ahead within 2 s. Ten
    ''' frames later the victim must be ragdolled and pushed past y = 1.4.
    ''' </summary>
    <Fact>
    Public Sub MeleeAttackWhenNotRunningHitsThePedInFront()
        StartScript()
        WearRedSuit()
        Dim victim = Host.CreatePed(New Vector3(0, 1.2F, 1))
        Host.RunFrames(3)
        Host.PressControl(INPUT_ATTACK)
        Assert.True(RunUntil(Function() victim.Health < 200, 2000))
        Host.RunFrames(10)
        Assert.True(victim.Position.Y > 1.4F, "the blow pushes the victim")
        Assert.True(victim.IsRagdoll)
    End Sub

    ''' <summary>
    ''' D2 selects Tornado, the mode that the hotkey test saves as attackMode=2. After 3 s, the
    ''' player must circle within 5 m of the target, and the ped and car about 3 to 4 m from it must
    ''' be above z = 3. The ped about 53 m away must stay exactly where it was.
    ''' </summary>
    <Fact>
    Public Sub TornadoSpinsAroundTheTargetLiftsWhatIsNearAndEndsAfterSevenSeconds()
        StartScript()
        WearRedSuit()
        Host.PressKey(Keys.D2)
        Dim target = Host.CreatePed(New Vector3(0, 5, 1))
        Dim near = Host.CreatePed(New Vector3(3, 6, 1))
        Dim car = Host.CreateVehicle(New Vector3(-3, 7, 0.5F), withDriver:=False)
        Dim far = Host.CreatePed(New Vector3(40, 40, 1))
        ' The controller's dive fires the chosen mode (lr), standing or running.
        Host.UsingController = True
        Host.RunFrames(3)
        Host.PressControl(INPUT_DIVE)
        ' Start is taken before the 3 s run, so the 6.5 to 7.5 s window is measured from the dive
        ' and includes those 3 s.
        Dim start = Now
        Host.RunFor(3000)
        Assert.NotNull(World.RenderingCamera)
        Assert.True(Game.Player.Character.Position.DistanceTo(New Vector3(0, 5, 1)) < 5, "the player runs around the target")
        Assert.True(target.Position.Z > 3 AndAlso near.Position.Z > 3 AndAlso car.Position.Z > 3, "what is near is lifted")
        Assert.Equal(New Vector3(40, 40, 1), far.Position)
        ' The end of the tornado is seen as the scripted camera being switched off; afterwards the
        ' player must stand exactly at (0, 0, 1).
        Assert.True(RunUntil(Function() World.RenderingCamera Is Nothing, 5000))
        Assert.InRange((Now - start).TotalSeconds, 6.5, 7.5)
        Assert.Equal(New Vector3(0, 0, 1), Game.Player.Character.Position)
        Assert.True(RunUntil(Function() near.Position.Z < 1.5F, 5000), "released, it falls back")
    End Sub

    ' Rules

    <Fact>
    Public Sub TornadoEndsWhenThePlayerDiesSoTheRespawnStands()
        StartScript()
        WearRedSuit()
        Host.PressKey(Keys.D2)
        Host.CreatePed(New Vector3(0, 5, 1))
        Host.UsingController = True
        Host.RunFrames(3)
        Host.PressControl(INPUT_DIVE)
        Host.RunFor(1000)
        Dim player = Game.Player.Character
        player.Health = 0
        Host.RunFrames(2)
        Assert.Null(World.RenderingCamera)
        player.Position = New Vector3(100, 100, 1) ' the game brings the player back elsewhere
        player.Health = 200
        Host.RunFor(1000)
        Assert.Equal(New Vector3(100, 100, 1), player.Position)
    End Sub

    ''' <summary>
    ''' After D4, each press of the pickup control with the controller steps the mode: the first
    ''' press shows Supersonic Punch and the second shows Tornado.
    ''' </summary>
    <Fact>
    Public Sub ControllerCycleWrapsFromThrownLightningToSuperMelee()
        StartScript()
        WearRedSuit()
        Host.PressKey(Keys.D4)
        Host.UsingController = True
        Host.PressControl(INPUT_PICKUP)
        Host.RunFrames(2)
        Assert.Equal("Attack mode: Supersonic Punch", Host.Subtitles.Last())
        Host.PressControl(INPUT_PICKUP)
        Host.RunFrames(2)
        Assert.Equal("Attack mode: Tornado", Host.Subtitles.Last())
    End Sub

    ''' <summary>
    ''' Drives THelper.TMeleeAttack directly, without the script. Only the ped 1.2 m in front may be
    ''' hit. The ped 1 m behind and the ped 2.5 m out, beyond the 1.5 radius, must keep 200 health.
    ''' </summary>
    <Fact>
    Public Sub MeleeHitWindowHitsOnlyInFrontWithinRadiusAtHitTime()
        Host.NewGame()
        Dim user = Game.Player.Character
        Dim front = Host.CreatePed(New Vector3(0, 1.2F, 1)), behind = Host.CreatePed(New Vector3(0, -1, 1)), beyond = Host.CreatePed(New Vector3(0, 2.5F, 1))
        Dim m As New THelper.TMeleeAttack(user) With {.anim = "punch", .hitTime = 0.5, .endTime = 0.9, .radius = 1.5, .hitDir = Vector3.RelativeFront}
        m.setAnimSet("melee_dict")
        m.attack(Nothing, Vector3.RelativeFront)
        ' Each pass runs a frame, reads the animation time and ticks. The loop leaves on the first
        ' frame whose time reaches hitTime 0.5, so the hit must land in that same tick and never
        ' earlier.
        Do
            Host.RunFrame()
            Dim t = THelper.anim_getAnimTime(user, "melee_dict", "punch")
            m.tick()
            If t < m.hitTime Then Assert.Equal(200, front.Health) Else Exit Do
        Loop
        Assert.True(front.Health < 200)
        Assert.Equal(200, behind.Health)
        Assert.Equal(200, beyond.Health)
    End Sub

    ''' <summary>
    ''' While aim is held, an attack press must not start a melee: a full second later, the ped 1.2
    ''' m ahead still has 200 health.
    ''' </summary>
    <Fact>
    Public Sub MeleeIsNotStartedWhileAiming()
        StartScript()
        WearRedSuit()
        Dim victim = Host.CreatePed(New Vector3(0, 1.2F, 1))
        Host.HoldControl(INPUT_AIM)
        Host.RunFrames(3)
        Host.PressControl(INPUT_ATTACK)
        Host.RunFor(1000)
        Host.ReleaseControl(INPUT_AIM)
        Assert.Equal(200, victim.Health)
    End Sub

    ''' <summary>
    ''' With D1's mode, a ped at 15 m is marked and one at 25 m is not. With D4's mode, the ped at
    ''' 25 m is still marked.
    ''' </summary>
    <Theory>
    <InlineData(Keys.D1, 15, True)>
    <InlineData(Keys.D1, 25, False)>
    <InlineData(Keys.D4, 25, True)>
    Public Sub CrosshairTargetIsDroppedBeyond20mForTheSuperPunchOnly(modeKey As Keys, distance As Integer, marked As Boolean)
        StartScript()
        WearRedSuit()
        Host.PressKey(modeKey)
        Host.CreatePed(New Vector3(0, distance, 1))
        Host.RunFrames(3)
        ' Any drawn marker counts as marked, since the assertion only checks that the stub's
        ' marker counter is above zero.
        Assert.Equal(marked, Host.DrawnMarkers > 0)
    End Sub
End Class
