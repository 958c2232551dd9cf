Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Xunit

''' <summary>Jobs 6-9 and 17 (walk, run, flash-step, wall and water, while running), driven as the game drives them.</summary>
Public Class MovementJobTests
    ''' <summary>
    ''' These are game control indices for sprint, jump, attack, aim, move forward and duck;
    ''' ReleaseAll lets go of exactly these six.
    ''' </summary>
    Private Const Sprint = 21, Jump = 22, Attack = 24, Aim = 25, MoveUp = 32, Duck = 36

    ''' <summary>
    ''' The property is read on each access, so after StartScript begins a new game it yields that
    ''' game's player ped.
    ''' </summary>
    Private Shared ReadOnly Property Runner As Ped
        Get
            Return Host.Player.Character
        End Get
    End Property

    ''' <summary>
    ''' Counts the running copies of the trail effect. The run attaches these, so a count above zero
    ''' means run mode is active.
    ''' </summary>
    Private Shared Function Trails() As Integer
        Return Enumerable.Count(Host.ActiveLoopedEffects.Values, Function(n) n = "scr_tennis_ball_trail")
    End Function

    Private Shared Function Playing(dict As String, anim As String) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, Runner, dict, anim, 3)
    End Function

    ''' <summary>
    ''' Splitting on boom.wav yields one piece more than its occurrences, so a log with two booms
    ''' gives 3, and boom2.wav or boom3.wav do not match. Passing an earlier snapshot lets a caller
    ''' compare the counts before and after.
    ''' </summary>
    Private Shared Function Booms(Optional log As String = Nothing) As Integer
        Return If(log, IO.File.ReadAllText(Folder & "log.txt")).Split({"boom.wav"}, StringSplitOptions.None).Length
    End Function

    ''' <summary>
    ''' Held controls stay down across frames until ReleaseControl, which ReleaseAll calls for every
    ''' constant above.
    ''' </summary>
    Private Shared Sub Hold(ParamArray controls As Integer())
        For Each c In controls
            Host.HoldControl(c)
        Next
    End Sub

    Private Shared Sub ReleaseAll()
        For Each c In {Sprint, Jump, Attack, Aim, MoveUp, Duck}
            Host.ReleaseControl(c)
        Next
    End Sub

    <Fact>
    Public Sub WalkModeKeyAndCrouchStopTheRunAndSprintCancelsIt()
        StartScript()
        WearRedSuit()
        ' Ctrl+N toggles walk mode. With it on, moving forward for 20 frames starts no trails and
        ' covers under half a metre.
        Host.KeyDown(Keys.LControlKey)
        Host.PressKey(Keys.N)
        Host.KeyUp(Keys.LControlKey)
        Assert.Contains("Walk mode: ON", Host.Subtitles)
        Hold(MoveUp)
        Host.RunFrames(20)
        Assert.Equal(0, Trails())
        Assert.True(Runner.Position.Y < 0.5)

        ' Sprint overrides walk mode: trails appear and the runner passes 2 m.
        Hold(Sprint)
        Host.RunFrames(20)
        Assert.True(Trails() > 0 AndAlso Runner.Position.Y > 2, "sprint cancels walk mode: the run starts")

        ReleaseAll()
        ' The 60 idle frames let the run end before the crouch, and the subtitles are cleared so
        ' the check sees only what the crouch shows.
        Host.RunFrames(60)
        Host.Subtitles.Clear()
        Host.PressControl(Duck)
        Host.RunFrames(2)
        Assert.Equal({"Walk mode: ON"}, Host.Subtitles)
        ' The distance is measured from here because the earlier run left the runner north of the
        ' start.
        Dim y = Runner.Position.Y
        Hold(MoveUp)
        Host.RunFrames(20)
        Assert.Equal(0, Trails())
        Assert.True(Runner.Position.Y - y < 0.5)
    End Sub

    <Fact>
    Public Sub RunModeTiersEffectsCameraAndSkidStop()
        StartScript()
        WearRedSuit()
        Hold(MoveUp)
        Dim lines = 0
        ' Drawn lines are summed over the 30 frames, so rays in any single frame satisfy the
        ' small-rays check.
        For i = 1 To 30
            Host.RunFrame()
            lines += Host.DrawnLines
        Next
        Assert.True(Trails() > 0, "bone trails")
        Assert.True(lines > 0, "small rays")
        Assert.Contains("Helicopter_Wind_Idle", Host.PlayingSounds.Values)
        Assert.Equal({"MP_Celeb_Win_Out"}, Host.ScreenEffects)
        Assert.Null(World.RenderingCamera)
        Assert.True(Runner.Position.Y > 1)

        ' Each tier changes the screen effect. Forward alone gives MP_Celeb_Win_Out with no script
        ' camera, adding sprint gives MP_Celeb_Win and a 72–75 degree camera, and adding aim gives
        ' RaceTurbo, a 90–100 degree view and the boom sounds.
        Hold(Sprint)
        Host.RunFrames(30)
        Assert.Equal({"MP_Celeb_Win"}, Host.ScreenEffects)
        Assert.Contains("Woosh_01", Host.PlayingSounds.Values)
        Assert.InRange(World.RenderingCamera.FieldOfView, 72.0F, 75.0F)

        Hold(Aim)
        Host.RunFrames(30)
        Assert.Equal({"RaceTurbo"}, Host.ScreenEffects)
        Assert.InRange(World.RenderingCamera.FieldOfView, 90.0F, 100.0F)
        ' This log snapshot is kept so that the run at 220 can prove a new boom.wav was written.
        Dim log = IO.File.ReadAllText(Folder & "log.txt")
        Assert.Contains("boom.wav", log)
        Assert.Contains("boom3.wav", log)

        ' Letting go ends every tier at once. The skid animation and sound start, wind and woosh
        ' stop, trails, effects and camera go, and time returns to normal; 70 more frames bring
        ' the runner to rest.
        ReleaseAll()
        Host.RunFrames(10)
        Assert.True(Playing("move_m@generic", "rstop_l") OrElse Playing("move_m@generic", "rstop_r"), "skid stop")
        Assert.Contains("FBI_HEIST_SETUP_1_Car_Park_Skid_CR", Host.PlayingSounds.Values)
        Assert.DoesNotContain("Woosh_01", Host.PlayingSounds.Values)
        Assert.DoesNotContain("Helicopter_Wind_Idle", Host.PlayingSounds.Values)
        Assert.Equal(0, Trails())
        Assert.Empty(Host.ScreenEffects)
        Assert.Null(World.RenderingCamera)
        Assert.Equal(1.0F, Game.TimeScale)
        Host.RunFrames(70)
        Assert.Equal(0.0F, Runner.Velocity.Length())

        ' Aiming while standing slows time to 0.1, and it returns to 1 within two frames of
        ' release.
        Hold(Aim)
        Host.RunFrames(30)
        Assert.Equal(0.1F, Game.TimeScale, 3)
        ReleaseAll()
        Host.RunFrames(2)
        Assert.Equal(1.0F, Game.TimeScale)

        ' A punch while running draws the hand rays (700 lines a frame) and the body rays on its victim (810).
        Host.CreatePed(Runner.Position + New Vector3(0, 15, 0))
        Hold(MoveUp, Sprint)
        Host.RunFrames(10)
        Assert.Contains("Helicopter_Wind_Idle", Host.PlayingSounds.Values) ' the next run starts the wind again
        Assert.True(Booms() > Booms(log), "and its boom")
        Host.PressControl(Attack)
        ' The peak per frame is checked, not the sum. 700 hand lines plus 810 body lines make
        ' 1510, so only a frame that draws both sets passes 1500.
        Dim most = 0
        For i = 1 To 60
            Host.RunFrame()
            most = System.Math.Max(most, Host.DrawnLines)
        Next
        Assert.True(most > 1500, "hand and body rays: " & most)
    End Sub

    <Fact>
    Public Sub FlashStepLaunchesAndFallsBackThenRollStop()
        StartScript()
        WearRedSuit()
        ' Thirty sprinting frames build speed before the jump triggers the flash-step.
        Hold(MoveUp, Sprint)
        Host.RunFrames(30)
        Host.PressControl(Jump)
        Dim top = 0.0F
        ' Up to 200 frames track the peak height, and the loop stops once the runner has passed 5
        ' m and dropped back below 2 m.
        For i = 1 To 200
            Host.RunFrame()
            top = System.Math.Max(top, Runner.Position.Z)
            If top > 5 AndAlso Runner.Position.Z < 2 Then Exit For
        Next
        Assert.True(top > 5, "launched: " & top)
        Assert.True(Runner.Position.Z < 2, "back down: " & Runner.Position.Z)
        Assert.Contains("boom2.wav", IO.File.ReadAllText(Folder & "log.txt"))
        ' Releasing the controls after the landing gives the roll stop instead of the skid.
        ReleaseAll()
        Host.RunFrames(8)
        Assert.True(Playing("skydive@parachute@", "land_roll"), "roll stop after the landing")
    End Sub

    <Fact>
    Public Sub WallRunClimbsTheWallAndWaterRunHovers()
        StartScript()
        WearRedSuit()
        ' The wall is 1 m thick (y 8 to 9) and 6 m tall across x −5 to 5, right in the runner's
        ' northward path.
        Host.AddWall(New Vector3(-5, 8, 0), New Vector3(5, 9, 6))
        Hold(MoveUp)
        Dim climbed = 0.0F
        For i = 1 To 150
            Host.RunFrame()
            ' Only heights taken in front of the face count, so the climb must happen on the wall
            ' rather than after crossing it.
            If Runner.Position.Y < 8 Then climbed = System.Math.Max(climbed, Runner.Position.Z)
        Next
        Assert.True(climbed > 5, "up the wall's face: " & climbed)
        Assert.True(Runner.Position.Y > 9, "over the wall")

        ' A new game drops the wall, so the water run is tested on its own.
        StartScript()
        WearRedSuit()
        ' The water covers y from 5 northward, so after 90 frames a runner past y 10 is over it.
        Host.SetWater(New Vector2(-50, 5), New Vector2(50, 500), 2)
        Hold(MoveUp, Sprint)
        Host.RunFrames(90)
        Assert.True(Runner.Position.Y > 10)
        Assert.InRange(Runner.Position.Z, 2.9F, 3.5F)
        Assert.Contains("cs_water_boat_Jetmax_bow", Host.ActiveLoopedEffects.Values)
        Assert.Contains("VEHICLE_WATER_SPLASH_HEAVY_SCRIPT", Host.PlayingSounds.Values)
        Assert.Contains("MULT_ASSAS_WATER_SPLASH_master", Host.PlayingSounds.Values)
        ReleaseAll()
        Host.RunFrames(10)
        ' Stopping on water uses the splash stop instead of the skid, nearly halts horizontal
        ' motion and ends the bow spray.
        Assert.False(Playing("move_m@generic", "rstop_l") OrElse Playing("move_m@generic", "rstop_r"), "splash stop, no skid")
        Assert.True(New Vector2(Runner.Velocity.X, Runner.Velocity.Y).Length() < 1)
        Assert.DoesNotContain("cs_water_boat_Jetmax_bow", Host.ActiveLoopedEffects.Values)
    End Sub

    ' The stand-in has no explosion source (IS_EXPLOSION_IN_SPHERE is never true), so only fire damage is driven.
    <Fact>
    Public Sub WhileRunningPedsAndEntitiesAreHandledHealthRegeneratesAndFireHurts()
        StartScript()
        WearRedSuit()
        ' Two peds fight the runner, one of them a cop, and a third stands by; after 110 frames
        ' exactly one marker is drawn.
        Dim hostile = Host.CreatePed(New Vector3(6, 0, 1)), cop = Host.CreatePed(New Vector3(-6, 0, 1), cop:=True)
        Host.CreatePed(New Vector3(6, -3, 1))
        hostile.Task.FightAgainst(Runner)
        cop.Task.FightAgainst(Runner)
        Host.RunFrames(110)
        Assert.Equal(1, Host.DrawnMarkers)

        ' A ped 15 m ahead and an empty car 35 m ahead lie on the run's path, so the run must
        ' knock one down and push the other past y 35.2.
        Dim inFront = Host.CreatePed(New Vector3(0, 15, 1)), car = Host.CreateVehicle(New Vector3(0, 35, 0.5), withDriver:=False)
        ' Health is set to 300 so that regeneration during the run shows as a rise above it.
        Runner.Health = 300
        Hold(MoveUp, Sprint)
        Host.RunFrames(70)
        Assert.True(inFront.IsRagdoll, "knocked down")
        Assert.True(car.Position.Y > 35.2, "car pushed: " & car.Position.Y)
        Assert.False(cop.IsInCombatAgainst(Runner), "cop held off while running")
        Assert.True(Runner.Health > 300, "regenerates")

        ReleaseAll()
        ' After the run, 170 idle frames are enough for the cop to return to combat.
        Host.RunFrames(170)
        Assert.True(cop.IsInCombatAgainst(Runner), "fights again after the run")

        Hold(MoveUp)
        Host.RunFrames(3)
        ' Three forward frames come first, then health is set to 450 so the burn shows as a drop
        ' from that value.
        Runner.Health = 450
        Native.Function.Call(Hash.START_ENTITY_FIRE, Runner)
        Host.RunFrames(50)
        Assert.True(Runner.Health < 450, "burns")
    End Sub

    <Theory>
    <InlineData(False, "32", "MP_Celeb_Win_Out")>
    <InlineData(False, "32,25", "MP_Celeb_Win_Out")>
    <InlineData(False, "32,21", "MP_Celeb_Win")>
    <InlineData(False, "32,21,25", "RaceTurbo")>
    <InlineData(True, "32,25", "MP_Celeb_Win")>
    <InlineData(True, "32,25,24", "RaceTurbo")>
    Public Sub SpeedTiersFollowSprintAndAimOrTheControllersShift(controller As Boolean, held As String, effect As String)
        ' On the keyboard, aim raises the tier only when sprint is also held. On a controller, aim
        ' takes sprint's place and attack takes the turbo step.
        StartScript()
        WearRedSuit()
        Host.UsingController = controller
        For run = 1 To 2 ' a second run at the same tier starts its effect again
            ' The comma list is parsed into control ids, and all of them are held together.
            Hold(held.Split(","c).Select(AddressOf Integer.Parse).ToArray())
            Host.RunFrames(30)
            Assert.Equal({effect}, Host.ScreenEffects)
            ReleaseAll()
            ' Ninety idle frames end the run, so the second pass starts fresh.
            Host.RunFrames(90)
        Next
    End Sub

    <Fact>
    Public Sub TurboAcceleratesOnlyWithinItsRun()
        StartScript()
        WearRedSuit()
        Dim speeds As New List(Of Single)
        For Each frames In {300, 40}
            ' Two turbo runs, 300 and then 40 frames long, are each sampled at frame 40. A second
            ' speed within 5% of the first shows the long run's acceleration did not carry over;
            ' for a first sample of 40 that means 38 to 42.
            Hold(MoveUp, Sprint, Aim)
            Host.RunFrames(40)
            speeds.Add(Runner.Velocity.Length())
            Host.RunFrames(frames - 40)
            ReleaseAll()
            Host.RunFrames(90)
        Next
        Assert.InRange(speeds(1), speeds(0) * 0.95F, speeds(0) * 1.05F)
    End Sub

    <Fact>
    Public Sub IsEntInAirMeasuresTheFeetAboveWhatIsBelow()
        Host.NewGame()
        Host.AddWall(New Vector3(10, 10, 0), New Vector3(12, 12, 4))
        Dim p = Host.CreatePed(New Vector3(0, 0, 1))
        ' A ped at z 1 or z 2 counts as grounded, and at 2.1 as airborne. A second argument of 1.5
        ' raises the bar, so 2.1 no longer counts.
        Assert.False(THelper.isEntInAir(p))
        p.Position = New Vector3(0, 0, 2)
        Assert.False(THelper.isEntInAir(p))
        p.Position = New Vector3(0, 0, 2.1F)
        Assert.True(THelper.isEntInAir(p))
        Assert.False(THelper.isEntInAir(p, 1.5))
        ' Above the 4 m wall top, height is measured from the wall rather than the ground, so 5.5
        ' is not in the air.
        p.Position = New Vector3(11, 11, 5.5F)
        Assert.False(THelper.isEntInAir(p))
        ' A golf ball placed 1.5 m up is airborne under the default rule.
        Dim prop = World.CreateProp(New Model("prop_golf_ball"), New Vector3(0, 0, 1.5F), False, False)
        Assert.True(THelper.isEntInAir(prop))
    End Sub

    <Fact>
    Public Sub TimedOutCountsFromTheLastReset()
        ' The timeout is shared state that resetTimeOut restarts and that is read on the real
        ' clock. 250 ms of sleep passes 200 but not 5000, and a fresh reset clears it again.
        THelper.resetTimeOut()
        Assert.False(THelper.timedOut(200))
        Threading.Thread.Sleep(250)
        Assert.True(THelper.timedOut(200))
        Assert.False(THelper.timedOut(5000))
        THelper.resetTimeOut()
        Assert.False(THelper.timedOut(200))
    End Sub

    Private Shared Sub Near(expected As Vector3, actual As Vector3)
        ' The 0.001 tolerance absorbs float rounding in the trigonometry.
        Assert.True(expected.DistanceTo(actual) < 0.001, $"expected {expected}, got {actual}")
    End Sub

    <Fact>
    Public Sub HeadingsAndDirectionsConvertBothWays()
        ' Heading 0 points north and grows counterclockwise, so 90 is west and −90 east.
        ' Converting back gives 270 for east, so headings come out non-negative, and the vector's
        ' length is ignored.
        Near(New Vector3(0, 1, 0), THelper.HeadingToDirection(0))
        Near(New Vector3(-1, 0, 0), THelper.HeadingToDirection(90))
        Near(New Vector3(1, 0, 0), THelper.HeadingToDirection(-90))
        Assert.Equal(270, THelper.directionToHeading(New Vector3(1, 0, 0)), 3)
        Assert.Equal(180, THelper.directionToHeading(New Vector3(0, -3, 0)), 3)
        For Each h In {0.0, 45.0, 135.0, 300.0}
            Assert.Equal(h, THelper.directionToHeading(THelper.HeadingToDirection(h)), 3)
        Next

        ' Rotation is pitch, roll and yaw in degrees. Yaw 180 faces south and pitch 60 tilts
        ' upward, giving y = −cos 60 = −0.5 and z = sin 60 = √0.75.
        Near(New Vector3(-1, 0, 0), THelper.RotationToDirection(New Vector3(0, 0, 90)))
        Near(New Vector3(0, 0, 1), THelper.RotationToDirection(New Vector3(90, 0, 0)))
        Near(New Vector3(0, -0.5F, CSng(System.Math.Sqrt(0.75))), THelper.RotationToDirection(New Vector3(60, 0, 180)))
        ' directionToRotation passes its second argument through as roll. East tilted 30° down
        ' returns yaw −90, not 270.
        Near(New Vector3(45, 7, 0), THelper.directionToRotation(New Vector3(0, 1, 1), 7))
        Near(New Vector3(-30, 0, -90), THelper.directionToRotation(New Vector3(CSng(System.Math.Sqrt(0.75)), 0, -0.5F), 0))
        Dim d = Vector3.Normalize(New Vector3(2, -1, 0.5F))
        Near(d, THelper.RotationToDirection(THelper.directionToRotation(d, 0)))

        ' headingDiff gives the first heading minus the second, wrapped to (−180, 180]. So 10 −
        ' 350 = −340 becomes 20, −690 becomes 30, 0 − 450 = −450 becomes −90, and 180 stays 180.
        Assert.Equal(20, THelper.headingDiff(10, 350), 3)
        Assert.Equal(-20, THelper.headingDiff(350, 10), 3)
        Assert.Equal(180, THelper.headingDiff(180, 0), 3)
        Assert.Equal(30, THelper.headingDiff(-690, 0), 3)
        Assert.Equal(-90, THelper.headingDiff(0, 450), 3)
    End Sub
End Class
