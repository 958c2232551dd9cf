' Adds vehicle hijacking, bullet firing, hostile-ped markers, knocking down peds and smashing
' through objects to the TFlash script, plus the constructor for tornado victims. hijackTick runs
' every tick: it picks a vehicle under the crosshair and caches it in hijackTarget, then on a key
' press dashes the player to a door point from getDoorPositions inside a blocking Wait loop before
' warping or jacking. fireBullet shoots one bullet just above the player, owned by the player or
' by nobody depending on how hostile the target is. smashThroughTick sends rays to smashEntity,
' which records each entity in smashedEntities and queues TVictim objects in meleeAttacksVictims.
' TTornadoVictim adds itself to tornadoVictims at most once for each entity handle.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports GTA.Math

Partial Public Class TFlash
    Inherits Script

    ''' <summary>
    ''' -1 means the weapon hash has not been looked up yet; fireBullet fills it in on its first
    ''' call and then reuses it.
    ''' </summary>
    Private bulletWeaponHash As Integer = -1

#Region "Hijack"

    ''' <summary>
    ''' Steps run in order each tick: watch for leaving the vehicle, the isPowerBusy gate, target
    ''' search, then the prompt and dash. The exit watch and the dash both block this tick through
    ''' Wait until they finish.
    ''' </summary>
    Private Sub hijackTick()
        If Exists(playerVehicle) Then
            If isButtonPressed(controls.INPUT_ENTER) Then
                ' Once ENTER is seen inside a vehicle, this polls every 10 ms and refreshes
                ' playerVehicle until CurrentVehicle no longer exists. Only then are the player's
                ' tasks cleared.
                While Exists(playerVehicle)
                    playerVehicle = Game.Player.Character.CurrentVehicle
                    Wait(10)
                End While
                Wait(200)
                Game.Player.Character.Task.ClearAllImmediately()
            End If
        End If

        If isPowerBusy() Then
            Return
        End If

        ' Entity under crosshair
        ' Frame skip, on avance dans les calculs que 1 frame sur 200
        Static maxDistance As Int16 = 20
        ' The raycast runs only when the counter is a multiple of 200 or no cached hijackTarget exists.
        ' Otherwise the last target is reused, with the reach found for it (75 for an airborne
        ' aircraft).
        If Not ((tickCounter Mod 200 <> 0) AndAlso Exists(hijackTarget)) Then
            hijackTarget = Nothing
            maxDistance = 20
            ' The capsule starts past the player, at 1.1 times the camera-to-player distance along
            ' the view, so the player's own body is not hit. For example, with the camera 4 units
            ' from the player it runs from 4.4 to 75 units ahead, with radius 1.
            Dim rayres As RaycastResult = World.RaycastCapsule(GameplayCamera.Position + GameplayCamera.Direction * GameplayCamera.Position.DistanceTo(Game.Player.Character.Position) * 1.1F, GameplayCamera.Position + GameplayCamera.Direction * 75, 1, IntersectOptions.Everything, Game.Player.Character)
            If rayres.DitHitEntity AndAlso isVehicle(rayres.HitEntity) Then
                ' An aircraft qualifies if it is airborne anywhere along the ray, or on the ground
                ' within 20 units. Any other vehicle must be within 20 units.
                If (rayres.HitEntity.Model.IsHelicopter OrElse rayres.HitEntity.Model.IsPlane) AndAlso (rayres.HitEntity.IsInAir OrElse rayres.HitEntity.Position.DistanceTo(Game.Player.Character.Position) < 20) Then
                    hijackTarget = rayres.HitEntity
                    If rayres.HitEntity.IsInAir Then
                        maxDistance = 75
                    End If
                ElseIf rayres.HitEntity.Position.DistanceTo(Game.Player.Character.Position) < 20 Then
                    hijackTarget = rayres.HitEntity
                End If
            End If
        End If

        ' A hijack needs an existing non-train vehicle and the player must be on foot. Because of
        ' the playerVehicle check, the prompt disappears while the player is driving.
        Dim veh As Vehicle = hijackTarget
        'no train hijack
        If Exists(veh) AndAlso isVehicle(veh) AndAlso Not Exists(playerVehicle) AndAlso Not veh.Model.IsTrain Then
            ' Bicycles, bikes and boats skip jackVehicle further down and are entered by a direct
            ' warp. They also always count as sliding in.
            Dim m_bSpecialVeh = veh.Model.IsBicycle OrElse veh.Model.IsBike OrElse veh.Model.IsBoat
            Dim vExtDoorPos As Vector3, vIntDoorPos As Vector3
            getDoorPositions(veh, vExtDoorPos, vIntDoorPos) 'get door position using seat_dside_f or seat_f, offset by heading 90
            ' Range is measured to the exterior door point, not to the vehicle: 20 units normally,
            ' and 75 when the cached target was airborne at raycast time.
            If Game.Player.Character.Position.DistanceTo(vExtDoorPos) < maxDistance Then
                Dim forceIn As Boolean = False
                If (m_bSpecialVeh OrElse Game.Player.Character.Position.DistanceTo(vExtDoorPos) - Game.Player.Character.Position.DistanceTo(vIntDoorPos) < 0) Then
                    forceIn = True 'mode slide, if ped is closer from inside door, slide into vehicle
                End If

                drawTextWithRect(hijackKey.ToString() + " - Hijack", 0.91, 0.938, 1.0)
                ' The hijack can be started by the keyboard hijackKey or by a fresh controller
                ' ENTER press, but not by ENTER held down.
                If _iskeyPressed(hijackKey) OrElse (bUsingController AndAlso isButtonJustPressed(controls.INPUT_ENTER)) Then

                    Dim bAirborneTarget As Boolean = False
                    ' Run mode, the jump animation and wall-running are all cleared first, so
                    ' their own logic does not fight the dash velocity set below.
                    If bRunMode Then
                        toggleMode()
                    End If
                    If bJumpStarted Then
                        bJumpStarted = False
                        anim_stopPedAnim(animDeadFall.dict, "dead_fall_up", 100)
                    End If
                    If bOnWall Then
                        bOnWall = False
                        ' Backdates timeLastWallContact by 10 seconds, so any elapsed-time check against it sees
                        ' the period as already over.
                        timeLastWallContact = Now() - New TimeSpan(0, 0, 10)
                    End If

                    ' The world is slowed to 0.2 for the dash and set back to 1 only after the
                    ' loop below ends.
                    Game.TimeScale = 0.2

                    If (veh.Model.IsHelicopter OrElse veh.Model.IsPlane) AndAlso veh.IsInAir Then
                        bAirborneTarget = True
                    End If
                    If bAirborneTarget Then
                        anim_playPedAnim(animDeadFall.dict, "dead_fall_up", 30, animFlags.CancelableWithMovement, False)
                        play3DSound(dataFolder & "boom2.wav", GameplayCamera.Position, False, True, 1, 25, 10000, 100)
                    Else
                        anim_playPedAnim(animMoveGeneric.dict, "sprint", 30, animFlags.CancelableWithMovement, False)
                    End If

                    ' Player collision is off while dashing, so the straight-line velocity is not
                    ' blocked by obstacles; it is turned back on once the loop ends.
                    setCollision(Game.Player.Character, False, True)

                    ' The loop runs until the player is within 1 unit of the exterior door. The
                    ' door is recomputed every step because the target keeps moving. For ground
                    ' targets the aim point is pinned to ground level plus 1 up.
                    Do While Game.Player.Character.Position.DistanceTo(vExtDoorPos) > 1
                        getDoorPositions(veh, vExtDoorPos, vIntDoorPos)
                        If Not bAirborneTarget Then
                            vExtDoorPos = getGroundPos(vExtDoorPos) + Vector3.WorldUp
                        End If
                        ' The max speed is raised again every step so the 125 or 250 velocity set
                        ' below is not capped by the engine.
                        Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, Game.Player.Character, 500.0)

                        Game.Player.Character.Heading = directionToHeading((vExtDoorPos - Game.Player.Character.Position).Normalized)

                        If bAirborneTarget Then
                            Game.Player.Character.Velocity = (vExtDoorPos - Game.Player.Character.Position).Normalized * 250
                        Else
                            Game.Player.Character.Velocity = (vExtDoorPos - Game.Player.Character.Position).Normalized * 125
                        End If
                        Wait(10)
                        If bAirborneTarget Then
                            anim_setAnimSpeed(animDeadFall.dict, "dead_fall_up", 5)
                        Else
                            anim_setAnimSpeed(animMoveGeneric.dict, "sprint", 15)
                        End If
                        ' Trails and the whoosh sound are updated on each 10 ms step. The whoosh
                        ' is stopped once the loop ends.
                        boneTrailsTick()

                        updateWooshSound()
                    Loop

                    setCollision(Game.Player.Character, True, True)
                    Game.TimeScale = 1

                    If bAirborneTarget Then
                        anim_stopPedAnim(animDeadFall.dict, "dead_fall_up", 2)
                    Else
                        anim_stopPedAnim(animMoveGeneric.dict, "sprint", 2)
                    End If

                    stopWooshSound()

                    If m_bSpecialVeh Then
                        stopAllRays()
                        ' The driver's tasks are cleared and AlwaysKeepTask is reset before the
                        ' leave-vehicle task is given. The driver is then ragdolled for 3000 ms
                        ' while the player is warped into the driver seat (-1).
                        Dim driver As Ped = veh.GetPedOnSeat(VehicleSeat.Driver)
                        If Exists(driver) Then
                            driver.Task.ClearAll()
                            driver.Task.ClearSecondary()

                            driver.AlwaysKeepTask = False
                            driver.AlwaysKeepTask = True

                            Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, driver, veh, 4096)
                            driver.CanRagdoll = True
                            If driver.Health < 0 Then
                                driver.Task.ClearAllImmediately()
                            End If
                            Native.Function.Call(Hash.SET_PED_TO_RAGDOLL, driver, 3000, 3000, 0, 0, 0)
                        End If
                        Native.Function.Call(Hash.TASK_WARP_PED_INTO_VEHICLE, Game.Player.Character, veh, -1)
                    Else
                        ' forceIn tells jackVehicle whether to slide in from the inside door.
                        jackVehicle(veh, forceIn)
                    End If

                    ' Refreshing playerVehicle here turns the Not Exists(playerVehicle) gate off
                    ' and turns the exit watch at the top of hijackTick on.
                    playerVehicle = Game.Player.Character.CurrentVehicle
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The results come back through the two ByRef vectors; the return value is always Nothing. A
    ''' bone lookup that gives Vector3.Zero is treated as a missing bone and falls back to the
    ''' driver's position or the vehicle's position.
    ''' </summary>
    Private Function getDoorPositions(vehicle As Vehicle, ByRef extDoorPos As Vector3, ByRef intDoorPos As Vector3) As Vector3
        If vehicle.Model.IsHelicopter OrElse vehicle.Model.IsPlane Then
            extDoorPos = getEntityBoneCoord(vehicle, "seat_dside_f")
            If extDoorPos = Vector3.Zero Then
                Dim peddriver As Ped = vehicle.GetPedOnSeat(VehicleSeat.Driver)
                If Exists(peddriver) Then
                    extDoorPos = peddriver.GetOffsetInWorldCoords(Vector3.Zero)
                End If
                If extDoorPos = Vector3.Zero Then
                    'pos veh
                    extDoorPos = vehicle.Position
                End If
            End If
        Else
            If vehicle.Model.IsBicycle OrElse vehicle.Model.IsBike OrElse vehicle.Model.IsBoat Then
                'pos veh
                extDoorPos = vehicle.Position
            Else
                extDoorPos = getEntityBoneCoord(vehicle, "seat_dside_f")
                If extDoorPos = Vector3.Zero Then
                    extDoorPos = getEntityBoneCoord(vehicle, "seat_f")
                End If

                ' Cars are shifted one heading+90 step out from the seat bone. This shift is
                ' applied even when both bone lookups gave zero, so for this branch the zero check
                ' below no longer matches.
                extDoorPos = extDoorPos + HeadingToDirection(vehicle.Heading + 90)
            End If
        End If

        If extDoorPos = Vector3.Zero Then
            extDoorPos = vehicle.Position
        End If

        ' heading-90 is opposite to the heading+90 shift above, so for ordinary vehicles
        ' intDoorPos lands back at the seat bone. The slide test compares the player's distance to
        ' these two points.
        intDoorPos = extDoorPos + HeadingToDirection(vehicle.Heading - 90)
        Return Nothing
    End Function

