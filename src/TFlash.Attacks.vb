Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class TFlash
    Inherits Script

    Private bRunMode As Boolean
    Private timePedsTracked As DateTime
    Private bDisarming, bDisarmPunching, bWeaponTaken As Boolean
    Private timePowerBusy As DateTime
    Private bUsingController As Boolean
    Private bTrailsOn As Boolean

    ''' <summary>
    ''' Runs the free camera while bTrickActive is set. Any exception, including the timeout thrown below,
    ''' ends the mode through endTrick.
    ''' </summary>
    Private Sub trickTick() 'camera
        If bTrickActive Then
            THelper.drawTextWithRect("Press WASD, Shift/Control to change camera position", 0.76, 0.92, 0.85)
            THelper.drawTextWithRect("Use mouse to change camera rotation", 0.825, 0.95, 0.93)
            Try
                If Game.Player.Character.IsRagdoll OrElse Game.Player.Character.IsDead Then
                    endTrick()
                    Return
                End If

                ' Walks from the end so the loop stays valid if a tick removes its own entry from
                ' tornadoVictims.
                For i As Integer = tornadoVictims.Count - 1 To 0 Step -1
                    tornadoVictims(i).tick()
                Next

                boneTrailsTick()
                updateWooshSound(TSpeedMode.none)
                trickMoveTo(trickTargetPos)

                If trickCam IsNot Nothing Then
                    World.RenderingCamera = trickCam
                    Dim rot As Vector3 = trickCam.Rotation
                    ' Mouse deltas are scaled by 0.05 and inverted before being added to pitch and
                    ' yaw.
                    rot.X += THelper.getMouseChange_Y(bUsingController) * 0.05 * -1
                    rot.Z += THelper.getMouseChange_X(bUsingController) * 0.05 * -1

                    ' Each held key moves the camera 0.2 units per tick. Forward and back follow
                    ' the view direction, including its pitch.
                    If THelper.isButtonPressed(THelper.controls.INPUT_MOVE_UP_ONLY) Then
                        trickCam.Position += trickCam.Direction * 0.2F
                    ElseIf THelper.isButtonPressed(THelper.controls.INPUT_MOVE_DOWN_ONLY) Then
                        trickCam.Position -= trickCam.Direction * 0.2F
                    End If
                    If THelper.isButtonPressed(THelper.controls.INPUT_SPRINT) Then
                        trickCam.Position += Vector3.WorldUp * 0.2F
                    ElseIf THelper.isButtonPressed(THelper.controls.INPUT_DUCK) Then
                        trickCam.Position -= Vector3.WorldUp * 0.2F
                    End If
                    If THelper.isButtonPressed(THelper.controls.INPUT_MOVE_LEFT_ONLY) Then
                        ' Adding 90 to the yaw gives the sideways axis. Z is zeroed so strafing
                        ' stays level.
                        Dim dir As Vector3 = THelper.RotationToDirection(trickCam.Rotation + New Vector3(0, 0, 90))
                        dir.Z = 0
                        trickCam.Position += dir * 0.2F
                    ElseIf THelper.isButtonPressed(THelper.controls.INPUT_MOVE_RIGHT_ONLY) Then
                        Dim dir As Vector3 = THelper.RotationToDirection(trickCam.Rotation + New Vector3(0, 0, 90))
                        dir.Z = 0
                        trickCam.Position -= dir * 0.2F
                    End If

                    ' Pointing would override the rotation set next, so it is cleared first.
                    trickCam.StopPointing()
                    trickCam.Rotation = rot
                End If

                Game.TimeScale = 1
                ' The slowing radius (5 * trickRadiusFactor) grows by 0.05 m per tick and stops at about 15 m.
                If trickRadiusFactor < 3 Then trickRadiusFactor += 0.01

                ' Runs only when the shared counter is a multiple of 200, so the nearby scan is
                ' not repeated every tick.
                If tickCounter Mod 200 = 0 Then
                    Dim nearby As New List(Of Entity)
                    For Each p As Ped In World.GetNearbyPeds(trickTargetPos, CSng(5 * trickRadiusFactor))
                        nearby.Add(p)
                    Next
                    For Each v As Vehicle In World.GetNearbyVehicles(trickTargetPos, CSng(5 * trickRadiusFactor))
                        nearby.Add(v)
                    Next
                    For Each p As Prop In World.GetNearbyProps(trickTargetPos, CSng(5 * trickRadiusFactor))
                        nearby.Add(p)
                    Next
                    For Each ent As Entity In nearby
                        Try
                            ' The player, trickTargetProp and playerVehicle are left out, so they keep their normal speed.
                            If THelper.Exists(ent) AndAlso ent.Handle <> Game.Player.Character.Handle AndAlso ent.Handle <> trickTargetProp.Handle AndAlso Not (THelper.Exists(playerVehicle) AndAlso ent.Handle = playerVehicle.Handle) Then
                                ' The instance is not kept here; only the constructor's work is
                                ' used.
                                Dim victim As New TTornadoVictim(ent, True)
                            End If
                        Catch

                        End Try
                    Next
                End If

                Dim current As Date = Now()
                Dim elapsed As TimeSpan = current.Subtract(timeTrickStarted)
                ' The mode ends 7 s after timeTrickStarted. The throw lands in the catch below, which calls endTrick.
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
        ' back on when the way is clear. bTrickCollision holds the last state, so setCollision runs only on a
        ' change.
        Dim ray As RaycastResult = World.RaycastCapsule(Game.Player.Character.Position, Game.Player.Character.Position + THelper.RotationToDirection(Game.Player.Character.Rotation) * 2, 1, IntersectOptions.Everything, Game.Player.Character)
        If ray.DitHitAnything Then
            If bTrickCollision Then
                bTrickCollision = False
                THelper.setCollision(Game.Player.Character, False, True)
            End If
        Else
            If Not bTrickCollision Then
                bTrickCollision = True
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
            currentSuit.keepPartsVisible()

            If THelper.Exists(wooshProp) Then wooshProp.IsVisible = False

            Dim plRot As New Vector3(0, 0, CSng(trickSpinAngle))
            ' Spin speed is 10 * trickSpinSpeed degrees per tick. trickSpinSpeed ramps by 0.02 per tick up to 4, so full
            ' spin is 40 degrees per tick.
            trickSpinAngle = trickSpinAngle + 10 * trickSpinSpeed
            If trickSpinSpeed < 4 Then trickSpinSpeed += 0.02
            If trickSpinAngle > 360 Then trickSpinAngle = trickSpinAngle Mod 360
            trickTargetProp.Rotation = plRot

            ' s scales the light from 0 to 1 along with the spin ramp. At trickSpinSpeed = 2, s = 0.5, giving
            ' a range of 2 to 3 and an intensity of 15 to 17.5.
            Dim s As Double = trickSpinSpeed / 4
            World.DrawLightWithRange(target, Color.FromArgb(255, rayColorR, rayColorG, rayColorB), CSng((4 + rnd.NextDouble * 2) * s), CSng((30 + rnd.Next(0, 6)) * s))
        End If

        Game.Player.Character.Heading = CSng(rot)
        Game.Player.Character.Velocity = THelper.HeadingToDirection(rot) * 70 * CSng(trickProgress)
        Game.Player.Character.ApplyForce(dir * 10 * CSng(trickProgress))

        ' Only the vertical part is kept. It pulls the player toward 1 above the ground under the
        ' target. Example: ground 3 below the player gives (-3 + 1) * 20 = -40 added to vertical
        ' velocity.
        Dim flatPlGround As Vector3 = THelper.getGroundPos(target + Vector3.WorldUp * 2) - Game.Player.Character.Position + Vector3.WorldUp
        flatPlGround.X = 0
        flatPlGround.Y = 0
        Game.Player.Character.Velocity += flatPlGround * 20

        ' Lifts the speed cap so the velocities set above are not clamped.
        Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, Game.Player.Character, 1000.0)
        Native.Function.Call(Hash.SET_ENTITY_MOTION_BLUR, Game.Player.Character, True)
        Native.Function.Call(Hash.SET_PED_MOTION_BLUR, Game.Player.Character, True)

        If Not THelper.anim_isPlayingPedAnim(animMoveGeneric.dict, "sprint", 1) Then
            ' The 100 ms gap stops the animation from being restarted every tick while it is still
            ' starting.
            If THelper.timeSinceLastAnimPlay() > 100 Then
                THelper.anim_playPedAnim(animMoveGeneric.dict, "sprint", 50, CType(9, THelper.animFlags), False)
            End If
        Else
            THelper.anim_setAnimSpeed(animMoveGeneric.dict, "sprint", 10)
        End If
    End Sub

    Private Function rayModeName() As String
        ' Any value other than full or no_core reads as "Disabled".
        If mRayMode = TRayMode.full Then
            Return "Full"
        ElseIf mRayMode = TRayMode.no_core Then
            Return "No core rays"
        Else
            Return "Disabled"
        End If
    End Function

    Private Sub boneTrailsTick()
        bTrailsOn = True
        ' Runs only while boneTrails is empty. trail is overwritten on each line and nothing here adds to
        ' boneTrails, so only the constructors' own effects count.
        If boneTrails.Count = 0 Then
            Dim trail As New TBoneTrail(Bone.SKEL_Head, Vector3.RelativeRight * 0.1F)
            trail = New TBoneTrail(Bone.SKEL_R_Foot, Nothing)
            trail = New TBoneTrail(Bone.SKEL_L_Foot, Nothing)
            trail = New TBoneTrail(Bone.SKEL_R_Hand, Nothing)
            trail = New TBoneTrail(Bone.SKEL_L_Hand, Nothing)
            trail = New TBoneTrail(Bone.SKEL_R_UpperArm, Nothing)
            trail = New TBoneTrail(Bone.SKEL_L_UpperArm, Nothing)
            trail = New TBoneTrail(Bone.SKEL_R_Forearm, Nothing)
            trail = New TBoneTrail(Bone.SKEL_L_Forearm, Nothing)
            trail = New TBoneTrail(Bone.SKEL_R_Calf, Nothing)
            trail = New TBoneTrail(Bone.SKEL_L_Calf, Nothing)
        End If

        For Each trail As TBoneTrail In boneTrails
            trail.tick()
        Next
    End Sub

    ''' <summary>
    ''' Starts a speed ability. It does nothing while bJumpStarted or bOnWall is set, in high speed mode, while
    ''' playerVehicle exists, while isEntInAir reports the player airborne, or while isPowerBusy() is true.
    ''' </summary>
    Private Sub startAttack(Optional ByVal ability As TAttackType = Nothing)
        If bJumpStarted OrElse bOnWall Then Return
        If mSpeedMode = TSpeedMode.high OrElse THelper.Exists(playerVehicle) OrElse THelper.isEntInAir(Game.Player.Character, 1) Then Return
        If Not isPowerBusy() Then
            hitPeds.Clear()
            loadAnimations()
            loadptfx()
            punchHitHandles.Clear()
            If Not bRunMode Then Native.Function.Call(Hash.REMOVE_PARTICLE_FX_FROM_ENTITY, Game.Player.Character)
            TimeCombo = Now()
            Dim attackType As TAttackType = ability
            ' Comparing an enum with Nothing tests for its zero value, so passing the zero member
            ' also falls back to mAttackType.
            If attackType = Nothing Then attackType = mAttackType
            timePowerBusy = Now()
            ' heart_attack is the only ability that skips fireBullet().
            If attackType <> TAttackType.heart_attack Then fireBullet()
            If attackType = TAttackType.super_melee Then
                startSuperPunch()
            ElseIf attackType = TAttackType.tornado Then
                startTrick(targetEntity)
            ElseIf attackType = TAttackType.heart_attack Then
                ' heart_attack needs no heartAttackVictim already present, and targetEntity must be a ped within 10 m that
                ' passes the native check.
                If Not THelper.Exists(heartAttackVictim) Then
                    If THelper.Exists(targetEntity) AndAlso THelper.isPed(targetEntity) AndAlso Native.Function.Call(Of Boolean)(Hash.IS_PED_HUMAN, targetEntity) AndAlso targetEntity.Position.DistanceTo(Game.Player.Character.Position) < 10 Then
                        startHeartAttack(targetEntity)
                    End If
                End If
            ElseIf attackType = TAttackType.thrown_light Then
                throwLightningObject()
            End If
        End If
    End Sub

    Private Sub startSuperPunch()
        ' The two throws are built once and are also registered in tickedSuperPunches.
        If superPunches.Count = 0 Then
            Dim punch As New TSuperPunch
            punch.animDict = animMeleeFps.dict
            punch.anim = "heavy_punch_a"
            punch.chargeTime = 0.244
            punch.hitTime = 0.369
            punch.endTime = 0.6
            superPunches.Add(punch)
            tickedSuperPunches.Add(punch)
            punch = New TSuperPunch
            punch.animDict = animMeleeFps.dict
            punch.anim = "plyr_psycho_front_takedown_b"
            punch.chargeTime = 0.1895
            punch.hitTime = 0.2798
            punch.endTime = 0.449
            punch.animSpeedForHit = 1
            punch.animTimeAmountForHit = 0.03
            superPunches.Add(punch)
            tickedSuperPunches.Add(punch)
        End If

        If superPunchQueue.Count = 0 Then
            ' Refills superPunchQueue with every entry of superPunches in random order, so each throw is used once per
            ' round.
            Do Until superPunchQueue.Count >= superPunches.Count
                Dim i As Integer = rnd.Next(0, superPunches.Count)
                If Not superPunchQueue.Contains(superPunches(i)) Then
                    superPunchQueue.Add(superPunches(i))
                End If
            Loop
        End If

        Dim nextPunch As TSuperPunch = superPunchQueue(0)
        superPunchQueue.RemoveAt(0)
        ' Force follows speed: velocity / 700, clamped to 0.2..1. At 350 it is 0.5; at 70 it rises
        ' to the 0.2 floor.
        nextPunch.forceCoef = System.Math.Max(0.2, System.Math.Min(1, Game.Player.Character.Velocity.Length / 700))
        If nextPunch.attack(targetEntity) Then
            ' Picks charge_1 to charge_3. The sound plays and groundPunchHold is set only when attack accepts
            ' the target.
            THelper.play3DSound(dataFolder & "charge_" & rnd.Next(1, 4) & ".wav", GameplayCamera.Position, False, True, 1, 25, 10000, 100)
            groundPunchHold = nextPunch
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

        If mMeleeAttacks.Count = 0 Then
            ' Shuffles THelper.meleeAttacks into mMeleeAttacks. This runs before the trigger check, so mMeleeAttacks(0) below
            ' always exists.
            Do Until mMeleeAttacks.Count >= THelper.meleeAttacks.Count
                Dim i As Short = CShort(rnd.Next(0, THelper.meleeAttacks.Count))
                If mMeleeAttacks.IndexOf(THelper.meleeAttacks(i)) = -1 Then mMeleeAttacks.Add(THelper.meleeAttacks(i))
            Loop
        End If

        THelper.reloadEntitiesAround(Game.Player.Character, 20, True, True)

        Dim target As Entity = THelper.getTargetedEntity(Nothing, 2, True, True, True, Nothing)
        ' With bUsingController set, the trigger is reload. Otherwise it is attack without aim. No new attack
        ' starts while one is running, while bJumpStarted, bOnWall, bRunMode or isPowerBusy() holds, or while mSlowFactor is 0.5.
        If currentMeleeAttack Is Nothing AndAlso Not bJumpStarted AndAlso Not bOnWall AndAlso Not bRunMode AndAlso Not isPowerBusy() AndAlso ((Not bUsingController AndAlso THelper.isButtonJustPressed(THelper.controls.INPUT_ATTACK) AndAlso Not THelper.isButtonPressed(THelper.controls.INPUT_AIM)) OrElse (bUsingController AndAlso THelper.isButtonJustPressed(THelper.controls.INPUT_RELOAD))) AndAlso mSlowFactor <> 0.5 Then
            currentMeleeAttack = mMeleeAttacks(0)
            mMeleeAttacks.RemoveAt(0)

            ' Targets beyond 5 m are dropped, so the attack follows the camera direction instead.
            If THelper.Exists(target) AndAlso target.Position.DistanceTo(Game.Player.Character.Position) > 5 Then
                target = Nothing
            End If

            ' These values override the push of 200 set when the attack was built.
            If THelper.Exists(target) Then
                currentMeleeAttack.extraAttackerPush = 2
            Else
                currentMeleeAttack.extraAttackerPush = 1.5
            End If
            If THelper.Exists(target) Then
                Game.Player.Character.Heading = CSng(THelper.directionToHeading(Vector3.Normalize(target.Position - Game.Player.Character.Position)))
            Else
                Game.Player.Character.Heading = CSng(THelper.directionToHeading(GameplayCamera.Direction))
            End If

            fireBullet()
            currentMeleeAttack.hitForceCoef = 0.2
            Game.TimeScale = 1
            currentMeleeAttack.attack(target, Vector3.Zero)
        End If

        ' While the attack runs, boneTrailsTick and updateWooshSound keep ticking. Once bEnded is set, stopAllRays and stopWooshSound run once
        ' and currentMeleeAttack is freed for the next attack.
        If Not currentMeleeAttack Is Nothing Then
            If currentMeleeAttack.bEnded Then
                currentMeleeAttack = Nothing
                stopAllRays()
                stopWooshSound()
            Else
                boneTrailsTick()
                updateWooshSound(TSpeedMode.none)
            End If
        End If
    End Sub

    Private Sub trackFightingPeds(Optional ByVal force As Boolean = False)
        bPedsTracked = True
        timePedsTracked = Now()
        ' Runs on every 100th counter value unless force is set. A failure on one ped is ignored
        ' so the rest are still handled.
        If tickCounter Mod 100 = 0 OrElse force Then
            For Each p As Ped In storedPeds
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
    ''' Starts a disarm on ped. It is refused while heartAttackVictim or disarmPed exists, or without line of sight.
    ''' </summary>
    Private Sub startDisarm(ByVal ped As Ped)
        If THelper.Exists(heartAttackVictim) OrElse THelper.Exists(disarmPed) OrElse Not hasLineOfSight(ped) Then Return

        disarmPed = ped
        bDisarmPunching = False
        bWeaponTaken = False
        Game.Player.Character.Task.ClearAllImmediately()
        Game.Player.Character.Heading = CSng(THelper.directionToHeading(Vector3.Normalize(disarmPed.Position - Game.Player.Character.Position)))
        bDisarming = True
        If bRunMode Then toggleMode()
        If THelper.isCop(disarmPed) Then fireBullet()
        ' force makes trackFightingPeds run now instead of waiting for the counter.
        trackFightingPeds(True)
    End Sub

    ''' <summary>
    ''' Drives the disarm each tick while disarmPed exists. Otherwise it shows the prompt for an armed
    ''' target.
    ''' </summary>
    Private Sub disarmTick()
        Try
            If THelper.Exists(disarmPed) Then
                boneTrailsTick()
                If Not bWeaponTaken Then updateWooshSound(TSpeedMode.none)
                If Not THelper.anim_isPlayingPedAnim(animMeleeFpsB.dict, "heavy_punch_a", 1) Then
                    If THelper.timeSinceLastAnimPlay() > 100 Then
                        THelper.anim_playPedAnim(animMeleeFpsB.dict, "heavy_punch_a", 10, THelper.animFlags.unk2_air, False)
                    End If
                Else
                    bDisarmPunching = True
                    Game.TimeScale = 1

                    If Not bWeaponTaken Then
                        Dim targetPos As Vector3 = Game.Player.Character.GetOffsetInWorldCoords(Vector3.RelativeFront + Vector3.RelativeRight * 0.1F)
                        ' Beyond 2 m the player is pulled toward disarmPed. disarmPed is pulled to a point 1
                        ' ahead and 0.1 right of the player and turned to face it.
                        If Game.Player.Character.Position.DistanceTo(disarmPed.Position) > 2 Then Game.Player.Character.Velocity = (disarmPed.Position - Game.Player.Character.Position) * 10
                        disarmPed.Velocity = (targetPos - disarmPed.Position) * 5
                        disarmPed.Heading = CSng(THelper.directionToHeading(Game.Player.Character.Position - disarmPed.Position))
                    End If

                    THelper.anim_setAnimSpeed(animMeleeFpsB.dict, "heavy_punch_a", 1)
                    Dim time As Double = THelper.anim_getAnimTime(animMeleeFpsB.dict, "heavy_punch_a")
                    ' Skips the wind-up. 0.244 to 0.369 is the same charge-to-hit window that startSuperPunch
                    ' uses for heavy_punch_a.
                    If time < 0.24 Then THelper.anim_setAnimTime(animMeleeFpsB.dict, "heavy_punch_a", 0.244)
                    If time > 0.369 Then
                        ' bWeaponTaken makes the disarm run only once. After it, the pull above stops.
                        If Not bWeaponTaken Then
                            bWeaponTaken = True
                            Native.Function.Call(Hash.SET_PED_DROPS_WEAPON, disarmPed)
                            disarmPed.Weapons.Select(disarmPed.Weapons(WeaponHash.Unarmed))
                            disarmPed.CanSwitchWeapons = False
                            disarmPed.AlwaysKeepTask = True
                            disarmPed.Task.ClearAllImmediately()
                            Native.Function.Call(Hash.SET_PED_CAN_EVASIVE_DIVE, disarmPed, False)
                            Native.Function.Call(Hash.SET_PED_CAN_PLAY_AMBIENT_ANIMS, disarmPed, False)
                            Native.Function.Call(Hash.SET_PED_CAN_PLAY_AMBIENT_BASE_ANIMS, disarmPed, False)
                            Native.Function.Call(Hash.SET_PED_CAN_PLAY_GESTURE_ANIMS, disarmPed, False)
                            Native.Function.Call(Hash.SET_PED_CAN_PLAY_VISEME_ANIMS, disarmPed, False)
                            Native.Function.Call(Hash.SET_PED_CAN_RAGDOLL, disarmPed, False)
                            Native.Function.Call(Hash.SET_BLOCKING_OF_NON_TEMPORARY_EVENTS, disarmPed, True)
                            THelper.anim_playPedAnimSecure(disarmPed, "melee@unarmed@streamed_core", "non_melee_damage_front", 10, THelper.animFlags.normal, True)
                        End If
                    End If

                    ' Past 0.6 the punch is over, and endDisarm ends the disarm.
                    If time > 0.6 Then
                        endDisarm()
                    End If
                End If
            Else
                bDisarming = False
                ' Clean-up runs only if the punch had started.
                If bDisarmPunching Then
                    bDisarmPunching = False
                    stopAllRays()

                    Game.TimeScale = 1
                    THelper.anim_stopPedAnim(animMeleeFpsB.dict, "heavy_punch_a", 2)
                End If

                If Not THelper.Exists(disarmPed) Then
                    ' The empty branch is the pass case. The prompt shows only for a living, armed
                    ' ped within 10 m, in line of sight, that passes the native check.
                    If THelper.Exists(targetEntity) AndAlso targetEntity.IsAlive AndAlso THelper.isPed(targetEntity) AndAlso Native.Function.Call(Of Boolean)(Hash.IS_PED_HUMAN, targetEntity) AndAlso CType(targetEntity, Ped).Weapons.Current.Hash <> WeaponHash.Unarmed AndAlso targetEntity.Position.DistanceTo(Game.Player.Character.Position) < 10 AndAlso hasLineOfSight(targetEntity) Then
                    ElseIf THelper.Exists(targetEntity) Then
                        Return
                    Else
                        Return
                    End If
                    If bUsingController Then
                        THelper.drawTextWithRect("A - Disarm target", 0.91, 0.9, 1)
                    Else
                        THelper.drawTextWithRect(disarmKey.ToString & " - Disarm target", 0.91, 0.9, 1)
                    End If

                    If THelper._iskeyPressed(disarmKey) OrElse (bUsingController AndAlso THelper.isButtonJustPressed(THelper.controls.INPUT_SPRINT)) Then
                        startDisarm(targetEntity)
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
