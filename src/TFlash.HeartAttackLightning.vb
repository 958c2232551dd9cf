' Implements two of the player's powers: a knife takedown that holds one victim ped, and a
' lightning orb that is carried in the right hand and then flies at a target. It also holds disarm
' cleanup, suit stat setup and a target marker. startHeartAttack and throwLightningObject set up
' the state, heartAttackTick and handleLightningThrow move it on, and endHeartAttack and
' releaseLightningObject tear it down. Every teardown path sets Game.TimeScale back to 1 and stops
' the rays. isPowerBusy reads the flags of all these powers, so a throw cannot start while another
' power or a punch is running.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing

Partial Public Class TFlash
    Inherits Script

    ''' <summary>
    ''' heartAttackTick and handleLightningThrow advance one step per call and keep their progress
    ''' in the fields below.
    ''' </summary>
    Private Shared rnd As Random
    ''' <summary>
    ''' Armor value that applySuitStats gives the player.
    ''' </summary>
    Dim suitArmor As Integer
    ''' <summary>
    ''' Max health that applySuitStats sets. The player's current health is raised to this value but
    ''' never lowered.
    ''' </summary>
    Dim suitHealth As Integer
    ''' <summary>
    ''' The ped being taken down. It is Nothing when no takedown is running. startHeartAttack
    ''' accepts a new victim only while no victim exists.
    ''' </summary>
    Dim heartAttackVictim As Ped
    ''' <summary>
    ''' Makes sure the blood effect, the sounds and the critical-hit change run only once per
    ''' takedown.
    ''' </summary>
    Dim bVictimBled As Boolean
    ''' <summary>
    ''' Set once the player's knife anim is seen playing. It stays False while the anim is still
    ''' being started. isPowerBusy reads it.
    ''' </summary>
    Dim bHeartAttackActive As Boolean
    ''' <summary>
    ''' True from startHeartAttack until the victim's anim is first seen playing. After that, the
    ''' victim anim is not started again.
    ''' </summary>
    Dim bVictimAnimPending As Boolean
    ''' <summary>
    ''' Either the rear or the front takedown anim, chosen in startHeartAttack. It decides the
    ''' victim's heading, the attach rotation and the direction of the final push.
    ''' </summary>
    Dim victimAnim As String
    ''' <summary>
    ''' Invisible prop that is carried in the right hand and then flown. The particle effects are
    ''' attached to it.
    ''' </summary>
    Dim lightningProp As Prop
    ''' <summary>
    ''' True from a successful throwLightningObject until releaseLightningObject, so it covers both
    ''' the charge and the flight.
    ''' </summary>
    Dim isLightningCharging As Boolean
    ''' <summary>
    ''' Unit vector the orb flies along.
    ''' </summary>
    Dim lightningDirection As Vector3
    ''' <summary>
    ''' Particle handles on the orb. The value -1 means none is running, and handleLightningThrow
    ''' starts all three when lightningFx1 is -1.
    ''' </summary>
    Dim lightningFx1 As Integer
    Dim lightningFx2 As Integer
    Dim lightningFx3 As Integer
    ''' <summary>
    ''' Set when the orb spawns and set again when it leaves the hand, so the flight timers count
    ''' from the release.
    ''' </summary>
    Dim lightningStartTime As Date
    ''' <summary>
    ''' When set, each tick is handed to handleLightningHit instead of the throw logic.
    ''' </summary>
    Dim lightningHasHit As Boolean
    Dim bLightningInFlight As Boolean
    ''' <summary>
    ''' Flight speed. It starts at 100 and grows by 5 each flight tick.
    ''' </summary>
    Dim lightningSpeed As Double
    Dim bLightningSpawned As Boolean
    ''' <summary>
    ''' Start of the whole throw. handleLightningThrow releases the orb 3000 ms after it.
    ''' </summary>
    Dim lightningChargeTime As Date
    ''' <summary>
    ''' When True, lightningTimeFactor doubles the flight time limits.
    ''' </summary>
    Dim playerTransIsApprochingGoal As Boolean
    Private Shared lightningPropModel As Model

    ''' <summary>
    ''' Ends a disarm: stops the punch anim, lets go of disarmPed, clears both disarm flags and
    ''' restores normal time.
    ''' </summary>
    Private Sub endDisarm()

        THelper.anim_stopPedAnim(animMeleeFpsB.dict, "heavy_punch_a", 2)

        ' disarmPed may already be gone; failures are ignored so that the reset below still runs.
        Try
            disarmPed.Detach()
            disarmPed.Weapons.RemoveAll()
            disarmPed.CanSwitchWeapons = True
        Catch ex As Exception

        End Try

        disarmPed = Nothing
        bDisarmPunching = False
        bDisarming = False

        ' Restores normal speed in case the disarm had slowed time.
        Game.TimeScale = 1

        stopAllRays()
        stopWooshSound()
        trackFightingPeds(True)

    End Sub

    ''' <summary>
    ''' Gives the player the suit's health and armor values.
    ''' </summary>
    Private Sub applySuitStats()

        Native.Function.Call(Hash.SET_PED_MAX_HEALTH, Game.Player.Character, suitHealth)
        If Game.Player.Character.Health < suitHealth Then Game.Player.Character.Health = suitHealth
        ' The armor is read here, before SET_PED_ARMOUR replaces it. Swapping these two lines
        ' would store suitArmor instead of the player's earlier armor.
        armorBeforeSuit = Game.Player.Character.Armor

        Native.Function.Call(Hash.SET_PED_ARMOUR, Game.Player.Character, suitArmor)

    End Sub

    ''' <summary>
    ''' Runs the knife takedown on heartAttackVictim, keyed on the knife anim's progress.
    ''' </summary>
    Private Sub heartAttackTick()

        ' When the victim no longer exists, the else branch below cleans up a takedown that had
        ' begun.
        If THelper.Exists(heartAttackVictim) Then

            ' If the player is ragdolled or dead, endHeartAttack runs but skips the throw, which
            ' needs a standing player.
            If Game.Player.Character.IsRagdoll OrElse Game.Player.Character.IsDead Then
                endHeartAttack()
                Exit Sub
            End If

            boneTrailsTick()

            ' Until the player's knife anim is playing, each tick only tries to start it, at most
            ' once per 100 ms. None of the takedown steps run before that.
            If Not THelper.anim_isPlayingPedAnim(animKnife.dict, "knife_short_range_0", 1) Then

                If THelper.timeSinceLastAnimPlay > 100 Then
                    THelper.anim_playPedAnim(animKnife.dict, "knife_short_range_0",
                                             10, THelper.animFlags.unk2_air, False)
                End If

            Else

                bHeartAttackActive = True

                'force movement to hit him
                Dim newPos As Vector3 = Game.Player.Character.GetOffsetInWorldCoords(Vector3.RelativeFront * 0.8 + Vector3.RelativeRight * 0.05)
                ' Drives the victim toward a point 0.8 in front of the player and 0.05 to the
                ' right. For example, a gap of 2 units gives a speed of 10.
                heartAttackVictim.Velocity = (newPos - heartAttackVictim.Position) * 5

                ' For the rear takedown, the victim faces along the player-to-victim line, away
                ' from the player. Otherwise the victim faces the player.
                If victimAnim = "victim_knife_rear_takedown" Then
                    heartAttackVictim.Heading = THelper.directionToHeading(Vector3.Normalize(heartAttackVictim.Position - Game.Player.Character.Position))
                Else
                    heartAttackVictim.Heading = THelper.directionToHeading(Vector3.Normalize(Game.Player.Character.Position - heartAttackVictim.Position))
                End If

                ' These calls turn off the victim's dives, ambient and gesture anims, ragdoll and
                ' event reactions, so nothing breaks the scripted anim.
                Native.Function.Call(Hash.SET_PED_CAN_EVASIVE_DIVE, heartAttackVictim, False)
                Native.Function.Call(Hash.SET_PED_CAN_PLAY_AMBIENT_ANIMS, heartAttackVictim, False)
                Native.Function.Call(Hash.SET_PED_CAN_PLAY_AMBIENT_BASE_ANIMS, heartAttackVictim, False)
                Native.Function.Call(Hash.SET_PED_CAN_PLAY_GESTURE_ANIMS, heartAttackVictim, False)
                Native.Function.Call(Hash.SET_PED_CAN_PLAY_VISEME_ANIMS, heartAttackVictim, False)
                Native.Function.Call(Hash.SET_PED_CAN_RAGDOLL, heartAttackVictim, False)
                Native.Function.Call(Hash.SET_BLOCKING_OF_NON_TEMPORARY_EVENTS, heartAttackVictim, True)

                'pull him in
                Dim newDistToP As Double = Game.Player.Character.Position.DistanceTo(heartAttackVictim.Position)
                ' Beyond 2 units the player is flung at the victim at ten times the gap. For
                ' example, a 3-unit gap gives a speed of 30.
                If newDistToP > 2 Then
                    Game.Player.Character.Velocity = (heartAttackVictim.Position - Game.Player.Character.Position) * 10
                End If

                ' animTime is the knife anim's progress and drives every phase below: the woosh
                ' plays before 0.37, the hold runs from 0.37 to 0.39, the bleed happens once after
                ' 0.37, and the takedown ends after 0.6.
                Dim animTime As Double = THelper.anim_getAnimTime(animKnife.dict, "knife_short_range_0")

                If Not THelper.anim_isPlayingPedAnim(heartAttackVictim, animKnife.dict, victimAnim, 1) Then

                    ' The victim anim is only retried while it is still pending. Once it has
                    ' played, it is not started again when it finishes.
                    If bVictimAnimPending AndAlso THelper.timeSinceLastAnimPlay() > 100 Then
                        THelper.anim_playPedAnimSecure(heartAttackVictim, animKnife.dict, victimAnim, 10,
                                                       THelper.animFlags.unk2_air, False)
                    End If

                Else

                    bVictimAnimPending = False

                End If

                ' Set every tick so that time runs normally during the takedown.
                Game.TimeScale = 1

                If animTime < 0.37 Then
                    updateWooshSound(TSpeedMode.none)
                End If

                ' The window from 0.37 to 0.39 holds the stab by slowing the knife anim to 0.02.
                ' The attach, sound and stopWooshSound are guarded by IsAttachedTo, so they run on
                ' the first tick in the window only.
                If animTime > 0.37 AndAlso animTime < 0.39 Then

                    THelper.anim_setAnimSpeed(animKnife.dict, "knife_short_range_0", 0.02)

                    If Not heartAttackVictim.IsAttachedTo(Game.Player.Character) Then

                        If victimAnim = "victim_knife_rear_takedown" Then
                            THelper.attachEntToEnt(heartAttackVictim, Game.Player.Character, Bone.SKEL_Spine1, 0, New Vector3(-0.2, 0.8, 0.3), New Vector3(0, 0, 0), False, False, False, False, True)
                        Else
                            THelper.attachEntToEnt(heartAttackVictim, Game.Player.Character, Bone.SKEL_Spine1, 0, New Vector3(-0.2, 0.8, 0.3), New Vector3(0, 0, 180), False, False, False, False, True)
                        End If

                        ' rnd.Next(1, 3) returns 1 or 2, so ht_1 or ht_2 is played.
                        THelper.play3DSound(dataFolder & "ht_" & rnd.Next(1, 3) & ".wav",
                                            GameplayCamera.Position,
                                            False, True, 1, 25, 10000, 100)

                        stopWooshSound()

                    End If

                    ' This is refreshed on every tick inside the window.
                    timeLastHit = Now
                    handRayLength = 0.5

                    'blood
                    If tickCounter Mod 20 = 0 Then
                        THelper.ptfx_triggerOnPedBone(Game.Player.Character, Bone.SKEL_R_Hand, "scr_finale2_blood_entry", "scr_finale2", Vector3.Zero, Vector3.Zero, 0.5)
                        THelper.ptfx_triggerOnPedBone(Game.Player.Character, Bone.SKEL_R_Hand, "scr_finale2_blood_entry", "scr_finale2", Vector3.Zero, New Vector3(0, 0, 180), 0.2)
                    End If

                Else

                    ' Runs both before and after the window. The knife goes back to full speed and
                    ' the victim plays at half speed.
                    THelper.anim_setAnimSpeed(animKnife.dict, "knife_short_range_0", 1)
                    THelper.anim_setAnimSpeed(heartAttackVictim, animKnife.dict, victimAnim, 0.5)

                    ' The victim is attached only inside the window and is detached at the end of
                    ' this block. So this block runs once, on the first tick after 0.39.
                    If heartAttackVictim.IsAttachedTo(Game.Player.Character) Then
                        ' Setting timeLastHit 10 s back makes any time measured from it read as at
                        ' least 10 seconds.
                        timeLastHit = Now.Subtract(New TimeSpan(0, 0, 10))

                        ' The player's proofs are raised for the shots below. Afterwards the first
                        ' two flags are turned off again while the others stay on.
                        THelper.setEntityProofs(Game.Player.Character, True, True, True, True, True, False, False, False)
                        Native.Function.Call(Hash.STOP_CURRENT_PLAYING_AMBIENT_SPEECH, Game.Player.Character)

                        ' dir is a vector of 0.2 along the victim's facing. Each loop fires two
                        ' shots across the victim's Spine1, from opposite sides, each starting 0.2
                        ' higher and jittered by up to 0.1. The six loops fire 12 shots in all.
                        Dim dir As Vector3 = THelper.RotationToDirection(heartAttackVictim.Rotation) * 0.2
                        Dim weapon = THelper.getHashKey("WEAPON_ASSAULTSHOTGUN")

                        For i = 0 To 5

                            THelper.fireSingleBullet(heartAttackVictim.GetBoneCoord(Bone.SKEL_Spine1).Around(0.1) + dir + Vector3.WorldUp * 0.2,
                                     heartAttackVictim.GetBoneCoord(Bone.SKEL_Spine1) - dir,
                                     Nothing, 1, 100, weapon, True, True, True, True)

                            THelper.fireSingleBullet(heartAttackVictim.GetBoneCoord(Bone.SKEL_Spine1).Around(0.1) - dir + Vector3.WorldUp * 0.2,
                                     heartAttackVictim.GetBoneCoord(Bone.SKEL_Spine1) + dir,
                                     Nothing, 1, 100, weapon, True, True, True, True)

                        Next

                        heartAttackVictim.Detach()
                        THelper.setEntityProofs(Game.Player.Character, False, False, True, True, True, False, False, False)
                        Native.Function.Call(Hash.STOP_CURRENT_PLAYING_AMBIENT_SPEECH, Game.Player.Character)
                    End If

                End If

                ' This stays true for the rest of the anim, so bVictimBled is what keeps the block
                ' to one run.
                If animTime > 0.37 Then

                    'play blood ptfx once
                    If Not bVictimBled Then
                        bVictimBled = True

                        THelper.ptfx_triggerOnPedBone(Game.Player.Character, Bone.SKEL_R_Hand, "scr_fam1_blood_headshot", "scr_family1", Vector3.Zero, Vector3.Zero, 0.75)

                        Native.Function.Call(Hash.SET_PED_SUFFERS_CRITICAL_HITS, heartAttackVictim, False)
                        THelper.playSoundFromEntity(-1, "Architect_Fall", heartAttackVictim, "FBI_HEIST_SOUNDSET")
                        THelper.playPainSound(heartAttackVictim, THelper.TPainType.pain_stomach)
                    End If

                End If

                ' When the anim passes 0.6, the takedown ends and the victim is thrown.
                If animTime > 0.6 Then endHeartAttack()

            End If

        Else

            ' Runs once after a victim vanishes mid-takedown, because the flag is cleared here.
            If bHeartAttackActive Then
                bHeartAttackActive = False

                stopAllRays()
                Game.TimeScale = 1

                THelper.anim_stopPedAnim(animKnife.dict, "knife_short_range_0", 2)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Stops both anims and frees the victim. If the player is standing, it also ragdolls, damages
    ''' and pushes the victim.
    ''' </summary>
    Private Sub endHeartAttack()

        THelper.anim_stopPedAnim(animKnife.dict, "knife_short_range_0", 2)

        If THelper.Exists(heartAttackVictim) Then
            heartAttackVictim.Detach()
            THelper.anim_stopPedAnim(heartAttackVictim, animKnife.dict, victimAnim, 2)
        End If

        'throw ped away
        If Not Game.Player.Character.IsRagdoll AndAlso Not Game.Player.Character.IsDead Then

            If THelper.Exists(heartAttackVictim) Then
                ' The victim ragdolls for 1000 ms and takes 200 damage. A rear victim is pushed
                ' forward and a front victim is pushed back, in both cases away from the player.
                THelper.setPedToRagdoll(heartAttackVictim, 1000, 1000, 0, True, True, False)
                THelper.damagePed(heartAttackVictim, 200, 1)

                If victimAnim = "victim_knife_rear_takedown" Then
                    heartAttackVictim.ApplyForceRelative(Vector3.RelativeFront * 3, Vector3.WorldNorth)
                Else
                    heartAttackVictim.ApplyForceRelative(Vector3.RelativeBack * 3, Vector3.WorldNorth)
                End If

            End If

            ' The peds fighting the player are handled at once only when the player is standing.
            trackFightingPeds(True)

        End If

        ' Clearing the victim stops heartAttackTick and lets startHeartAttack accept the next ped.
        heartAttackVictim = Nothing
        bHeartAttackActive = False

        Game.TimeScale = 1
        stopAllRays()
        stopWooshSound()

    End Sub

    ''' <summary>
    ''' Starts a takedown on p if it is alive and in line of sight. Nothing is drawn until
    ''' heartAttackTick runs.
    ''' </summary>
    Private Sub startHeartAttack(ByVal p As Ped)

        ' No heart attack starts while a disarmed ped exists, and only one victim is held at a time.
        If THelper.Exists(disarmPed) Then Exit Sub

        If Not THelper.Exists(heartAttackVictim) AndAlso p.IsAlive AndAlso hasLineOfSight(p) Then
            heartAttackVictim = p
            bHeartAttackActive = False
            bVictimBled = False
            bVictimAnimPending = True

            ' The player's tasks are cleared before the player is turned to face the victim, so
            ' the knife anim starts clean.
            Game.Player.Character.Task.ClearAllImmediately()
            Game.Player.Character.Heading = THelper.directionToHeading(Vector3.Normalize(heartAttackVictim.Position - Game.Player.Character.Position))

            ' A heading difference under 90 degrees means both face roughly the same way, so the
            ' player is behind the victim. For example, a victim at 10 and a player at 40 differ
            ' by 30, which gives the rear takedown.
            If System.Math.Abs(THelper.headingDiff(heartAttackVictim.Heading, Game.Player.Character.Heading)) < 90 Then
                victimAnim = "victim_knife_rear_takedown"
            Else
                victimAnim = "victim_knife_front_takedown"
            End If

            ' Run mode is switched off before the takedown, and before a throw.
            If bRunMode Then toggleMode()

            THelper.play3DSound(dataFolder & "charge_3.wav",
                                GameplayCamera.Position,
                                False, True, 1, 25, 10000, 100)

            trackFightingPeds(True)
        End If

    End Sub

    ''' <summary>
    ''' Draws a red cone over targetEntity. An exception here, such as when targetEntity is Nothing,
    ''' is swallowed and nothing is drawn.
    ''' </summary>
    Private Sub drawTargetMarker()

        Try

            Dim _pos = targetEntity.Position
            Dim distToCam As Double = _pos.DistanceTo(GameplayCamera.Position)
            ' The marker scale is 0.025 per unit of camera distance, limited to the range 0.1 to
            ' 1. For example, 20 units gives 0.5, 2 units gives 0.1 (0.05 raised to the minimum)
            ' and 60 units gives 1.
            Dim zoomScale As Double = System.Math.Max(0.1, System.Math.Min(1, distToCam * 0.025))
            Dim zoomScaleVec As Vector3 = New Vector3(1, 1, 1) * zoomScale
            Dim victimVulnSize As Vector3 = targetEntity.Model.GetDimensions
            Dim victimVulnPos As Vector3 = targetEntity.Position

            ' Peds get the marker 0.5 above the head bone. Other entities get it above their
            ' position by the model's height.
            If targetEntity.Model.IsPed Then
                victimVulnSize.Z = 0.5
                victimVulnPos =
                    Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS,
                                                     targetEntity, Bone.SKEL_Head, 0, 0, 0)
            End If

            World.DrawMarker(MarkerType.UpsideDownCone,
                             victimVulnPos + Vector3.WorldUp * victimVulnSize.Z,
                             THelper.RotationToDirection(GameplayCamera.Rotation),
                             Vector3.Zero,
                             zoomScaleVec * 1,
                             Color.FromArgb(150, 200, 0, 0))

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' True while any power or punch is running. Because isLightningCharging is included, a second
    ''' throw is refused while one is in progress.
    ''' </summary>
    Private Function isPowerBusy() As Boolean
        Return bTrickActive OrElse bDisarmPunching OrElse bHeartAttackActive OrElse isLightningCharging OrElse Not noPunchRunning()
    End Function

    Private Shared Function noPunchRunning() As Boolean
        Return groundPunchHold Is Nothing AndAlso currentMeleeAttack Is Nothing
    End Function

    Private Function lightningTimeFactor() As Double
        ' A time factor of 2 doubles the flight timers, e.g. 1000 ms to 2000 ms and 150 ms to 300
        ' ms.
        Return If(playerTransIsApprochingGoal, 2, 1)
    End Function

    ''' <summary>
    ''' Starts a throw: it replaces any old orb, attaches a new hidden prop to the right hand and
    ''' resets the flight state. handleLightningThrow then does the charge and the flight.
    ''' </summary>
    Private Sub throwLightningObject()

        If isPowerBusy() Then
            Exit Sub
        End If

        ' An old orb is moved deep below the world at a random offset and released, rather than
        ' deleted.
        If THelper.Exists(lightningProp) Then

            Try
                lightningProp.Position = (Vector3.WorldDown * 100).Around(100)
                lightningProp.MarkAsNoLongerNeeded()
            Catch ex As Exception
            End Try

            lightningProp = Nothing

        End If

        If bRunMode Then toggleMode()
        lightningProp = World.CreateProp(lightningPropModel, THelper.getCreationPos(15, 15), False, False)
        ' Waits briefly after creating the prop, before the Exists check and the attach.
        Script.Wait(10)
        bLightningSpawned = False

        If THelper.Exists(lightningProp) Then
            lightningProp.IsVisible = False
            THelper.attachEntToEnt(lightningProp, Game.Player.Character, 0, Game.Player.Character.GetBoneIndex(Bone.SKEL_R_Hand),
                                   Vector3.Zero, New Vector3(0, 0, 0), False, False, False, False, True)
            ' The old effects are stopped and the handles set to -1, so handleLightningThrow
            ' starts fresh ones.
            THelper.ptfx_stop(lightningFx1)
            THelper.ptfx_stop(lightningFx2)
            THelper.ptfx_stop(lightningFx3)
            lightningFx1 = -1
            lightningFx2 = -1
            lightningFx3 = -1
            lightningHasHit = False
            bLightningInFlight = False
            lightningSpeed = 100
            lightningTrail.Clear()
            ' The aim defaults to the camera and is replaced by the direction to targetEntity when one
            ' exists. It is re-aimed every tick and at release, so it follows a moving target.
            lightningDirection = GameplayCamera.Direction

            'head to the enemy tgt
            If THelper.Exists(targetEntity) Then
                lightningDirection = Vector3.Normalize(targetEntity.Position - lightningProp.Position)
            End If

            'reset throw
            THelper.anim_stopPedAnim(animProjectile.dict, "throw_m_fb_stand", 2)
            bLightningSpawned = True
            Game.Player.Character.Task.ClearAllImmediately()
            ' The player faces 10 degrees off the aim, the same offset used on every charge tick.
            Game.Player.Character.Heading = THelper.directionToHeading(lightningDirection) - 10
            lightningVictims.Clear()
            lightningStartTime = Now
            THelper.play3DSound(dataFolder & "charge_2.wav",
                                GameplayCamera.Position,
                                False, True, 1, 25, 10000, 100)

            'start
            isLightningCharging = True
            lightningChargeTime = Now
        Else
            ' On failure isLightningCharging stays False, so handleLightningThrow does nothing.
            THelper.logMsg("Error creating lightning object ;(", True, True, True)
        End If

    End Sub

    ''' <summary>
    ''' Called only while lightningProp exists; there is no guard here.
    ''' </summary>
    Private Sub releaseLightningObject()

        ' Stops the orb effects, discards the prop the same way throwLightningObject does, and
        ' ends the throw by clearing isLightningCharging.
        THelper.ptfx_stop(lightningFx1)
        THelper.ptfx_stop(lightningFx2)
        THelper.ptfx_stop(lightningFx3)

        lightningProp.Position = (Vector3.WorldDown * 100).Around(100)
        lightningProp.MarkAsNoLongerNeeded()
        lightningProp = Nothing

        Game.TimeScale = 1
        stopAllRays()
        stopWooshSound()

        isLightningCharging = False
        THelper.anim_stopPedAnim(animProjectile.dict, "throw_m_fb_stand", 2)

    End Sub

    ''' <summary>
    ''' Each tick does one of three things: it charges the orb in the hand while the throw anim
    ''' runs, releases it at anim time 0.1585, or flies it until an impact condition is met.
    ''' </summary>
    Private Sub handleLightningThrow()

        If isLightningCharging AndAlso THelper.Exists(lightningProp) Then

            'release on death or timeout
            If Game.Player.Character.IsRagdoll OrElse Game.Player.Character.IsDead OrElse Now.Subtract(lightningChargeTime).TotalMilliseconds > 3000 Then
                releaseLightningObject()
                Exit Sub
            End If

            If lightningHasHit Then

                handleLightningHit()
                Exit Sub

            End If

            boneTrailsTick()
            updateWooshSound(TSpeedMode.none)

            Dim propPos As Vector3 = lightningProp.Position
            Dim distToCam As Double = propPos.DistanceTo(GameplayCamera.Position)
            Dim thrown = lightningProp.IsAttached()

            If THelper.Exists(targetEntity) Then
                lightningDirection = Vector3.Normalize(targetEntity.Position - lightningProp.Position)
            End If

            If bLightningInFlight Then

                ' Probes a capsule of radius 0.1 between 0.2 and 0.3 ahead of the orb, ignoring
                ' the orb itself.
                Dim flightRay = World.RaycastCapsule(lightningProp.Position + (lightningDirection * 0.2), lightningProp.Position + (lightningDirection * 0.3), 0.1,
                                                          IntersectOptions.Everything,
                                                          lightningProp)

                ' Any of four things ends the flight: the capsule hits something other than the
                ' player, the orb is over 150 units from the camera, the flight passes 1000 ms
                ' times the time factor, or after 150 ms times the time factor the orb moves slower
                ' than half the current throw speed. After ten ticks that speed is 150, so below
                ' 75 counts as stopped.
                If (flightRay.DitHitAnything AndAlso
                        (Not flightRay.DitHitEntity OrElse
                         flightRay.HitEntity.Handle <> Game.Player.Character.Handle)) _
                    OrElse distToCam > 150 _
                    OrElse Now.Subtract(lightningStartTime).TotalMilliseconds > 1000 * lightningTimeFactor() _
                    OrElse (lightningProp.Velocity.Length() < lightningSpeed * 0.5 AndAlso
                            Now.Subtract(lightningStartTime).TotalMilliseconds > 150 * lightningTimeFactor()) Then

                    lightningObjectImpact()
                    Exit Sub
                End If

                'throw it!
                Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, lightningProp, lightningSpeed)
                lightningProp.Velocity = lightningDirection.Around(0.02) * lightningSpeed + (Vector3.WorldUp * ((0.5 - rnd.NextDouble) * 3))
                lightningProp.Rotation = THelper.directionToRotation(lightningDirection, 0)
                lightningProp.IsVisible = False
                lightningSpeed += 5

                drawLightningBolt()

                'hide knife after thrown
                If THelper.anim_getAnimTime(animProjectile.dict, "throw_m_fb_stand") > 0.2135 Then
                    THelper.anim_stopPedAnim(animProjectile.dict, "throw_m_fb_stand", 2)
                End If

                Exit Sub
            End If

            ' Charging phase: the player keeps facing the aim and the game runs at 0.55 speed.
            Game.Player.Character.Heading = THelper.directionToHeading(lightningDirection) - 10
            Game.TimeScale = 0.55

            ' The three effects start only once per throw, since throwLightningObject resets the
            ' handles to -1.
            If lightningFx1 = -1 Then

                lightningFx1 = THelper.ptfx_startOnEntity(lightningProp, "scr_tennis_ball_trail", "scr_minigametennis",
                                                               New Vector3(0, 0, 0), New Vector3(0, 0, 0), 1.5)
                lightningFx2 = THelper.ptfx_startOnEntity(lightningProp, "scr_tennis_ball_trail", "scr_minigametennis",
                                                               New Vector3(0, 0, 0), New Vector3(0, 0, 0), 0.7)
                lightningFx3 = THelper.ptfx_startOnEntity(lightningProp, "scr_sparking_generator", "scr_reconstructionaccident",
                                                               Nothing, Nothing, 2)
            End If

            ' The 0-255 ray color channels are scaled to the 0-1 range used by the effect.
            THelper.ptfx_setColor(lightningFx1, rayColorR / 255, rayColorG / 255, rayColorB / 255)
            THelper.ptfx_setColor(lightningFx2, 1, 1, 1)

            If Not THelper.anim_isPlayingPedAnim(animProjectile.dict, "throw_m_fb_stand", 1) Then

                If THelper.timeSinceLastAnimPlay() > 100 Then
                    THelper.anim_playPedAnim(animProjectile.dict, "throw_m_fb_stand",
                                             10, THelper.animFlags.normal, False)
                End If

            Else

                'anim event
                Dim animEventAnimTime As Double = THelper.anim_getAnimTime(animProjectile.dict, "throw_m_fb_stand")
                ' The anim is clamped to start at 0.068 and slowed to 0.1 speed near 0.0739, that
                ' is, from 0.0639 to 0.0839. After that it runs at 2.5 speed up to the release at
                ' 0.1585.
                If System.Math.Abs(animEventAnimTime - 0.0739) < 0.01 Then
                    THelper.anim_setAnimSpeed(animProjectile.dict, "throw_m_fb_stand", 0.1)
                Else
                    THelper.anim_setAnimSpeed(animProjectile.dict, "throw_m_fb_stand", 2.5)
                End If
                If animEventAnimTime < 0.068 Then THelper.anim_setAnimTime(animProjectile.dict, "throw_m_fb_stand", 0.068)

                If animEventAnimTime > 0.1585 Then

                    ' Release: the orb leaves the hand and is aimed once more, and the player
                    ' stops. Flight timing restarts from this moment.
                    lightningProp.Detach()

                    If THelper.Exists(targetEntity) Then
                        lightningDirection = Vector3.Normalize(targetEntity.Position - lightningProp.Position)
                    End If

                    Game.Player.Character.Velocity = Vector3.Zero

                    ' rnd.Next(1, 5) returns a number from 1 to 4, so one of thunder_1 to
                    ' thunder_4 is played.
                    THelper.play3DSound(dataFolder & "thunder_" & rnd.Next(1, 5) & ".wav",
                                        GameplayCamera.Position,
                                        False, True, 1, 25, 10000, 100)

                    GameplayCamera.Shake(CameraShake.LargeExplosion, 0.05)

                    bLightningInFlight = True
                    lightningStartTime = Now
                Else
                    ' Before the release, the player is pushed at 25 along the aim, flattened to
                    ' the ground plane.
                    Dim dir As Vector3 = lightningDirection
                    dir.Z = 0
                    Game.Player.Character.Velocity = dir * 25
                End If
            End If
        Else
            ' The orb is gone or the throw has ended, so the charging flag is cleared.
            isLightningCharging = False
        End If

    End Sub

End Class