#End Region

#Region "FireBullets"

    ''' <summary>
    ''' The bullet goes from 1 to 2 units above the player. Owner: the player normally. Ownerless:
    ''' when the target ped, or a targeted vehicle's driver, is a non-cop human who passes the
    ''' hostility test.
    ''' </summary>
    Private Sub fireBullet()
        Dim shooter As Entity = Game.Player.Character
        If Exists(targetEntity) Then
            Dim targetPed As Ped = Nothing

            If isPed(targetEntity) Then
                targetPed = targetEntity
            ElseIf isVehicle(targetEntity) Then
                targetPed = DirectCast(targetEntity, Vehicle).GetPedOnSeat(VehicleSeat.Driver)
            End If

            If Exists(targetPed) AndAlso targetPed.IsHuman AndAlso Not isCop(targetPed) AndAlso (targetPed.RelationshipGroup = 1643019034 OrElse targetPed.GetRelationshipWithPed(Game.Player.Character) = Relationship.Dislike OrElse targetPed.GetRelationshipWithPed(Game.Player.Character) = Relationship.Hate OrElse targetPed.IsInCombatAgainst(Game.Player.Character)) Then
                shooter = Nothing
            End If
        End If

        Dim vPos As Vector3 = Game.Player.Character.Position + Vector3.WorldUp
        Dim vTarget As Vector3 = Game.Player.Character.Position + Vector3.WorldUp * 2
        ' The lookup is done only once. The asset is requested without waiting, so the first shots
        ' may fire before it has loaded.
        If bulletWeaponHash = -1 Then
            bulletWeaponHash = getHashKey("VEHICLE_WEAPON_PLAYER_BULLET")
            If Not Native.Function.Call(Of Boolean)(Hash.HAS_WEAPON_ASSET_LOADED, bulletWeaponHash) Then
                Native.Function.Call(Hash.REQUEST_WEAPON_ASSET, bulletWeaponHash, 31, False)
            End If
        End If

        ' Shots owned by the player skip the wanted-level build-up below.
        If Exists(shooter) Then
            Native.Function.Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, vPos.X, vPos.Y, vPos.Z, vTarget.X, vTarget.Y, vTarget.Z, 1, 1, bulletWeaponHash, shooter, 1, 1, 100.0)
        Else
            Native.Function.Call(Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS, vPos.X, vPos.Y, vPos.Z, vTarget.X, vTarget.Y, vTarget.Z, 1, 1, bulletWeaponHash, 0, 1, 1, 100.0)
            ' Ownerless shots build up wantedBuildUp in steps of 0.2. Starting from 0, about 11 shots are
            ' needed before wantedBuildUp passes 2 (11 × 0.2 ≈ 2.2, giving wanted level 2). The level is only
            ' ever raised here, never lowered.
            wantedBuildUp += 0.2
            If wantedBuildUp > 2 Then
                ' CInt rounds to the nearest integer, so a build-up of 2.2 sets level 2 and 2.6
                ' sets level 3.
                If Game.Player.WantedLevel < wantedBuildUp Then
                    Game.Player.WantedLevel = CInt(wantedBuildUp)
                End If
            End If
        End If
    End Sub

#End Region

#Region "Hostile markers"

    ''' <summary>
    ''' The hostility test is the same one fireBullet uses to make its shots ownerless. Each hostile
    ''' ped gets a small cone, alpha 150, drawn 1 unit above its head bone and aimed along the
    ''' camera direction.
    ''' </summary>
    Private Sub drawHostileMarkers()
        For Each i As Ped In storedPeds
            Try
                ' Each ped is wrapped in its own Try, so a ped that becomes invalid mid-loop skips
                ' only itself. The current target targetEntity never gets a marker.
                If Exists(i) AndAlso i.IsAlive AndAlso (Not Exists(targetEntity) OrElse targetEntity.Handle <> i.Handle) AndAlso i.IsHuman AndAlso Not isCop(i) AndAlso
            (i.RelationshipGroup = 1643019034 OrElse i.GetRelationshipWithPed(Game.Player.Character) = Relationship.Dislike OrElse i.GetRelationshipWithPed(Game.Player.Character) = Relationship.Hate OrElse i.IsInCombatAgainst(Game.Player.Character)) Then
                    Dim zPos As Vector3 = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, i, Bone.SKEL_Head, 0, 0, 0)
                    World.DrawMarker(MarkerType.UpsideDownCone, zPos + Vector3.WorldUp, RotationToDirection(GameplayCamera.Rotation), Vector3.Zero, New Vector3(1, 1, 1) * 0.2F, Drawing.Color.FromArgb(150, 200, 100, 0))
                End If
            Catch
            End Try
        Next
    End Sub

