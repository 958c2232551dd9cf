Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class TFlash
    Inherits Script

    Dim dc, de, dg As THelper.TAnimDict
    Private dl As Boolean
    Private Shared dt As String
    Private Shared B9AAA As Short

    Private dy As DateTime
    Private Shared ec As Random
    Private CBAA1 As Boolean
    Private eh As DateTime
    Private em As Double = 0.1
    Private fg As Boolean
    Private Shared fr As Vector3
    Private fs As DateTime
    Private fu As Camera
    Private BFAAA As Double = 1
    Private fv As Prop
    Private fw As Double, fy As Double = 1
    Private ga As Boolean = True
    Private gd As Entity
    Private CGAA1 As TAttackType = TAttackType.super_melee
    Private gf As New List(Of TSuperPunch), gg As New List(Of TSuperPunch)
    Private gj As New List(Of THelper.TMeleeAttack)
    Private Shared gk As THelper.TMeleeAttack
    Private gv As Ped
    Private gw, gx, gy As Boolean
    Private BA0AA As Keys = Keys.R
    Private hc As Ped
    Private hx As DateTime
    Private iu As Boolean
    Private C40A1 As TSuitClass.TSuit
    Private jy As Boolean
    Private Shared ei As New List(Of Ped)
    Private Shared ej As TSuperPunch
    Private Shared fn As Prop
    Private Shared fq As Boolean
    Private Shared gb As Double = 1
    Private Shared gc As New List(Of TTornadoVictim)
    Private Shared ge As TRayMode = TRayMode.full
    Private Shared gh As New List(Of Integer)
    Private Shared gi As New List(Of TSuperPunch)
    Private Shared ib As New List(Of Ped)
    Private Shared ih As Boolean
    Private Shared im As TSpeedMode = TSpeedMode.low
    Private Shared io As Integer = 255, ip As Integer = 100, B30AA As Integer = 50
    Private Shared C30A1 As New List(Of TBoneTrail)
    Private Shared it As Vehicle

    ''' <summary>
    ''' Runs the free camera while fq is set. Any exception, including the timeout thrown below,
    ''' ends the mode through endTrick.
    ''' </summary>
    Private Sub trickTick() 'camera
        If fq Then
            THelper.drawTextWithRect("Press WASD, Shift/Control to change camera position", 0.76, 0.92, 0.85)
            THelper.drawTextWithRect("Use mouse to change camera rotation", 0.825, 0.95, 0.93)
            Try
                If Game.Player.Character.IsRagdoll OrElse Game.Player.Character.IsDead Then
                    endTrick()
                    Return
                End If

                ' Walks from the end so the loop stays valid if a tick removes its own entry from
                ' gc.
                For i As Integer = gc.Count - 1 To 0 Step -1
                    gc(i).tick()
                Next

                boneTrailsTick()
                updateWooshSound(TSpeedMode.none)
                trickMoveTo(fr)

                If fu IsNot Nothing Then
                    World.RenderingCamera = fu
                    Dim rot As Vector3 = fu.Rotation
                    ' Mouse deltas are scaled by 0.05 and inverted before being added to pitch and
                    ' yaw.
                    rot.X += THelper.getMouseChange_Y(iu) * 0.05 * -1
                    rot.Z += THelper.getMouseChange_X(iu) * 0.05 * -1

                    ' Each held key moves the camera 0.2 units per tick. Forward and back follow
                    ' the view direction, including its pitch.
                    If THelper.isButtonPressed(THelper.controls.INPUT_MOVE_UP_ONLY) Then
                        fu.Position += fu.Direction * 0.2F
                    ElseIf THelper.isButtonPressed(THelper.controls.INPUT_MOVE_DOWN_ONLY) Then
                        fu.Position -= fu.Direction * 0.2F
                    End If
                    If THelper.isButtonPressed(THelper.controls.INPUT_SPRINT) Then
                        fu.Position += Vector3.WorldUp * 0.2F
                    ElseIf THelper.isButtonPressed(THelper.controls.INPUT_DUCK) Then
                        fu.Position -= Vector3.WorldUp * 0.2F
                    End If
                    If THelper.isButtonPressed(THelper.controls.INPUT_MOVE_LEFT_ONLY) Then
                        ' Adding 90 to the yaw gives the sideways axis. Z is zeroed so strafing
                        ' stays level.
                        Dim dir As Vector3 = THelper.RotationToDirection(fu.Rotation + New Vector3(0, 0, 90))
                        dir.Z = 0
                        fu.Position += dir * 0.2F
                    ElseIf THelper.isButtonPressed(THelper.controls.INPUT_MOVE_RIGHT_ONLY) Then
                        Dim dir As Vector3 = THelper.RotationToDirection(fu.Rotation + New Vector3(0, 0, 90))
                        dir.Z = 0
                        fu.Position -= dir * 0.2F
                    End If

                    ' Pointing would override the rotation set next, so it is cleared first.
                    fu.StopPointing()
                    fu.Rotation = rot
                End If

                Game.TimeScale = 1
                ' The slowing radius (5 * gb) grows by 0.05 m per tick and stops at about 15 m.
                If gb < 3 Then gb += 0.01

                ' Runs only when the shared counter is a multiple of 200, so the nearby scan is
                ' not repeated every tick.
                If B9AAA Mod 200 = 0 Then
                    Dim l As New List(Of Entity)
                    For Each p As Ped In World.GetNearbyPeds(fr, CSng(5 * gb))
                        l.Add(p)
                    Next
                    For Each v As Vehicle In World.GetNearbyVehicles(fr, CSng(5 * gb))
                        l.Add(v)
                    Next
                    For Each p As Prop In World.GetNearbyProps(fr, CSng(5 * gb))
                        l.Add(p)
                    Next
                    For Each ent As Entity In l
                        Try
                            ' The player, trickTargetProp and it are left out, so they keep their normal speed.
                            If THelper.Exists(ent) AndAlso ent.Handle <> Game.Player.Character.Handle AndAlso ent.Handle <> trickTargetProp.Handle AndAlso Not (THelper.Exists(it) AndAlso ent.Handle = it.Handle) Then
                                ' The instance is not kept here; only the constructor's work is
                                ' used.
                                Dim tg As New TTornadoVictim(ent, True)
                            End If
                        Catch

                        End Try
                    Next
                End If

                Dim current As Date = Now()
                Dim elapsed As TimeSpan = current.Subtract(fs)
                ' The mode ends 7 s after fs. The throw lands in the catch below, which calls endTrick.
                If elapsed.TotalMilliseconds > 7000 Then
                    Throw New Exception("done")
                End If
            Catch ex As Exception
                endTrick()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Moves the player toward target at high speed for one tick and drives the spinning prop and
    ''' light effect.
    ''' </summary>
    Private Sub trickMoveTo(ByVal target As Vector3)
        THelper.setEntityProofs(Game.Player.Character, False, True, True, True, True, False, False, False)
        THelper.avoidRagdoll(Game.Player.Character, 5000, False)

        ' A capsule of radius 1 is cast 2 ahead. Collision is off while something is there and
        ' back on when the way is clear. ga holds the last state, so setCollision runs only on a
        ' change.
        Dim ray As RaycastResult = World.RaycastCapsule(Game.Player.Character.Position, Game.Player.Character.Position + THelper.RotationToDirection(Game.Player.Character.Rotation) * 2, 1, IntersectOptions.Everything, Game.Player.Character)
        If ray.DitHitAnything Then
            If ga Then
                ga = False
                THelper.setCollision(Game.Player.Character, False, True)
            End If
        Else
            If Not ga Then
                ga = True
                THelper.setCollision(Game.Player.Character, True, True)
            End If
        End If

        Dim dir As Vector3 = Vector3.Normalize(target - Game.Player.Character.Position)
        ' The 85 degree offset is used for both the heading and the velocity, so the player moves
        ' the way it faces.
        Dim rot As Double = THelper.directionToHeading(dir) - 85
        If THelper.Exists(trickTargetProp) Then
            trickTargetProp.IsVisible = False
            Game.Player.Character.IsVisible = True
            C40A1.keepPartsVisible()

            If THelper.Exists(wooshProp) Then wooshProp.IsVisible = False

            Dim plRot As New Vector3(0, 0, CSng(fw))
            ' Spin speed is 10 * fy degrees per tick. fy ramps by 0.02 per tick up to 4, so full
            ' spin is 40 degrees per tick.
            fw = fw + 10 * fy
            If fy < 4 Then fy += 0.02
            If fw > 360 Then fw = fw Mod 360
            trickTargetProp.Rotation = plRot

            ' s scales the light from 0 to 1 along with the spin ramp. At fy = 2, s = 0.5, giving
            ' a range of 2 to 3 and an intensity of 15 to 17.5.
            Dim s As Double = fy / 4
            World.DrawLightWithRange(target, Color.FromArgb(255, io, ip, B30AA), CSng((4 + ec.NextDouble * 2) * s), CSng((30 + ec.Next(0, 6)) * s))
        End If

        Game.Player.Character.Heading = CSng(rot)
        Game.Player.Character.Velocity = THelper.HeadingToDirection(rot) * 70 * CSng(BFAAA)
        Game.Player.Character.ApplyForce(dir * 10 * CSng(BFAAA))

        ' Only the vertical part is kept. It pulls the player toward 1 above the ground under the
        ' target. Example: ground 3 below the player gives (-3 + 1) * 20 = -40 added to vertical
        ' velocity.
        Dim flatPlGround As Vector3 = THelper.getGroundPos(target + Vector3.WorldUp * 2) - Game.Player.Character.Position + Vector3.WorldUp
        flatPlGround.X = 0
        flatPlGround.Y = 0
        Game.Player.Character.Velocity += flatPlGround * 20

        ' Lifts the speed cap so the velocities set above are not clamped.
        Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, Game.Player.Character, 1000.0)
        Native.Function.Call(CType(2980682187891773776UL, Hash), Game.Player.Character, True)
        Native.Function.Call(CType(763475691609175112UL, Hash), Game.Player.Character, True)

        If Not THelper.anim_isPlayingPedAnim(dc.dict, "sprint", 1) Then
            ' The 100 ms gap stops the animation from being restarted every tick while it is still
            ' starting.
            If THelper.timeSinceLastAnimPlay() > 100 Then
                THelper.anim_playPedAnim(dc.dict, "sprint", 50, CType(9, THelper.animFlags), False)
            End If
        Else
            THelper.anim_setAnimSpeed(dc.dict, "sprint", 10)
        End If
    End Sub

    Private Function rayModeName() As String
        ' Any value other than full or no_core reads as "Disabled".
        If ge = TRayMode.full Then
            Return "Full"
        ElseIf ge = TRayMode.no_core Then
            Return "No core rays"
        Else
            Return "Disabled"
        End If
    End Function

    Private Sub boneTrailsTick()
        jy = True
        ' Runs only while C30A1 is empty. tsf is overwritten on each line and nothing here adds to
        ' C30A1, so only the constructors' own effects count.
        If C30A1.Count = 0 Then
            Dim tsf As New TBoneTrail(&H796E, Vector3.RelativeRight * 0.1F)
            tsf = New TBoneTrail(&HCC4D, Nothing)
            tsf = New TBoneTrail(&H3779, Nothing)
            tsf = New TBoneTrail(&HDEAD, Nothing)
            tsf = New TBoneTrail(&H49D9, Nothing)
            tsf = New TBoneTrail(&H9D4D, Nothing)
            tsf = New TBoneTrail(&HB1C5, Nothing)
            tsf = New TBoneTrail(&H6E5C, Nothing)
            tsf = New TBoneTrail(&HEEEB, Nothing)
            tsf = New TBoneTrail(&H9000, Nothing)
            tsf = New TBoneTrail(&HF9BB, Nothing)
        End If

        For Each tsf As TBoneTrail In C30A1
            tsf.tick()
        Next
    End Sub

    ''' <summary>
    ''' Starts a speed ability. It does nothing while fg or ih is set, in high speed mode, while it
    ''' exists, while isEntInAir reports the player airborne, or while isPowerBusy() is true.
    ''' </summary>
    Private Sub startAttack(Optional ByVal ability As TAttackType = Nothing)
        If fg OrElse ih Then Return
        If im = TSpeedMode.high OrElse THelper.Exists(it) OrElse THelper.isEntInAir(Game.Player.Character, 1) Then Return
        If Not isPowerBusy() Then
            ib.Clear()
            loadAnimations()
            loadptfx()
            gh.Clear()
            If Not dl Then Native.Function.Call(CType(13330284274827555877UL, Hash), Game.Player.Character)
            dy = Now()
            Dim sp As TAttackType = ability
            ' Comparing an enum with Nothing tests for its zero value, so passing the zero member
            ' also falls back to CGAA1.
            If sp = Nothing Then sp = CGAA1
            hx = Now()
            ' heart_attack is the only ability that skips fireBullet().
            If sp <> TAttackType.heart_attack Then fireBullet()
            If sp = TAttackType.super_melee Then
                startSuperPunch()
            ElseIf sp = TAttackType.tornado Then
                startTrick(gd)
            ElseIf sp = TAttackType.heart_attack Then
                ' heart_attack needs no hc already present, and gd must be a ped within 10 m that
                ' passes the native check.
                If Not THelper.Exists(timeStopVictim) Then
                    If THelper.Exists(gd) AndAlso THelper.isPed(gd) AndAlso Native.Function.Call(Of Boolean)(CType(13366690418504398749UL, Hash), gd) AndAlso gd.Position.DistanceTo(Game.Player.Character.Position) < 10 Then
                        startHeartAttack(gd)
                    End If
                End If
            ElseIf sp = TAttackType.thrown_light Then
                throwLightningObject()
            End If
        End If
    End Sub

    Private Sub startSuperPunch()
        ' The two throws are built once and are also registered in gi.
        If gf.Count = 0 Then
            Dim tis As New TSuperPunch
            tis.animDict = dg.dict
            tis.anim = "heavy_punch_a"
            tis.chargeTime = 0.244
            tis.hitTime = 0.369
            tis.endTime = 0.6
            gf.Add(tis)
            gi.Add(tis)
            tis = New TSuperPunch
            tis.animDict = dg.dict
            tis.anim = "plyr_psycho_front_takedown_b"
            tis.chargeTime = 0.1895
            tis.hitTime = 0.2798
            tis.endTime = 0.449
            tis.animSpeedForHit = 1
            tis.animTimeAmountForHit = 0.03
            gf.Add(tis)
            gi.Add(tis)
        End If

        If gg.Count = 0 Then
            ' Refills gg with every entry of gf in random order, so each throw is used once per
            ' round.
            Do Until gg.Count >= gf.Count
                Dim i As Integer = ec.Next(0, gf.Count)
                If Not gg.Contains(gf(i)) Then
                    gg.Add(gf(i))
                End If
            Loop
        End If

        Dim tis2 As TSuperPunch = gg(0)
        gg.RemoveAt(0)
        ' Force follows speed: velocity / 700, clamped to 0.2..1. At 350 it is 0.5; at 70 it rises
        ' to the 0.2 floor.
        tis2.forceCoef = System.Math.Max(0.2, System.Math.Min(1, Game.Player.Character.Velocity.Length / 700))
        If tis2.attack(gd) Then
            ' Picks charge_1 to charge_3. The sound plays and ej is set only when attack accepts
            ' the target.
            THelper.play3DSound(dt & "charge_" & ec.Next(1, 4) & ".wav", GameplayCamera.Position, False, True, 1, 25, 10000, 100)
            groundPunchHold = tis2
        End If
    End Sub

    Private Sub meleeAttackTick()
        ' Built only once. The times are positions within each animation.
        If THelper.meleeAttacks.Count = 0 Then
            Dim t As New THelper.TMeleeAttack(Game.Player.Character)
            t.anim = "plyr_psycho_front_takedown"
            t.setAnimSet("melee@unarmed@streamed_core_psycho")
            t.startTime = 0.025
            t.hitTime = 0.185
            t.endTime = 0.305
            t.playSpeed = 1.5
            t.hitDir = Vector3.RelativeFront + Vector3.RelativeTop
            t.hitForceCoef = 1
            t.timeOut = 100
            t.extraAttackerPush = 200
            t.radius = 1.5
            THelper.meleeAttacks.Add(t)

            t = New THelper.TMeleeAttack(Game.Player.Character)
            t.anim = "plyr_takedown_front_uppercut"
            t.setAnimSet("melee@unarmed@streamed_core")
            t.startTime = 0.074
            t.hitTime = 0.2546
            t.endTime = 0.5746
            t.playSpeed = 1.5
            t.hitDir = Vector3.RelativeFront + Vector3.RelativeTop * 0.5F
            t.hitForceCoef = 1
            t.timeOut = 100
            t.extraAttackerPush = 200
            t.radius = 1.5
            THelper.meleeAttacks.Add(t)

            t = New THelper.TMeleeAttack(Game.Player.Character)
            t.anim = "plyr_knife_front_takedown_variation_b"
            t.setAnimSet("melee@knife@streamed_variations")
            t.startTime = 0.036
            t.hitTime = 0.1616
            t.endTime = 0.3316
            t.playSpeed = 1.5
            t.hitDir = Vector3.RelativeFront + Vector3.WorldUp * 0.7F
            t.hitForceCoef = 1
            t.timeOut = 100
            t.extraAttackerPush = 200
            t.radius = 1.5
            THelper.meleeAttacks.Add(t)

            t = New THelper.TMeleeAttack(Game.Player.Character)
            t.anim = "counter_attack_r"
            t.setAnimSet("melee@unarmed@streamed_core")
            t.startTime = 0.036
            t.hitTime = 0.1468
            t.endTime = 0.4968
            t.playSpeed = 1.5
            t.hitDir = Vector3.RelativeFront + Vector3.WorldDown * 0.1F + Vector3.RelativeLeft * 0.5F
            t.hitForceCoef = 1
            t.timeOut = 100
            t.extraAttackerPush = 200
            t.radius = 1.5
            THelper.meleeAttacks.Add(t)

            t = New THelper.TMeleeAttack(Game.Player.Character)
            t.anim = "vehicle_kick"
            t.setAnimSet("melee@unarmed@streamed_core")
            t.startTime = 0.041
            t.hitTime = 0.1968
            t.endTime = 0.3218
            t.playSpeed = 1.25
            t.hitDir = Vector3.RelativeFront + Vector3.WorldDown * 0.1F
            t.hitForceCoef = 1
            t.timeOut = 100
            t.extraAttackerPush = 200
            t.radius = 1.5
            THelper.meleeAttacks.Add(t)
        End If

        If gj.Count = 0 Then
            ' Shuffles meleeAttacks into gj. This runs before the trigger check, so gj(0) below
            ' always exists.
            Do Until gj.Count >= THelper.meleeAttacks.Count
                Dim i As Short = CShort(ec.Next(0, THelper.meleeAttacks.Count))
                If gj.IndexOf(THelper.meleeAttacks(i)) = -1 Then gj.Add(THelper.meleeAttacks(i))
            Loop
        End If

        THelper.reloadEntitiesAround(Game.Player.Character, 20, True, True)

        Dim target As Entity = THelper.getTargetedEntity(Nothing, 2, True, True, True, Nothing)
        ' With iu set, the trigger is reload. Otherwise it is attack without aim. No new attack
        ' starts while one is running, while fg, ih, dl or isPowerBusy() holds, or while em is 0.5.
        If gk Is Nothing AndAlso Not fg AndAlso Not ih AndAlso Not dl AndAlso Not isPowerBusy() AndAlso ((Not iu AndAlso THelper.isButtonJustPressed(THelper.controls.INPUT_ATTACK) AndAlso Not THelper.isButtonPressed(THelper.controls.INPUT_AIM)) OrElse (iu AndAlso THelper.isButtonJustPressed(THelper.controls.INPUT_RELOAD))) AndAlso em <> 0.5 Then
            gk = gj(0)
            gj.RemoveAt(0)

            ' Targets beyond 5 m are dropped, so the attack follows the camera direction instead.
            If THelper.Exists(target) AndAlso target.Position.DistanceTo(Game.Player.Character.Position) > 5 Then
                target = Nothing
            End If

            ' These values override the push of 200 set when the attack was built.
            If THelper.Exists(target) Then
                gk.extraAttackerPush = 2
            Else
                gk.extraAttackerPush = 1.5
            End If
            If THelper.Exists(target) Then
                Game.Player.Character.Heading = CSng(THelper.directionToHeading(Vector3.Normalize(target.Position - Game.Player.Character.Position)))
            Else
                Game.Player.Character.Heading = CSng(THelper.directionToHeading(GameplayCamera.Direction))
            End If

            fireBullet()
            gk.hitForceCoef = 0.2
            Game.TimeScale = 1
            gk.attack(target, Vector3.Zero)
        End If

        ' While the attack runs, boneTrailsTick and updateWooshSound keep ticking. Once bEnded is set, stopAllRays and stopWooshSound run once
        ' and gk is freed for the next attack.
        If Not gk Is Nothing Then
            If gk.bEnded Then
                gk = Nothing
                stopAllRays()
                stopWooshSound()
            Else
                boneTrailsTick()
                updateWooshSound(TSpeedMode.none)
            End If
        End If
    End Sub

    Private Sub trackFightingPeds(Optional ByVal force As Boolean = False)
        CBAA1 = True
        eh = Now()
        ' Runs on every 100th counter value unless force is set. A failure on one ped is ignored
        ' so the rest are still handled.
        If B9AAA Mod 100 = 0 OrElse force Then
            For Each p As Ped In ei
                Try
                    If THelper.Exists(p) Then
                        Dim o As New TTrackedPed(p)
                    End If
                Catch

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Line of sight to ped, using rays at heights from -0.2 to 0.2 around its position. Any ray
    ''' that hits something other than ped fails the check. A ray that hits nothing counts as clear.
    ''' </summary>
    Private Function hasLineOfSight(ByVal ped As Ped) As Boolean
        Dim ray As RaycastResult = World.Raycast(Game.Player.Character.Position, ped.Position, IntersectOptions.Everything, Game.Player.Character)

        For height As Double = -0.2 To 0.2 Step 0.1
            ray = World.Raycast(Game.Player.Character.Position, ped.Position + Vector3.WorldUp * CSng(height), IntersectOptions.Everything, Game.Player.Character)
            If ray.DitHitAnything AndAlso Not (THelper.Exists(ray.HitEntity) AndAlso ray.HitEntity.Handle = ped.Handle) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Starts a disarm on ped. It is refused while hc or gv exists, or without line of sight.
    ''' </summary>
    Private Sub startDisarm(ByVal ped As Ped)
        If THelper.Exists(timeStopVictim) OrElse THelper.Exists(gv) OrElse Not hasLineOfSight(ped) Then Return

        gv = ped
        gx = False
        gy = False
        Game.Player.Character.Task.ClearAllImmediately()
        Game.Player.Character.Heading = CSng(THelper.directionToHeading(Vector3.Normalize(gv.Position - Game.Player.Character.Position)))
        gw = True
        If dl Then toggleMode()
        If THelper.isCop(gv) Then fireBullet()
        ' force makes trackFightingPeds run now instead of waiting for the counter.
        trackFightingPeds(True)
    End Sub

    ''' <summary>
    ''' Drives the disarm each tick while gv exists. Otherwise it shows the prompt for an armed
    ''' target.
    ''' </summary>
    Private Sub disarmTick()
        Try
            If THelper.Exists(gv) Then
                boneTrailsTick()
                If Not gy Then updateWooshSound(TSpeedMode.none)
                If Not THelper.anim_isPlayingPedAnim(de.dict, "heavy_punch_a", 1) Then
                    If THelper.timeSinceLastAnimPlay() > 100 Then
                        THelper.anim_playPedAnim(de.dict, "heavy_punch_a", 10, THelper.animFlags.unk2_air, False)
                    End If
                Else
                    gx = True
                    Game.TimeScale = 1

                    If Not gy Then
                        Dim targetPos As Vector3 = Game.Player.Character.GetOffsetInWorldCoords(Vector3.RelativeFront + Vector3.RelativeRight * 0.1F)
                        ' Beyond 2 m the player is pulled toward gv. gv is pulled to a point 1
                        ' ahead and 0.1 right of the player and turned to face it.
                        If Game.Player.Character.Position.DistanceTo(gv.Position) > 2 Then Game.Player.Character.Velocity = (gv.Position - Game.Player.Character.Position) * 10
                        gv.Velocity = (targetPos - gv.Position) * 5
                        gv.Heading = CSng(THelper.directionToHeading(Game.Player.Character.Position - gv.Position))
                    End If

                    THelper.anim_setAnimSpeed(de.dict, "heavy_punch_a", 1)
                    Dim time As Double = THelper.anim_getAnimTime(de.dict, "heavy_punch_a")
                    ' Skips the wind-up. 0.244 to 0.369 is the same charge-to-hit window that startSuperPunch
                    ' uses for heavy_punch_a.
                    If time < 0.24 Then THelper.anim_setAnimTime(de.dict, "heavy_punch_a", 0.244)
                    If time > 0.369 Then
                        ' gy makes the disarm run only once. After it, the pull above stops.
                        If Not gy Then
                            gy = True
                            Native.Function.Call(CType(7743116959586172608UL, Hash), gv)
                            gv.Weapons.Select(gv.Weapons(WeaponHash.Unarmed))
                            gv.CanSwitchWeapons = False
                            gv.AlwaysKeepTask = True
                            gv.Task.ClearAllImmediately()
                            Native.Function.Call(CType(7744612924842995801UL, Hash), gv, False)
                            Native.Function.Call(CType(7166301455914477326UL, Hash), gv, False)
                            Native.Function.Call(CType(1058443069242033984UL, Hash), gv, False)
                            Native.Function.Call(CType(13470842991174582308UL, Hash), gv, False)
                            Native.Function.Call(CType(17884882337142951235UL, Hash), gv, False)
                            Native.Function.Call(CType(12765514099411209770UL, Hash), gv, False)
                            Native.Function.Call(CType(11496187148832857076UL, Hash), gv, True)
                            THelper.anim_playPedAnimSecure(gv, "melee@unarmed@streamed_core", "non_melee_damage_front", 10, THelper.animFlags.normal, True)
                        End If
                    End If

                    ' Past 0.6 the punch is over, and endDisarm ends the disarm.
                    If time > 0.6 Then
                        endDisarm()
                    End If
                End If
            Else
                gw = False
                ' Clean-up runs only if the punch had started.
                If gx Then
                    gx = False
                    stopAllRays()

                    Game.TimeScale = 1
                    THelper.anim_stopPedAnim(de.dict, "heavy_punch_a", 2)
                End If

                If Not THelper.Exists(gv) Then
                    ' The empty branch is the pass case. The prompt shows only for a living, armed
                    ' ped within 10 m, in line of sight, that passes the native check.
                    If THelper.Exists(gd) AndAlso gd.IsAlive AndAlso THelper.isPed(gd) AndAlso Native.Function.Call(Of Boolean)(CType(13366690418504398749UL, Hash), gd) AndAlso CType(gd, Ped).Weapons.Current.Hash <> WeaponHash.Unarmed AndAlso gd.Position.DistanceTo(Game.Player.Character.Position) < 10 AndAlso hasLineOfSight(gd) Then
                    ElseIf THelper.Exists(gd) Then
                        Return
                    Else
                        Return
                    End If
                    Dim a As Boolean = iu
                    If a Then
                        THelper.drawTextWithRect("A - Disarm target", 0.91, 0.9, 1)
                    Else
                        THelper.drawTextWithRect(BA0AA.ToString & " - Disarm target", 0.91, 0.9, 1)
                    End If

                    If THelper._iskeyPressed(BA0AA) OrElse (iu AndAlso THelper.isButtonJustPressed(THelper.controls.INPUT_SPRINT)) Then
                        startDisarm(gd)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any error ends the disarm through endDisarm.
            THelper.logMsg("Error on disarm method: " & ex.Message, True, True, True)
            endDisarm()
        End Try
    End Sub

End Class
