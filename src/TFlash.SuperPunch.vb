Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Media

Public Partial Class TFlash
    Inherits Script

    Private Partial Class TTornadoVictim

        ''' <summary>
        ''' Runs once per frame. Any exception ends the effect, including the one thrown when the
        ''' entity no longer exists: finish restores gravity and stops trails, then the instance
        ''' removes itself from tornadoVictims.
        ''' </summary>
        Public Sub tick()
            Try
                If Exists(ent) = True Then
                    If bStopped = True Then
                        Return
                    End If

                    If isVehicle(ent) Then
                        Native.Function.Call(Hash.SET_VEHICLE_GRAVITY, ent, False)
                    ElseIf isPed(ent) Then
                        Native.Function.Call(Hash.SET_PED_GRAVITY, ent, False)
                    Else
                        Native.Function.Call(Hash.SET_ENTITY_HAS_GRAVITY, ent, False)
                    End If

                    Dim power_coef As Double = 1.0
                    If bIsPed = True Then
                        power_coef = 2.0
                    End If

                    ' X and Y rotation shrink 5% per tick, so the entity levels out. Yaw grows by
                    ' spinSpeed * power_coef * strength: with spinSpeed 10, power_coef 2 and strength 1, that adds 20
                    ' degrees per tick.
                    Dim original_rotation = ent.Rotation
                    original_rotation.Y *= 0.95
                    original_rotation.X *= 0.95
                    original_rotation.Z += (spinSpeed * power_coef * strength)


                    ' spinSpeed climbs 0.1 per tick and stops growing once it reaches 30, which takes 300
                    ' ticks from 0.
                    If spinSpeed < 30.0 Then
                        spinSpeed += 0.1
                    End If

                    Native.Function.Call(Hash.SET_ENTITY_MOTION_BLUR, ent, True)
                    Native.Function.Call(Hash.SET_PED_MOTION_BLUR, ent, True)

                    If bIsPed = False AndAlso (ent.IsAttached() OrElse ent.Velocity.Length() = 0) Then
                        If (THelper.isEntAttachedToAnyPed(ent) OrElse THelper.isEntAttachedToAnyVehicle(ent) OrElse THelper.isEntAttachedToAnyObject(ent)) = False Then ent.Detach()
                    Else
                        If ent.IsAttached() = False Then ent.Rotation = original_rotation
                    End If

                    If bIsPed = False Then
                        ent.ApplyForceRelative(Vector3.RelativeLeft * 0.1 * strength, Vector3.RelativeBack * -200 * spinSpeed * strength)
                    End If

                    ' The bands on spinSpeed * strength are exclusive. Above 20, doors break at random. Only
                    ' between 10 and 20 does the once-only door opening and trail block run, and
                    ' above 30 fire starts once. With strength at 1, the product passes 10 after about
                    ' 100 ticks.
                    If spinSpeed * strength > 20 Then
                        If bIsVehicle = True Then
                            ' At most one door breaks per tick: each index has a 20% chance, and
                            ' the loop exits at the first break.
                            For v As Short = 0 To 6
                                If rnd.NextDouble < 0.2 Then
                                    Native.Function.Call(Hash.SET_VEHICLE_DOOR_BROKEN, ent, v, 0)
                                    Exit For
                                End If
                            Next

                            If rnd.NextDouble < 0.2 Then
                                Native.Function.Call(Hash._DETACH_VEHICLE_WINDSCREEN, ent)
                                ' bCanEjectPassengers is cleared here, so passengers are thrown out only once per
                                ' instance.
                                If bCanEjectPassengers = True Then
                                    bCanEjectPassengers = False
                                    THelper.evadePassengers(ent, Nothing, WeaponHash.Unarmed)
                                End If
                            End If
                        End If
                    ElseIf spinSpeed * strength > 10 Then
                        If stage = 0 Then
                            stage = 1
                            If bIsVehicle = True Then
                                For v As Short = 0 To 6
                                    Native.Function.Call(Hash.SET_VEHICLE_DOOR_OPEN, ent, v, 1, 1)
                                    Native.Function.Call(Hash._SET_VEHICLE_DOOR_BREAKABLE, ent, v, True)
                                Next

                                ' Trails are created only while trailFx is empty, and their handles
                                ' stay in trailFx so finish can stop them. rnd.Next(2, 5) never returns
                                ' 5, so the loop runs 3 to 5 times. Next takes Integers, so the
                                ' Double bounds are rounded first: dimensions.X of 4.5 gives
                                ' Next(1, 3), which returns 1 or 2.
                                If trailFx.Count = 0 Then
                                    Dim emitter_model = ent.Model
                                    Dim dimensions = emitter_model.GetDimensions()
                                    For i As Integer = 0 To rnd.Next(2, 5)
                                        trailFx.Add(ptfx_startOnEntity(ent, "proj_grenade_trail", "scr_agencyheistb", New Vector3(rnd.Next(dimensions.X * 0.2, dimensions.X * 0.75), rnd.Next(dimensions.Y * 0.2, dimensions.Y * 0.75), rnd.Next(dimensions.Z * -0.35, dimensions.Z * 0.35)), Vector3.Zero, 3.5))
                                    Next
                                End If
                            End If
                        End If
                    End If

                    If bIsPed = True Then
                        If CType(ent, Ped).IsRagdoll = True Then setPedToRagdoll(ent, 7000, 7000, 0, True, True, False)
                        If spinSpeed * strength > 10 Then
                            ' Blood effects and the 50 damage apply only on ticks where tickCounter is a
                            ' multiple of 200.
                            If tickCounter Mod 200 = 0 Then
                                ptfx_triggerOnPedBone(ent, Bone.SKEL_R_Hand, "scr_rotor_blade_blood", "scr_trevor2", Nothing, Nothing, 1)
                                ptfx_triggerOnPedBone(ent, Bone.SKEL_L_Foot, "scr_rotor_blade_blood", "scr_trevor2", Nothing, Nothing, 1)
                                ptfx_triggerOnPedBone(ent, Bone.SKEL_ROOT, "scr_trev4_747_blood_impact", "scr_solomon3", Nothing, Nothing, 1)

                                applyPedBloodDamage(ent, "BigRunOverByVehicle")
                                applyPedBloodDamage(ent, "Car_Crash_Heavy")
                                damagePed(ent, 50, 1)
                            End If
                        End If
                    End If

                    If spinSpeed * strength > 30 Then
                        ' Setting stage to 3 makes the fire and vehicle wrecking run only once.
                        If stage <> 3 Then
                            stage = 3
                            Native.Function.Call(Hash.START_ENTITY_FIRE, ent)

                            If bIsVehicle = True Then
                                CType(ent, Vehicle).EngineCanDegrade = True
                                CType(ent, Vehicle).EngineHealth = -1
                                CType(ent, Vehicle).PetrolTankHealth = -1
                            End If
                        End If
                    End If

                    Dim dist_coef As Double = 2.5
                    If bIsPed = True Then dist_coef = 1

                    ' The target height is trickTargetPos.Z plus dist_coef * trickRadiusFactor. Below it the entity is pushed
                    ' up. Above it, velocity is replaced with a slow drift down, so the entity
                    ' hovers around that height.
                    If ent.Position.Z < (trickTargetPos + Vector3.WorldUp * dist_coef * trickRadiusFactor).Z Then
                        ent.ApplyForce(Vector3.WorldUp * 0.3 * strength)
                    Else
                        ent.Velocity = Vector3.WorldDown * 0.1 * strength
                    End If

                    ' The pull toward trickTargetPos grows with horizontal distance. Z is zeroed so this force
                    ' does not fight the height control above. Example: 8 units away with strength 0.5
                    ' gives a force of 4.
                    Dim direction_change = trickTargetPos - ent.Position
                    direction_change.Z = 0
                    ent.ApplyForce(direction_change * strength)

                    ' strength scales every force, so the effect fades in. Rising 0.015 per tick, it
                    ' goes from 0 to the cap of 1 in about 67 ticks.
                    If strength < 1 Then
                        strength += 0.015
                        If strength > 1 Then strength = 1
                    End If
                Else
                    Throw New Exception("gone")
                End If
            Catch ex As Exception
                finish()
                tornadoVictims.Remove(Me)
            End Try
        End Sub

        ''' <summary>
        ''' Gravity is restored for the kind of entity that was flagged. The entity is then pushed
        ''' away from trickTargetPos with force 60, keeping 20% of the vertical part. Errors are swallowed
        ''' because the entity may already be gone.
        ''' </summary>
        Public Sub finish()
            Try
                If bIsVehicle = True Then
                    Native.Function.Call(Hash.SET_VEHICLE_GRAVITY, ent, True)
                ElseIf bIsPed = True Then
                    Native.Function.Call(Hash.SET_PED_GRAVITY, ent, True)
                Else
                    Native.Function.Call(Hash.SET_ENTITY_HAS_GRAVITY, ent, True)
                End If

                For Each ptfx In trailFx
                    THelper.ptfx_stop(ptfx)
                Next

                Dim pushDir = Vector3.Normalize(ent.Position - trickTargetPos)
                pushDir.Z *= 0.2
                ent.ApplyForce(pushDir * 60)
            Catch ex As Exception

            End Try
        End Sub
    End Class

    Private Class TSuperPunch
        Public startTime As Double = 0.0
        Public chargeTime As Double = 0.0
        Public hitTime As Double = 0.0
        Public endTime As Double = 0.0
        Public animDict As String = ""
        Public anim As String = ""
        Public boneId As Bone = Bone.SKEL_R_Hand
        Public target As Entity = Nothing
        Public bAttacking As Boolean = False
        Private attackDir As Vector3
        Private bDashing As Boolean = True
        Private bWaitingForAnim As Boolean = True
        Private bPlayEffects As Boolean = True
        Public attackSpeed As Double = 200
        Private slowMoStart As DateTime
        Private bSlowMo As Boolean = False
        Private noTargetTime As DateTime
        Private startPos As Vector3
        Public forceCoef As Double = 0.1
        Private attackStartTime As DateTime
        Public animSpeedForHit As Double = 0.1
        Public animTimeAmountForHit As Double = 0.03

        Public Function attack(ent As Entity) As Boolean
            ' Returns False without changes if an attack is already running.
            If bAttacking = True Then Return False

            target = ent

            ' When mSpeedMode is above 1, no target is kept, and the dash follows the camera direction.
            If mSpeedMode > TSpeedMode.low Then target = Nothing

            bAttacking = True
            If Exists(target) = True Then
                attackDir = Vector3.Normalize(target.Position - Game.Player.Character.Position)
            Else
                Game.Player.Character.Heading = directionToHeading(GameplayCamera.Direction)
                attackDir = THelper.RotationToDirection(Game.Player.Character.Rotation)
                noTargetTime = Now
            End If
            Game.Player.Character.Task.ClearAllImmediately()
            attackDir.Z = -0.1

            Game.Player.Character.Rotation = THelper.directionToRotation(attackDir, 0)
            startPos = Game.Player.Character.Position

            ' The dash starts from 200 on every attack; running raises it by 15%.
            attackSpeed = 200
            If mSpeedMode > TSpeedMode.low Then
                attackSpeed *= 1.15
                Game.Player.Character.Velocity += Vector3.WorldDown * 5
            Else
                Game.Player.Character.Velocity = Vector3.Zero
            End If
            Game.TimeScale = 1.0
            bDashing = True
            bWaitingForAnim = True
            bPlayEffects = True
            attackStartTime = Now

            Return True
        End Function

        Private Sub stopAttack()
            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "RaceTurbo")
            Game.Player.Character.Velocity = Vector3.Zero
            THelper.anim_stopPedAnim(animDict, anim, 2)
            target = Nothing
            bTimeSlowed = True
            timeSlowedStart = Now
            stopWooshSound()
            If bAimPressed = False Then
                Game.TimeScale = 1.0
            End If
            bAttacking = False
        End Sub

        Public Sub tick()
            If bSlowMo = True Then
                bSlowMo = Now.Subtract(slowMoStart).TotalMilliseconds < 200
                If bSlowMo = False Then
                    If bAimPressed = False Then
                        Game.TimeScale = 1.0
                    End If
                Else
                    Game.TimeScale = 0.2
                End If
            End If

            If bAttacking = False Then Return

            ' The attack is aborted after 2000 ms, or 4000 when bAimPressed is True, or as soon as the
            ' player ragdolls or dies.
            Dim time_for_attack_miss As Short = 2000
            If bAimPressed = True Then time_for_attack_miss = 4000

            Dim bTimeLimit As Boolean = False
            If Game.Player.Character.IsRagdoll = False AndAlso Game.Player.Character.IsDead = False AndAlso Now.Subtract(attackStartTime).TotalMilliseconds <= time_for_attack_miss = True Then
            Else
                bTimeLimit = True
            End If

            If bTimeLimit = True Then
                stopAttack()
                Return
            End If

            ' Until the animation has been seen playing, it is restarted whenever more than 100 ms
            ' have passed. Once it has played, its end finishes the attack.
            If anim_isPlayingPedAnim(animDict, anim, 1) = False Then
                If bWaitingForAnim = False Then
                    stopAttack()
                    Return
                End If

                If THelper.timeSinceLastAnimPlay() > 100 Then          'restart animation if anim was interrupted by player
                    THelper.anim_playPedAnim(animDict, anim, 100, THelper.animFlags.unk2_air, False)
                End If
                Return
            End If
            bWaitingForAnim = False

            If bAimPressed = True Then
                Game.TimeScale = 0.1
            End If

            Dim anim_time = THelper.anim_getAnimTime(animDict, anim)

            ' The animation is skipped ahead to startTime if it starts earlier.
            If anim_time < startTime Then
                THelper.anim_setAnimTime(animDict, anim, startTime)
            End If

            ' The phase is picked by anim_time. Within 0.01 of chargeTime the player aims. Within
            ' animTimeAmountForHit of hitTime the hit happens: with hitTime 0.5 and the default
            ' 0.03, that window is 0.47 to 0.53. At any other time the animation is sped through.
            If System.Math.Abs(anim_time - chargeTime) < 0.01 Then
                Game.TimeScale = 0.1

                If mSpeedMode > TSpeedMode.low Then
                    THelper.anim_setAnimSpeed(animDict, anim, 15)
                Else
                    THelper.anim_setAnimSpeed(animDict, anim, 15)
                End If

                If THelper.Exists(target) Then
                    attackDir = Vector3.Normalize(target.Position - Game.Player.Character.Position)
                    attackDir.Z = -0.1
                End If

                Game.Player.Character.Rotation = THelper.directionToRotation(attackDir, 0)
            ElseIf System.Math.Abs(anim_time - hitTime) < animTimeAmountForHit Then
                If bAimPressed = False Then restoreTimeScale()

                ' bPlayEffects lets the sound and screen effect fire only once per attack. The
                ' effect is stopped before it starts so it replays from the beginning.
                If bPlayEffects = True Then
                    bPlayEffects = False

                    THelper.play3DSound(dataFolder & "boom.wav", GameplayCamera.Position, False, True, 2, 25, 10000, 100)


                    Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "RaceTurbo")
                    Native.Function.Call(Hash._START_SCREEN_EFFECT, "RaceTurbo", 0, True)
                End If

                ' The max speed is raised so the dash velocity set below is not capped.
                Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, Game.Player.Character, 1000.0)
                If mSpeedMode > TSpeedMode.low Then
                    THelper.anim_setAnimSpeed(animDict, anim, animSpeedForHit)
                Else
                    THelper.anim_setAnimSpeed(animDict, anim, animSpeedForHit + 0.15)
                End If

                Dim hand_pos = Game.Player.Character.GetBoneCoord(boneId)

                If bDashing = True Then
                    timeLastHit = Now
                    handRayLength = 1.0

                    If Exists(target) Then
                        Dim curr_pos = Game.Player.Character.Position

                        ' The dash re-aims only while the player is nearer to startPos than the
                        ' target is, so it never turns back after passing the target.
                        If curr_pos.DistanceTo(startPos) < target.Position.DistanceTo(startPos) Then
                            attackDir = Vector3.Normalize(target.Position - Game.Player.Character.Position)
                            attackDir.Z = -0.1
                        End If
                    Else
                        ' Without a target, the dash lasts at most 1000 ms. In every case it also
                        ' stops beyond 15 units from startPos, or 35 when mSpeedMode is above 1.
                        If Now.Subtract(noTargetTime).TotalMilliseconds > 1000 Then
                            bDashing = False
                        End If
                    End If

                    If mSpeedMode > TSpeedMode.low Then
                        If (Game.Player.Character.Position.DistanceTo(startPos) > 35) Then bDashing = False
                    Else
                        If (Game.Player.Character.Position.DistanceTo(startPos) > 15) Then bDashing = False
                    End If


                    updateWooshSound(TSpeedMode.high)
                    Game.Player.Character.Rotation = THelper.directionToRotation(attackDir, 0)

                    If (Exists(target) = False OrElse (Game.Player.Character.Position.DistanceTo(target.Position) > 1)) OrElse (Game.Player.Character.Position.DistanceTo(startPos) < 2) Then
                        ' Each tick, velocity moves halfway toward attackDir * attackSpeed plus a
                        ' slight downward pull. Starting from rest at speed 200, that is about
                        ' 100, then 150, then 175.
                        Game.Player.Character.Velocity += (attackDir * attackSpeed + Vector3.WorldDown * 2 - Game.Player.Character.Velocity) * 0.5
                    End If

                    If (Exists(target) = True AndAlso (Game.Player.Character.Position.DistanceTo(target.Position) < 1 OrElse Game.Player.Character.IsTouching(target))) OrElse (Exists(target) = True AndAlso target.IsTouching(Game.Player.Character)) Then
                        bDashing = False
                        Game.Player.Character.Velocity = Vector3.Zero
                        hitEntity(target)
                    End If

                    Game.TimeScale = 0.5
                Else
                    Game.Player.Character.Velocity = Vector3.Zero
                    stopWooshSound()
                End If

                Dim dist_coef As Double = 1.0
                If mSpeedMode > TSpeedMode.low Then dist_coef = 2.0

                ' Peds and vehicles within 1 unit of the hand are gathered into one list, or
                ' within 2 units when mSpeedMode is above 1. A failure on one entity does not skip the
                ' rest.
                Dim peds = New List(Of Entity)
                For Each p In World.GetNearbyPeds(hand_pos, dist_coef * 1)
                    peds.Add(p)
                Next
                For Each veh In World.GetNearbyVehicles(hand_pos, dist_coef * 1)
                    peds.Add(veh)
                Next
                For Each nearby_ent In peds
                    Try
                        If Exists(nearby_ent) AndAlso isPlayer(nearby_ent, False) = False AndAlso (nearby_ent.Position.DistanceTo(hand_pos) < dist_coef * 1 OrElse nearby_ent.IsTouching(Game.Player.Character) OrElse Game.Player.Character.IsTouching(nearby_ent)) AndAlso nearby_ent.IsAttachedTo(Game.Player.Character) = False Then
                            hitEntity(nearby_ent)
                        End If
                    Catch
                    End Try
                Next

                ' The capsule cast ignores the player and catches entities ahead that the
                ' hand-radius search misses.
                Dim raycast = World.RaycastCapsule(Game.Player.Character.Position, Game.Player.Character.Position + attackDir, 0.5 * dist_coef, IntersectOptions.Everything, Game.Player.Character)
                If raycast.DitHitEntity AndAlso (raycast.HitEntity.IsAttachedTo(Game.Player.Character) = False) Then hitEntity(raycast.HitEntity)
            Else
                ' Outside the charge and hit windows, the animation is sped up at time scale 0.1.
                ' The exception is when bAimPressed is True and the hit has already passed.
                If (bAimPressed = True AndAlso anim_time >= hitTime) = False Then
                    Game.TimeScale = 0.1

                    If mSpeedMode > TSpeedMode.low Then
                        THelper.anim_setAnimSpeed(animDict, anim, 20)
                    Else
                        THelper.anim_setAnimSpeed(animDict, anim, 15)
                    End If
                End If

                If anim_time > hitTime Then
                    THelper.anim_setAnimSpeed(animDict, anim, 1.0)
                    restoreTimeScale()
                End If
            End If

            followGround(True)

            ' The attack ends once the animation passes endTime.
            If anim_time > endTime Then
                stopAttack()
            End If
        End Sub

        Private Sub restoreTimeScale()
            If bSlowMo = False Then Game.TimeScale = 1.0
        End Sub

        Private Sub hitEntity(victim_ent As Entity)
            ' punchHitHandles keys by handle, so an entity is hit only once while its handle stays in punchHitHandles.
            If punchHitHandles.Contains(victim_ent.Handle) = False Then
                punchHitHandles.Add(victim_ent.Handle)
                timeLastHit = Now
                handRayLength = 1.0

                If isPed(victim_ent) AndAlso pedListContains(hitPeds, victim_ent.Handle) = False Then
                    hitPeds.Add(victim_ent)
                    timeLastPedHit = Now
                End If

                If isPed(victim_ent) OrElse isVehicle(victim_ent) Then
                    ' Hitting a ped or vehicle ends the dash unless the player is still within 1
                    ' unit of startPos.
                    bDashing = Game.Player.Character.Position.DistanceTo(startPos) < 1
                End If

                ' speedCoef is 1, 3 or 5. At the default forceCoef of 0.1, the 150 floor always
                ' wins: with speedCoef 5, 200 * 2.5 * 0.1 = 50. desiredSpeed also stays at its
                ' floor of 10, since 10 * 5 * 0.1 = 5.
                Dim speedCoef As Double = 1.0
                If mSpeedMode = TSpeedMode.med Then
                    speedCoef = 3.0
                ElseIf mSpeedMode = TSpeedMode.high Then
                    speedCoef = 5.0
                End If

                If isPed(victim_ent) Then
                    damagePed(victim_ent, System.Math.Max(150, 200 * System.Math.Max(1.0, speedCoef * 0.5) * forceCoef), 1)

                    Dim victim As New TVictim(victim_ent)
                    victim.flightDir = THelper.RotationToDirection(Game.Player.Character.Rotation) + Vector3.WorldUp * 0.3
                    victim.desiredSpeed = System.Math.Max(10.0, 10.0 * speedCoef * forceCoef)
                    victim.timeKeepForce = 100
                    meleeAttacksVictims.Add(victim)
                Else
                    If isVehicle(victim_ent) Then
                        Dim veh = CType(victim_ent, Vehicle)

                        For i As Short = 0 To 7
                            If rnd.NextDouble() < 0.35 Then veh.BreakDoor(i)
                        Next

                        Dim dirV = THelper.RotationToDirection(Game.Player.Character.Rotation)
                        ' Damage is applied every 0.1 along the first 1.5 units ahead of the
                        ' player. At speedCoef 5, that is 1250 damage with a radius of 50.
                        For r_offset As Double = 0.0 To 1.5 Step 0.1
                            Dim force_pos = veh.GetOffsetFromWorldCoords(Game.Player.Character.Position + dirV * r_offset)
                            Native.Function.Call(Hash.SET_VEHICLE_DAMAGE, veh, force_pos.X, force_pos.Y, force_pos.Z, 1000 * System.Math.Max(1.0, speedCoef * 0.25), 20 * System.Math.Max(1.0, speedCoef * 0.5), 1)
                        Next
                    End If

                    Dim victim1 As New TVictim(victim_ent)
                    victim1.flightDir = THelper.RotationToDirection(Game.Player.Character.Rotation) + Vector3.WorldUp * 0.3

                    victim1.desiredSpeed = System.Math.Max(5.0, 9.5 * speedCoef * forceCoef)
                    victim1.timeKeepForce = 100
                    meleeAttacksVictims.Add(victim1)
                End If
            End If
        End Sub
    End Class

    Private Partial Class TTrackedPed
        Public ped As Ped
        Private weapon As Weapon
        Private ammo As Integer
    End Class
End Class