#End Region

#Region "Knock down peds ahead"

    Private Sub knockDownPedsAhead()
        Try
            ' Only runs above speed 20. The capsule, radius 0.2, reaches 1 unit in front of the
            ' player, and a ped hit with health under 300 is ragdolled for 1000 ms. Any exception
            ' is swallowed.
            If Game.Player.Character.Velocity.Length > 20 Then

                Dim rayRes As RaycastResult = World.RaycastCapsule(Game.Player.Character.Position, Game.Player.Character.GetOffsetInWorldCoords(Vector3.RelativeFront), 0.2, IntersectOptions.Everything, Game.Player.Character)

                If rayRes.DitHitEntity AndAlso isPed(rayRes.HitEntity) AndAlso rayRes.HitEntity.Health < 300 Then
                    setPedToRagdoll(rayRes.HitEntity, 1000, 1000, 0, True, True, False)
                End If
            End If
        Catch
        End Try
    End Sub

#End Region

#Region "Smash through"

    Private Sub smashThroughTick()
        If Not bSmashVehWindows Then
            Return
        End If

        ' smashedEntities remembers which entities were already struck so each is hit once. It is reset every
        ' 1500th tick, or as soon as the speed state no longer allows melee.
        If smashedEntities.Count > 0 AndAlso (tickCounter Mod 1500 = 0 OrElse Not bRunMode OrElse mSpeedMode <= TSpeedMode.low) Then
            smashedEntities.Clear()
        End If
        ' Rays are cast only in run mode, above low speed and when not jumping.
        If Not (bRunMode AndAlso mSpeedMode > TSpeedMode.low AndAlso Not bJumpStarted) Then
            Return
        End If

        Try
            Dim rayRes As RaycastResult
            ' posX takes the values -1 and 1, and posY goes from -3.5 to 1.5 in steps of 0.5. That
            ' gives 2 × 11 = 22 rays each tick, to points 3 units left or right, at each height, 1
            ' unit forward.
            Dim posX As Int16 = -1
            Do While posX <= 1
                Dim posY As Double = -3.5
                Do While posY <= 1.5
                    rayRes = World.Raycast(Game.Player.Character.Position, Game.Player.Character.GetOffsetInWorldCoords(Vector3.RelativeLeft * 3 * posX + Vector3.RelativeTop * CSng(posY) + Vector3.RelativeFront * 1), IntersectOptions.Everything, Game.Player.Character)
                    If rayRes.DitHitEntity Then
                        smashEntity(rayRes.HitEntity)
                    End If
                    posY += 0.5
                Loop
                posX += 2
            Loop
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each entity is recorded on its first hit even if nothing else is done to it, such as
    ''' attached entities.
    ''' </summary>
    Private Sub smashEntity(target As Entity)
        If entityListContains(smashedEntities, target.Handle) Then
            Exit Sub
        End If

        smashedEntities.Add(target)

        Dim victim As New TVictim(target)
        victim.flightDir = (target.Position + Vector3.WorldUp * 1 - Game.Player.Character.Position).Normalized
        ' The push speed scales with the player's speed. For example, a velocity length of 70
        ' gives 20 × 70 / 700 = 2.
        victim.desiredSpeed = 20 * (Game.Player.Character.Velocity.Length / 700)
        victim.timeKeepForce = 10
        victim.bSpawnBlood = False
        victim.bPlayPedMeshSound = False
        victim.bPlayVehCrashSound = False

        If isVehicle(target) Then
            Dim veh As Vehicle = CType(target, Vehicle)
            ' Window indices 0 to 3 are cast straight to VehicleWindow values, and the vehicle is
            ' then queued with a 10-unit force time.
            For i As Int16 = 0 To 3 'select each window
                veh.SmashWindow(CType(i, VehicleWindow))
            Next
            meleeAttacksVictims.Add(victim)
        Else
            Dim m_hash As Integer
            ' A detached ped with health under 300 only gets a shocking event at the player's
            ' position and is not queued. Other detached entities are queued with timeKeepForce
            ' 20.
            If isPed(target) AndAlso target.Health < 300 AndAlso Not target.IsAttached Then
                Dim vPos As Vector3 = Game.Player.Character.Position
                m_hash = Native.Function.Call(Of Integer)(Hash.ADD_SHOCKING_EVENT_AT_POSITION, 91, vPos.X, vPos.Y, vPos.Z, 1.0R)
            ElseIf Not target.IsAttached Then
                victim.timeKeepForce = 20
                meleeAttacksVictims.Add(victim)
            End If
        End If


    End Sub


#End Region

#Region "Tornado victim"

    Partial Private Class TTornadoVictim
        Public ent As Entity
        Private stage As Short
        Private spinSpeed As Double
        Private bIsVehicle As Boolean
        Private bIsPed As Boolean
        Private bCanEjectPassengers As Boolean
        Private trailFx As List(Of Integer)
        Private strength As Double
        Private bStopped As Boolean


        ''' <summary>
        ''' All fields are reset before the entity is checked. If pEnt does not exist, or its handle
        ''' is already in tornadoVictims, the instance is left unregistered.
        ''' </summary>
        Public Sub New(pEnt As Entity, Optional ByVal bSlowStart As Boolean = False)
            ent = Nothing
            stage = 0
            spinSpeed = 10
            bIsVehicle = False
            bIsPed = False
            bCanEjectPassengers = True
            trailFx = New List(Of Integer)
            strength = 1
            bStopped = False

            ent = pEnt
            If Exists(ent) Then

                ' The entity is registered in tornadoVictims once per handle. On a duplicate the constructor
                ' returns before tornadoVictims.Add, so this instance stays unregistered.
                For Each other As TTornadoVictim In tornadoVictims
                    ' Each comparison is wrapped in its own Try, so a stale entry does not abort
                    ' the duplicate scan.
                    Try
                        If Exists(other.ent) AndAlso other.ent.Handle = ent.Handle Then
                            Return
                        End If
                    Catch
                    End Try
                Next

                If bSlowStart Then
                    ' strength starts at 0 instead of 1 when a slow start is requested.
                    strength = 0 'slow speed start
                End If

                ' bIsPed is evaluated only for non-vehicles, so a vehicle is never treated as a
                ' ped.
                bIsVehicle = isVehicle(ent)
                If Not bIsVehicle Then
                    bIsPed = isPed(ent)
                Else
                    ' Vehicles are set so their wheels can break.
                    Native.Function.Call(Hash.SET_VEHICLE_WHEELS_CAN_BREAK, ent, True)
                End If

                ' Only living peds scream and are ragdolled, for 5000 ms.
                If bIsPed AndAlso ent.IsAlive Then
                    playScream(ent)
                    setPedToRagdoll(ent, 5000, 5000, 0, True, True, False)
                End If

                tornadoVictims.Add(Me)
            End If
        End Sub
    End Class

#End Region


End Class
