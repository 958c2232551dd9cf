Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class TFlash
    Inherits Script

    Private eo, ep As Double
    Private fb As Boolean
    Private ff As Double
    Private gm As Date
    Private ha, hh, ht As Boolean
    Private hy As Date
    Private jz As Boolean = True
    Private ka As Boolean = True
    Private B50AA As Date
    Private C50A1 As Boolean

    ''' <summary>
    ''' Each pass either applies the active mode (jb set and C40A1 present) or, once that has been
    ''' off for over a second, restores normal play once.
    ''' </summary>
    Private Sub suitTick()

        If jb AndAlso C40A1 IsNot Nothing Then

            ' This call gets False on every active pass and True only in the one-time restore
            ' below, so the two must stay paired.
            Native.Function.Call(CType(&H5C8B2F450EE4328EUL, Hash), Game.Player, False)

            ' ha is set only by the restore branch and by removeSuit, so applySuitStats runs once, on the
            ' first active pass after a restore.
            If ha = True Then
                ha = False
                applySuitStats()
            End If
            bSpecialMoveFinished = True
            ' dx is refreshed on every active pass, so the restore below waits 1000 ms after the
            ' last active pass, not after activation.
            TimeSpecialMoveEnded = Now
            If Not timeStopHasForcedMovementState Then
                setEntityProofs(Game.Player.Character, False, False, True, True, False, False, False, False)
            End If
            ' Re-applied every pass, so the 5000 ms window never runs out while the mode is
            ' active.
            avoidRagdoll(Game.Player.Character, 5000, False)
            toggleControl(controls.INPUT_CONTEXT, False)


            'is player dead?
            Dim bPlayerIsAlive As Boolean = Game.Player.Character.IsAlive
            ' Sampled only when B9AAA is a multiple of 200. hh latches a death on one sample; on a
            ' later sample with the player alive, the mode ends.
            If B9AAA Mod 200 = 0 Then
                If hh AndAlso bPlayerIsAlive Then
                    hh = False
                    resetTimeOut()
                    ' Bounded by timedOut(5000), so this cannot hang if control never comes back.
                    ' Script.Wait(100) yields between checks.
                    Do While Not Game.Player.CanControlCharacter AndAlso Not timedOut(5000)
                        Script.Wait(100)
                    Loop
                    removeSuit(False, False, False)
                    Exit Sub
                Else
                    hh = Game.Player.Character.IsDead
                End If
            End If
            ' Nothing below runs while the player is dead, so a tornado is ended here, where trickTick
            ' would end it.
            If Not bPlayerIsAlive Then
                If fq Then endTrick()
                Exit Sub
            End If


            toggleControl(controls.INPUT_MELEE_ATTACK_LIGHT, False)
            toggleControl(controls.INPUT_SELECT_WEAPON_UNARMED, False)
            toggleControl(controls.INPUT_SELECT_WEAPON_MELEE, False)
            toggleControl(controls.INPUT_SELECT_WEAPON_SHOTGUN, False)
            toggleControl(controls.INPUT_SELECT_WEAPON_HEAVY, False)
            C40A1.keepPartsVisible()

        Else
            If Now.Subtract(TimeSpecialMoveEnded).TotalMilliseconds > 1000 Then
                ha = True
                ' dk limits the restore to once per active period, even though this branch is
                ' reached on every inactive pass after the first second.
                If bSpecialMoveFinished Then
                    bSpecialMoveFinished = False
                    Native.Function.Call(CType(&H5C8B2F450EE4328EUL, Hash), Game.Player, True)
                    ' A stop that holds its last frame is ended here, since updateStopAnim runs only
                    ' while a suit is active.
                    If stopAnimActive Then
                        stopAnimActive = False
                        anim_stopPedAnim(stopAnimDict, stopAnimName, 2)
                    End If
                    setEntityProofs(Game.Player.Character, False, False, False, False, False, False, False, False)

                    allowRagdoll(Game.Player.Character)
                    Native.Function.Call(Hash.SET_RUN_SPRINT_MULTIPLIER_FOR_PLAYER, Game.Player, 1.0)
                    toggleControl(controls.INPUT_CONTEXT, True)
                    ' Slow motion is set in several places below, so time is always put back to
                    ' normal on exit.
                    Game.TimeScale = 1
                    toggleControl(controls.INPUT_MELEE_ATTACK_LIGHT, True)
                    toggleControl(controls.INPUT_SELECT_WEAPON_UNARMED, True)
                    toggleControl(controls.INPUT_SELECT_WEAPON_MELEE, True)
                    toggleControl(controls.INPUT_SELECT_WEAPON_SHOTGUN, True)
                    toggleControl(controls.INPUT_SELECT_WEAPON_HEAVY, True)
                    toggleControl(controls.INPUT_COVER, True)
                    toggleControl(controls.INPUT_SELECT_WEAPON, True)
                End If
            End If
        End If

        If jb AndAlso C40A1 IsNot Nothing Then

            drawHostileMarkers()

            ' The mode ends as soon as C40A1.user no longer exists or is not the player's current
            ' character.
            If Not (Exists(C40A1.user) AndAlso C40A1.user.Handle = Game.Player.Character.Handle) Then
                removeSuit(False, False, False)
                Exit Sub
            End If

            If dl Then
                hw = Now
            Else
                If jy AndAlso Not fg Then
                    ' While dl is on, hw is kept current, so jy only clears once dl has been off
                    ' for over 1000 ms and neither isPowerBusy() nor C00A1 holds.
                    If Now.Subtract(hw).TotalMilliseconds > 1000 AndAlso Not isPowerBusy() AndAlso Not isLightningCharging Then
                        jy = False
                        stopAllRays()
                    End If
                End If
            End If


            hijackTick()

            ' While it exists, the rest of the update is skipped.
            If Exists(it) Then
                Exit Sub
            End If


            drawHandRays()
            drawHitPedRays()

            If jm Then
                ' jm lasts at most 1000 ms from jl. After the first 200 ms, any upward velocity
                ' cancels it together with fg.
                jm = (Now.Subtract(jl).TotalMilliseconds < 1000)
                If Now.Subtract(jl).TotalMilliseconds > 200 AndAlso Game.Player.Character.Velocity.Z > 0 Then
                    jm = False
                    fg = False
                    toggleMode()
                    Game.Player.Character.Task.ClearAllImmediately()
                End If
            End If
            ' hx marks the last pass where isPowerBusy() held. It gives the 100 ms guard on the duck
            ' toggle, the hu snap and the fast animation start.
            If isPowerBusy() Then hx = Now

            disarmTick()

            heartAttackTick()
            updateStopAnim()
            doAllMeleeAttacksTick()
            wallRunTick()
            If isEntInAir(Game.Player.Character) Then lastAirTime = Now

            If Not gw AndAlso Not timeStopHasForcedMovementState Then
                If Not fg AndAlso Now.Subtract(hx).TotalMilliseconds > 100 AndAlso isButtonJustPressed(controls.INPUT_DUCK) Then
                    gq = Not gq
                    If gq Then
                        stopAllRays()
                        stopWooshSound()
                        UI.ShowSubtitle("Walk mode: ON")
                    Else
                        UI.ShowSubtitle("Walk mode: OFF")
                    End If
                    Native.Function.Call(Hash.SET_PED_STEALTH_MOVEMENT, Game.Player.Character, 0, 0)
                End If

                ' With iu set, the buttons shift: aim acts as sprint (gp) and attack acts as aim
                ' (gn).
                instantMode = ((Not iu AndAlso isButtonPressed(controls.INPUT_SPRINT)) OrElse (iu AndAlso isButtonPressed(controls.INPUT_AIM)))
                go = isButtonPressed(controls.INPUT_MOVE_UP_ONLY)

                Dim DirBackwards As Boolean = isButtonPressed(controls.INPUT_MOVE_DOWN_ONLY)
                CHAA1 = isButtonPressed(controls.INPUT_MOVE_LEFT_ONLY)
                BHAAA = isButtonPressed(controls.INPUT_MOVE_RIGHT_ONLY)


                gn = ((Not iu AndAlso isButtonPressed(controls.INPUT_AIM)) OrElse (iu AndAlso isButtonPressed(controls.INPUT_ATTACK)))
                ' Sprinting always cancels walk mode.
                If instantMode Then gq = False

                trickTick()
                If fq Then Exit Sub

                controllerInput()

                If Not noPunchRunning() Then
                    boneTrailsTick()
                    Exit Sub
                End If

                If bTimeSlowed Then
                    bTimeSlowed = (Now.Subtract(secsSinceClimbWall).TotalMilliseconds < 1000)
                    If Not bTimeSlowed Then
                        stopAllRays()
                        stopWooshSound()
                    End If
                End If

                ' Any movement key or fg counts as movement, unless walk mode is on. fg overrides
                ' walk mode.
                If (go OrElse DirBackwards OrElse CHAA1 OrElse BHAAA OrElse fg) AndAlso (Not gq OrElse fg) Then
                    If Not dl AndAlso Not isPowerBusy() Then toggleMode()
                Else
                    hy = Now
                    If dl Then toggleMode()
                End If

                ' dy is stamped while speed exceeds 200, so trackFightingPeds(False) keeps running until 1500 ms
                ' after the last fast pass.
                If dl AndAlso Now.Subtract(dy).TotalMilliseconds < 1500 Then
                    trackFightingPeds(False)
                Else
                    If CBAA1 Then
                        CBAA1 = (Now.Subtract(eh).TotalMilliseconds < 2000)
                        If Not CBAA1 Then
                            ' Counting down keeps the remaining indices valid if remove() takes
                            ' the item out of gu.
                            For i As Integer = trackedPeds.Count - 1 To 0 Step -1
                                trackedPeds.Item(i).remove()
                            Next
                        End If
                    End If
                End If

                'Find entity in crosshair
                If Not isPowerBusy() Then
                    If Exists(it) Then
                        gd = Nothing
                        GoTo skipCapsuleStuff
                    End If

                    ' The ray starts along the camera direction at the camera-to-player distance,
                    ' 0.1 lower. A camera 4 m behind the player starts the cast about level with
                    ' the player, so things between camera and player are skipped.
                    Dim pos As Vector3 = Vector3.WorldDown * 0.1F + GameplayCamera.Position + (GameplayCamera.Direction * GameplayCamera.Position.DistanceTo(Game.Player.Character.Position))
                    Dim rotPerpDir As Vector3 = HeadingToDirection(directionToHeading(GameplayCamera.Direction) + 90)
                    Dim castedEnt As RaycastResult
                    Dim bHitEntity As Boolean = False

                    ' The capsule radius widens from 0.1 to 2 in 0.1 steps. The first hit is
                    ' taken, so a target nearest the crosshair line wins over a wider match.
                    Dim capsuleRadius As Double = 0.1
                    Do While capsuleRadius <= 2
                        castedEnt = World.RaycastCapsule(pos, pos + (GameplayCamera.Direction * 100.0F), CSng(capsuleRadius), IntersectOptions.Peds1, Game.Player.Character)
                        If castedEnt.DitHitEntity Then
                            bHitEntity = True
                            Exit Do
                        End If
                        capsuleRadius += 0.1
                    Loop
                    ' Mission entities are tried only when no ped was hit, with a thinner radius
                    ' range starting at 0.01.
                    If Not bHitEntity Then
                        capsuleRadius = 0.01
                        Do While capsuleRadius <= 1
                            castedEnt = World.RaycastCapsule(pos, pos + (GameplayCamera.Direction * 100.0F), CSng(capsuleRadius), IntersectOptions.Mission_Entities, Game.Player.Character)
                            If castedEnt.DitHitEntity Then
                                bHitEntity = True
                                Exit Do
                            End If
                            capsuleRadius += 0.1
                        Loop
                    End If
                    If bHitEntity AndAlso castedEnt.DitHitEntity Then
                        gd = castedEnt.HitEntity

                        If isPed(gd) AndAlso gd.IsDead Then gd = Nothing 'Ped dead

                        If Exists(gd) Then

                            Dim pedDist As Double = gd.Position.DistanceTo(Game.Player.Character.Position)
                            ' Range rules: beyond 20 m, super_melee, heart_attack and tornado lose
                            ' the target. From 10 to 20 m, only heart_attack does.
                            If pedDist > 20 Then
                                If CGAA1 = TAttackType.super_melee OrElse CGAA1 = TAttackType.heart_attack OrElse CGAA1 = TAttackType.tornado Then
                                    gd = Nothing 'Ped far away
                                End If
                            ElseIf pedDist > 10 Then
                                If CGAA1 = TAttackType.heart_attack Then
                                    gd = Nothing 'Cant heart attack and run away
                                End If
                            End If
                        End If
                    Else
                        gd = Nothing
                    End If
skipCapsuleStuff:
                End If

                'control thrown desired entity
                If Exists(gd) Then
                    If CGAA1 = TAttackType.tornado Then
                        drawTargetMarker()

                    ElseIf CGAA1 = TAttackType.super_melee Then
                        drawTargetMarker()

                    ElseIf CGAA1 = TAttackType.thrown_light Then
                        drawTargetMarker()

                    ElseIf CGAA1 = TAttackType.heart_attack Then
                        If Not Exists(timeStopVictim) Then
                            If gd.IsAlive Then
                                If isPed(gd) AndAlso Native.Function.Call(Of Boolean)(Hash.IS_PED_HUMAN, gd) Then
                                    If gd.Position.DistanceTo(Game.Player.Character.Position) < 10 Then
                                        If hasLineOfSight(gd) Then drawTargetMarker()
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' gr is reset on every pass the key is up, so Now minus gr is how long it has been
                ' held. The menu opens after 320 ms. A release before 300 ms quick-selects
                ' super_melee.
                If _iskeyPressed(useKey) Then
                    bPlayerScoped = True


                    'open attack mode menu
                    If Now.Subtract(TimeStealthCheck).TotalMilliseconds > 320 Then


                        If Not mAttackMode.bMenuOn Then mAttackMode.showMenu()
                        toggleCameraControls(False)
                        mAttackMode.drawOffset_X = 0.55
                        mAttackMode.drawOffset_Y = 0.35

                        ' Mouse Y is scaled by 0.2 and accumulated in gt. Each time gt passes ±10,
                        ' the index moves one step, clamped to the list, and the remainder is
                        ' dropped. A change of 60 gives 12, so one step down.
                        Dim theValue As Integer = CInt(getMouseChange_Y(False) * 0.2)
                        mDoubleTapCount += theValue

                        If mDoubleTapCount < -10 Then
                            mDoubleTapCount = 0
                            mAttackMode.index -= 1
                            If mAttackMode.index < 0 Then mAttackMode.index = 0

                        ElseIf mDoubleTapCount > 10 Then
                            mDoubleTapCount = 0
                            mAttackMode.index += 1
                            If mAttackMode.index > mAttackMode.itens.Count - 1 Then mAttackMode.index = mAttackMode.itens.Count - 1
                        End If

                        ' Time runs at 0.1 for as long as the menu is held open.
                        Game.TimeScale = 0.1

                    End If
                Else

                    'changed attack mode
                    If mAttackMode.bMenuOn Then
                        toggleCameraControls(True)
                        Game.TimeScale = 1
                        mAttackMode.closeMenu()
                        CGAA1 = CInt(mAttackMode.selectedItem.obj)
                        ' The chosen mode is stored in the INI under attackMode / general.
                        dp.WriteINI("attackMode", "general", CStr(CGAA1))


                        'quick select super melee
                    ElseIf bPlayerScoped AndAlso Now.Subtract(TimeStealthCheck).TotalMilliseconds < 300 Then
                        startAttack(TAttackType.super_melee)

                    End If

                    bPlayerScoped = False
                    TimeStealthCheck = Now

                End If

                If Not dl Then
                    If C50A1 Then
                        ' C50A1 lasts 2000 ms from B50AA. On the ground, or in its first 100 ms,
                        ' velocity moves 25% per pass toward (0,0,-1): (40,0,0) becomes
                        ' (30,0,-0.25).
                        C50A1 = (Now.Subtract(B50AA).TotalMilliseconds < 2000)

                        If Not isEntInAir(Game.Player.Character) OrElse Now.Subtract(B50AA).TotalMilliseconds < 100 Then
                            Game.Player.Character.Velocity += (Vector3.WorldDown - Game.Player.Character.Velocity) * 0.25F
                        End If
                    End If
                End If

                handleLightningThrow()




                'force slow time
                'Bullet cam
                If gn AndAlso (Not isPowerBusy() OrElse (isLightningCharging AndAlso Exists(timeStopProp) AndAlso Not timeStopProp.IsAttached())) Then
                    If Not isRunStopPlaying() Then
                        ' Within 1000 ms of isPowerBusy(), slow motion starts fully at 0.1. Otherwise hu
                        ' falls 0.05 per pass from 1.
                        If Now.Subtract(hx).TotalMilliseconds < 1000 Then
                            mSpeedFactor = 0.1
                        End If

                        Game.TimeScale = CSng(mSpeedFactor)
                        If mSpeedFactor > 0.1 Then mSpeedFactor -= 0.05


                        If Not dl AndAlso Not isPowerBusy() AndAlso Not Exists(timeStopVictim) AndAlso Game.Player.Character.Weapons.Current.Hash = WeaponHash.Unarmed AndAlso Not isLightningCharging Then

                            If Not anim_isPlayingPedAnim(dc.dict, "idle", 1) Then
                                anim_playPedAnim(dc.dict, "idle", 8.0, animFlags.cancelable, False)
                            End If
                        End If
                        ht = True
                    End If
                ElseIf ht Then
                    ht = False
                    mSpeedFactor = 1
                    Game.TimeScale = 1
                End If

                ' Every 500th count, ei is rebuilt with the human peds within 100 m, other than
                ' the player.
                If B9AAA Mod 500 = 0 Then
                    ei.Clear()
                    Dim peds As Ped() = Nothing
                    peds = World.GetNearbyPeds(Game.Player.Character.Position, 100)
                    For i As Integer = 0 To peds.Length - 1
                        Dim _ped As Ped = peds(i)
                        If Exists(_ped) AndAlso _ped.Handle <> Game.Player.Character.Handle AndAlso Native.Function.Call(Of Boolean)(Hash.IS_PED_HUMAN, _ped) Then
                            ei.Add(_ped)
                        End If
                    Next

                End If

                If fg Then jumpFreeFallTick()

                smashThroughTick()
                knockDownPedsAhead()


                If dl Then

                    If Not isEntInAir(Game.Player.Character, 5) Then
                        peakVelocity = Game.Player.Character.Velocity
                    End If


                    UpdateMainCamera()


                    If (Not iu AndAlso isButtonJustPressed(controls.INPUT_ATTACK)) OrElse (iu AndAlso isButtonJustPressed(controls.INPUT_DIVE)) Then
                        startAttack(0)
                    End If



                    Dim maxPlayerSpeed As Double = System.Math.Max(0.7, 1.0F - (Game.Player.Character.Velocity.Length() / 4000.0F))


                    If DirBackwards OrElse go OrElse CHAA1 OrElse BHAAA OrElse fg Then
                        updateWooshSound(TSpeedMode.none)
                    Else
                        stopWooshSound()
                        stopAllRays()
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win")
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win_Out")
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "RaceTurbo")
                    End If

                    ' Damage comes only after an explosion has been within 1.5 m for 2000 ms, or
                    ' fire for 3000 ms. eu and et are reset on any sampled pass without one.
                    ' Sampling happens on every 200th count only.
                    If B9AAA Mod 200 = 0 Then
                        If realExplosionInArea(Game.Player.Character.Position, 1.5) Then
                            If Now.Subtract(timeLastEffect).TotalMilliseconds > 2000 Then damagePed(Game.Player.Character, 3, 1)
                        Else
                            timeLastEffect = Now
                        End If
                        Dim player_vec2 As Vector3 = Game.Player.Character.Position

                        'fire near the player
                        If Native.Function.Call(Of Integer)(Hash.GET_NUMBER_OF_FIRES_IN_RANGE, player_vec2.X, player_vec2.Y, player_vec2.Z, 1.5) > 0 Then
                            If Now.Subtract(timeLastSound).TotalMilliseconds > 3000 Then damagePed(Game.Player.Character, 3, 1)
                        Else
                            timeLastSound = Now
                        End If
                    End If

                    ' je is the aim point: the first hit within 50 m along the camera, or the
                    ' point 50 m out.
                    lastTargetPos = GameplayCamera.Position + (GameplayCamera.Direction * 50.0F)
                    Dim result_belowVehs As RaycastResult = World.Raycast(GameplayCamera.Position, lastTargetPos, IntersectOptions.Everything, Game.Player.Character)
                    If result_belowVehs.DitHitAnything Then
                        lastTargetPos = result_belowVehs.HitCoords
                    End If
                    Dim timeSinceDeath As Double = Native.Function.Call(Of Integer)(Hash.GET_TIME_SINCE_LAST_DEATH)
                    Dim timeSinceArrest As Double = Native.Function.Call(Of Integer)(Hash.GET_TIME_SINCE_LAST_ARREST)
                    ' -1 means it never happened. Mapping it to 10000 lets the 2000 ms guard below
                    ' pass.
                    If timeSinceDeath = -1 Then timeSinceDeath = 10000
                    If timeSinceArrest = -1 Then timeSinceArrest = 10000

                    Dim _currentWeapon As Weapon = Game.Player.Character.Weapons.Current
                    Dim currentWeaponGroup As WeaponGroup = Game.Player.Character.Weapons.Current.Group

                    Dim bUsingHeavyWeapon As Boolean = (currentWeaponGroup <> WeaponGroup.Unarmed AndAlso currentWeaponGroup <> WeaponGroup.Melee AndAlso currentWeaponGroup <> WeaponGroup.PetrolCan AndAlso (currentWeaponGroup <> WeaponGroup.Thrown OrElse _currentWeapon.Hash = WeaponHash.Grenade OrElse _currentWeapon.Hash = WeaponHash.Molotov OrElse _currentWeapon.Hash = WeaponHash.StickyBomb OrElse _currentWeapon.Hash = WeaponHash.ProximityMine))

                    Dim bUsingBulkyWeapon As Boolean = (_currentWeapon.Hash = WeaponHash.Grenade OrElse _currentWeapon.Hash = WeaponHash.Molotov OrElse _currentWeapon.Hash = WeaponHash.StickyBomb OrElse _currentWeapon.Hash = WeaponHash.ProximityMine)


                    Dim _isRagdoll As Boolean = Game.Player.Character.IsRagdoll OrElse Game.Player.Character.IsGettingUp
                    Dim _aimingHeavyWeapon As Boolean = gn
                    Dim _itExists As Boolean = Exists(it)
                    Dim _itVehicle As Vehicle = it


                    If _isRagdoll OrElse Not Game.Player.Character.IsAlive OrElse Not Game.Player.CanControlCharacter OrElse timeSinceDeath < 2000 OrElse timeSinceArrest < 2000 OrElse _itExists Then
                        toggleMode()
                        Exit Sub
                    End If

                    If fg Then
                        ' The 500 ms guard keeps a jump from ending while the character is still
                        ' leaving the ground.
                        If Not isEntInAir(Game.Player.Character, 0.7) AndAlso Now.Subtract(ef).TotalMilliseconds > 500 Then
                            fg = False 'disable flash-step
                            anim_stopPedAnim(df.dict, "dead_fall_up", 100)
                        End If
                    Else
                        If isButtonJustPressed(controls.INPUT_JUMP) Then

                            'start flash-step
                            fg = True
                            Dim initialDir As Vector3 = Game.Player.Character.Velocity
                            initialDir.Z = 0
                            Dim intensity As Double = 0.2
                            Dim hrzIntensity As Double = 0.85

                            ' The launch is horizontal velocity times hrzIntensity plus 1200 times
                            ' intensity upward. When B20AA is 1, the horizontal part is at least
                            ' 250 along the facing direction. At the high tier a 300 forward
                            ' velocity gives 255 forward and 840 up. Otherwise the minimum is 5,
                            ' with 42, 72 or 84 up for low, med and high.
                            If Not B20AA = 1 Then
                                If initialDir.Length() < 5 Then initialDir = (RotationToDirection(Game.Player.Character.Rotation) * 5)
                                intensity = 0.035
                                hrzIntensity = 1.0
                                If im = TSpeedMode.high Then
                                    intensity = 0.07
                                    hrzIntensity = 1.0
                                ElseIf im = TSpeedMode.med Then
                                    intensity = 0.06
                                    hrzIntensity = 1.0
                                End If

                            Else
                                If initialDir.Length() < 250 Then initialDir = (RotationToDirection(Game.Player.Character.Rotation) * 250)
                                If im = TSpeedMode.high Then
                                    intensity = 0.7
                                ElseIf im = TSpeedMode.med Then
                                    intensity = 0.3
                                End If

                            End If

                            fh = (initialDir * CSng(hrzIntensity)) + (Vector3.WorldUp * 1200.0F * CSng(intensity))

                            ef = Now
                            canSwitchDirections = False
                            fj = Now

                            play3DSound(dt & "boom2.wav", GameplayCamera.Position, False, True, 1, 25, 10000, 100)


                        End If
                    End If


                    Dim _slowFactor As Double = jc

                    'find out water level
                    Dim pedPos As Vector3 = Game.Player.Character.Position
                    ' The water height is probed 1 m above the ground. With no water it reads
                    ' -666, so the height check below fails.
                    pedPos.Z = CSng(getWaterHeight(getGroundPos(pedPos) + Vector3.WorldUp))
                    If Game.Player.Character.IsInWater OrElse (Game.Player.Character.Position.Z - pedPos.Z) < 1.35 Then

                        If storedMeleeRay = -1 Then storedMeleeRay = ptfx_startOnEntity(Game.Player.Character, "cs_water_boat_Jetmax_bow", "scr_armenian1", New Vector3(-0.5F, -1.8F, -0.5F), Vector3.Zero, 2)
                        If mVomitRay <> -1 Then
                            ptfx_stop(mVomitRay)
                            mVomitRay = -1
                        End If
                        If mDrawLineRay <> -1 Then
                            ptfx_stop(mDrawLineRay)
                            mDrawLineRay = -1
                        End If


                        If Not fb Then
                            fb = True
                            playSoundFromEntity(-1, "VEHICLE_WATER_SPLASH_HEAVY_SCRIPT", Game.Player.Character, "")
                        End If

                        ' The splash sound repeats faster at higher tiers: every 75th count at
                        ' low, 50th at med, 20th at high.
                        Dim _SoundPfxRate As Integer = 75
                        If im = TSpeedMode.med Then
                            _SoundPfxRate = 50
                        ElseIf im = TSpeedMode.high Then
                            _SoundPfxRate = 20
                        End If
                        If B9AAA Mod _SoundPfxRate = 0 Then playSoundFromEntity(-1, "MULT_ASSAS_WATER_SPLASH_master", Game.Player.Character, "")
                        If B9AAA Mod 50 = 0 Then ptfx_triggerOnEntity(Game.Player.Character, "scr_extrm4_water_splash", "scr_rcextreme2", Vector3.WorldDown * 0.35F, Vector3.Zero, 1)

                    Else
                        fb = False
                        If storedMeleeRay <> -1 Then
                            ptfx_stop(storedMeleeRay)
                            storedMeleeRay = -1
                        End If

                        If Not fg AndAlso Not ih AndAlso (Now.Subtract(gm).TotalMilliseconds > 2000) Then
                            gm = Now

                        ElseIf fg Then
                            If fireTrapRay <> -1 Then
                                ptfx_stop(fireTrapRay)
                                fireTrapRay = -1
                            End If
                        End If

                    End If


                    ' Falling more than 10 m above dry ground outside fg, fq and ih, or being
                    ' attached, leaves the run.
                    If (Not fg AndAlso Not fq AndAlso isEntInAir(Game.Player.Character) AndAlso Not isEntOverWater(Game.Player.Character, -1) AndAlso Game.Player.Character.Position.Z - getGroundPos(Game.Player.Character.Position).Z > 10 AndAlso Not ih) OrElse Game.Player.Character.IsAttached() Then
                        toggleMode()
                        Exit Sub
                    End If

                    Dim bCanChangeCamPitch As Boolean = (Not fg AndAlso Not fq AndAlso Not Game.Player.Character.IsClimbing AndAlso Not Game.Player.Character.IsVaulting)

                    'determine slow time, 0.1 means slow Time, 1 means normal time
                    If Game.Player.Character.Velocity.Length() > 200 Then dy = Now
                    ' hv rises 0.15 per pass while below 1, so from 0 it reaches 1.05 on the
                    ' seventh pass.
                    If hv < 1 Then hv += 0.15

                    If Not B20AA = 1 Then
                        _slowFactor = 1
                    End If

                    ' Time eases from halfway toward jc as hv rises: jc 0.2 gives 0.6 at hv 0 and
                    ' 0.2 at hv 1. When B20AA is not 1, time stays at 1.
                    Game.TimeScale = CSng(_slowFactor + (((1 - _slowFactor) * 0.5) * (1 - (hv / 1))))

                    em = _slowFactor
                    ' Exact matches only. 0.2 becomes 1, 0.1 becomes 2, 0 becomes 10, and 0.5
                    ' becomes 0.01 with eg reset. Other values pass through unchanged. em keeps
                    ' the raw value.
                    If _slowFactor = 0.2 Then
                        _slowFactor = 1
                    ElseIf _slowFactor = 0.1 Then
                        _slowFactor = 2
                    ElseIf _slowFactor = 0 Then
                        _slowFactor = 10
                    ElseIf _slowFactor = 0.5 Then
                        _slowFactor = 0.01
                        eg = 0
                    End If

                    Dim _tempRate As Integer = 100
                    If _slowFactor = 0.5 Then
                        _tempRate = 500
                    End If

                    If B9AAA Mod 100 = 0 Then
                        ' Every 100th count, health below 80% of max gains 10. A max of 200
                        ' regenerates while below 160.
                        If Game.Player.Character.Health < Game.Player.Character.MaxHealth * 0.8 Then
                            Game.Player.Character.Health += 10
                        End If
                    End If


                    Dim _addAnimSpeed As Double = 0.08 * _slowFactor
                    Dim _addVelocity As Double = 0.08 * _slowFactor
                    Dim _preferedAnim As String = "idle"
                    Dim _speed As Double = 0
                    anim_swim = dc

                    If go Then
                        If instantMode AndAlso bCanChangeCamPitch AndAlso Not CHAA1 AndAlso Not BHAAA Then
                            _preferedAnim = "sprint"
                            _speed = 1700
                        Else
                            _preferedAnim = "sprint"
                            _speed = 700
                        End If
                    ElseIf DirBackwards Then

                        _preferedAnim = "sprint"
                        _speed = 700

                        If instantMode AndAlso Not _aimingHeavyWeapon Then
                            _speed = 700
                        End If
                    ElseIf CHAA1 OrElse BHAAA Then
                        _speed = 700
                    End If

                    Dim _isMoving As Boolean = Not noPunchRunning()
                    If Not ((Not bCanChangeCamPitch AndAlso (Not usingController() OrElse Not instantMode)) OrElse _isMoving OrElse _itExists) Then

                        ep += (eo - ep) * 0.5

                        If Not ih Then
                            If GameplayCamera.IsLookingBehind Then
                                Game.Player.Character.Heading = CSng(directionToHeading(GameplayCamera.Direction * -1) + ep)
                            Else
                                Game.Player.Character.Heading = CSng(directionToHeading(GameplayCamera.Direction) + ep)
                            End If
                        End If

                    End If


                    Dim bUsingTurbo As Boolean = False
                    If go OrElse DirBackwards OrElse CHAA1 OrElse BHAAA OrElse fg OrElse fq Then

                        boneTrailsTick()

                        If fg OrElse fq Then Exit Sub


                        If soundLoop_waterTow <= 0 Then getSoundID(soundLoop_waterTow)
                        If soundLoop_waterTow_done Then
                            soundLoop_waterTow_done = False
                            If soundLoop_waterTow > 0 Then
                                playSoundFromEntity(soundLoop_waterTow, "Helicopter_Wind_Idle", Game.Player.Character, "BASEJUMPS_SOUNDS")
                            End If
                        End If

                        ' This always replaces the speeds picked above, which only decide the
                        ' animation. Without sprint the speed is 1500. Sprint gives 5000, and
                        ' sprint with aim gives 15000.
                        If Not instantMode Then
                            _speed = 1500
                            im = TSpeedMode.low
                            If Not soundLoop_waterFall_done Then stopSound(soundLoop_waterFall)
                            soundLoop_waterFall_done = True
                        Else
                            If soundLoop_waterFall <= 0 Then getSoundID(soundLoop_waterFall)
                            If soundLoop_waterFall_done Then soundLoop_waterFall_done = False

                            If gn Then
                                bUsingTurbo = True
                                _speed = 15000
                                _addVelocity *= 2
                                im = TSpeedMode.high
                            Else
                                _speed = 5000
                                _addVelocity *= 1.5
                                im = TSpeedMode.med
                            End If
                        End If


                    Else
                        If Not soundLoop_waterTow_done Then
                            stopSound(soundLoop_waterTow)
                            soundLoop_waterTow_done = True
                        End If
                        If Not soundLoop_waterFall_done Then
                            stopSound(soundLoop_waterFall)
                            soundLoop_waterFall_done = True
                        End If
                    End If

                    ' ff holds the last speed, so effects and sounds change only when the speed
                    ' changes. boom.wav plays on leaving 1500 for a higher speed. boom3.wav plays
                    ' on reaching 15000 and is rearmed below it. toggleMode stops every effect,
                    ' rearms both booms and sets pendingEffectReset, so the next run starts its
                    ' effect and boom again.
                    If Not ff = _speed OrElse pendingEffectReset Then
                        'play screen effect
                        jumpDeselectPressed = True
                        If _speed = 1500 Then
                            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win")
                            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "RaceTurbo")
                            Native.Function.Call(Hash._START_SCREEN_EFFECT, "MP_Celeb_Win_Out", 0, True)

                        ElseIf _speed = 5000 Then
                            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win_Out")
                            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "RaceTurbo")
                            Native.Function.Call(Hash._START_SCREEN_EFFECT, "MP_Celeb_Win", 0, True)

                        ElseIf _speed = 15000 Then
                            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win")
                            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win_Out")
                            Native.Function.Call(Hash._START_SCREEN_EFFECT, "RaceTurbo", 0, True)

                        Else
                            If mCam IsNot Nothing Then mCam.FieldOfView = 50
                        End If
                        If jz AndAlso _speed <> 1500 AndAlso _speed > 0 Then
                            jz = False
                            play3DSound(dt & "boom.wav", GameplayCamera.Position, False, True, 1, 25, 10000, 100)
                        End If
                        If Not jz AndAlso _speed = 1500 Then
                            jz = True
                        End If
                        If ka AndAlso _speed > 5000 AndAlso _speed > 0 Then
                            ka = False
                            play3DSound(dt & "boom3.wav", GameplayCamera.Position, False, True, 1, 25, 10000, 100)
                        End If
                        If Not ka AndAlso _speed < 15000 Then
                            ka = True
                        End If

                        ff = _speed
                        pendingEffectReset = False
                    End If


                    If soundLoop_jetpack_done Then
                        soundLoop_jetpack_done = Now.Subtract(timeJumpDirChanged).TotalMilliseconds < 500
                        If Not soundLoop_jetpack_done Then
                            stopSound(soundLoop_jetpack)
                        End If
                    End If
                    If mCam IsNot Nothing Then

                        Dim _targetFov As Integer = 70
                        If _speed = 5000 Then
                            _targetFov = 75
                        ElseIf _speed = 15000 Then
                            _targetFov = 100
                        End If
                        ' FOV moves 10% per pass toward 70, 75 or 100. From 70 toward 100 it goes
                        ' 73, then 75.7.
                        mCam.FieldOfView += (_targetFov - mCam.FieldOfView) * 0.1
                    End If
                    If _speed = 15000 Then
                        ' Counts passes at 15000 and adds them to eg's target, so turbo keeps
                        ' accelerating until the run stops.
                        timeNoNPCwasNear += 1
                    Else
                        timeNoNPCwasNear = 0
                    End If

                    ' At 15000 with a factor of 2, this gives 15000 × 0.16 = 2400.
                    _speed = _speed * _addAnimSpeed

                    ' eg moves 5% per pass toward its target: from 0 toward 2400 it reaches 120.
                    eg += (_speed + timeNoNPCwasNear - eg) * 0.05

                    Native.Function.Call(CType(&HE46A3FCBDE2A1B1UL, Hash), Game.Player.Character, System.Math.Max(80, eg * 2))

                    Dim belowVehs As RaycastResult = World.Raycast(Game.Player.Character.Position, Game.Player.Character.Position + Vector3.WorldDown * 5.0F, IntersectOptions.Everything, Game.Player.Character)


                    Dim waterZ As Double = getWaterHeight(getGroundPos(Game.Player.Character.Position) + Vector3.WorldUp)
                    Dim _overWater As Boolean = (waterZ <> -666.0)

                    ' Velocity is driven only with something within 5 m below, over water, or with
                    ' ih set.
                    If Not fg AndAlso Not fq AndAlso (belowVehs.DitHitAnything OrElse _overWater OrElse ih) AndAlso bCanChangeCamPitch AndAlso Not _isMoving Then
                        If Not _isRagdoll Then

                            Dim _rot As Vector3 = Game.Player.Character.Rotation
                            If go Then
                                eo = 0
                            End If

                            ' Net yaw offsets: back 180, left +90, right -90, forward-left +45,
                            ' forward-right -45, back-left -225, back-right -135. eo takes the
                            ' same headings for the heading offset (back-left as 135).
                            If DirBackwards Then
                                _rot.Z -= 180
                                _preferedAnim = "sprint"
                                eo = -180
                            End If
                            If CHAA1 Then
                                _rot.Z += 90
                                _preferedAnim = "sprint"
                                eo = 90
                                If DirBackwards Then
                                    _rot.Z -= 135
                                    _preferedAnim = "sprint"
                                    eo = 135
                                ElseIf go Then
                                    _rot.Z -= 45
                                    _preferedAnim = "sprint"
                                    eo = 45
                                End If
                            ElseIf BHAAA Then
                                _rot.Z -= 90
                                _preferedAnim = "sprint"
                                eo = -90
                                If DirBackwards Then
                                    _rot.Z += 135
                                    _preferedAnim = "sprint"
                                    eo = -135
                                ElseIf go Then
                                    _rot.Z += 45
                                    _preferedAnim = "sprint"
                                    eo = -45
                                End If
                            End If
                            ' Subtracting ep cancels the heading offset added to the character, so
                            ' movement stays aligned with the camera.
                            _rot.Z = CSng(_rot.Z - ep)
                            If Not _itExists Then
                                ' Velocity is eg × B8AAA × hv × B20AA. B8AAA ramps by 0.01 per
                                ' pass up to 1.
                                Game.Player.Character.Velocity = (RotationToDirection(_rot) * CSng(eg) * CSng(B8AAA) * CSng(hv) * CSng(B20AA))
                                If B8AAA < 1 Then B8AAA += 0.01
                            End If
                        End If
                    End If


                    If Not (fg OrElse fq OrElse Not bCanChangeCamPitch OrElse _isMoving) Then
                        If _overWater = False Then

                            followGround(False)

                        Else

                            Dim targ As Double = 1.15
                            ' A 1.15 m hover over water. At 0.65 m above the water with a factor
                            ' of 1, diff is 0.5, adding 50 upward each pass. Above 1.15 m it
                            ' pushes down.
                            Dim diff As Double = targ - (Game.Player.Character.Position.Z - waterZ)
                            Dim lookAtYaw As Double = -100

                            Game.Player.Character.Velocity += (Vector3.WorldDown * CSng(diff) * CSng(_slowFactor) * CSng(lookAtYaw))

                        End If
                    End If

                    If Not bCanChangeCamPitch OrElse _isMoving OrElse _itExists Then _preferedAnim = ""

                    If _preferedAnim = "" OrElse _preferedAnim = "idle" Then
                        If scubaExtraAnim <> "" Then
                            anim_stopPedAnim(anim_swim.dict, scubaExtraAnim, 50)
                            scubaExtraAnim = ""
                        End If
                    Else

                        If Not anim_isPlayingPedAnim(anim_swim.dict, _preferedAnim, 1) Then
                            If timeSinceLastAnimPlay() > 100 Then
                                Game.Player.Character.Task.ClearAllImmediately()
                                Dim animSpeed As Double = 30
                                ' hy is stamped whenever no movement key is held. So the fast
                                ' start applies when sprinting, within 1 s of isPowerBusy(), or after
                                ' movement has been held for over a second.
                                If instantMode OrElse Now.Subtract(hx).TotalMilliseconds < 1000 OrElse Now.Subtract(hy).TotalMilliseconds > 1000 Then
                                    animSpeed = 200
                                    hv = 1.0 'make full speed
                                    B8AAA = 1 'make V-max
                                End If
                                anim_playPedAnim(anim_swim.dict, _preferedAnim, System.Math.Max(8, (animSpeed * B20AA)), animFlags.loop Or animFlags.upperBodyOnly, False)
                            End If
                        Else
                            ' At turbo with a factor of 1: 120 × 0.16 × 1 × 1 × 1 = 19.2.
                            anim_setAnimSpeed(anim_swim.dict, _preferedAnim, 120 * _addVelocity * B8AAA * hv * B20AA)
                        End If

                    End If


                    'current animation has changed
                    If scubaExtraAnim <> _preferedAnim Then
                        ' Changing animation halves eg, and idle zeroes it, so speed rebuilds
                        ' through the 5% easing.
                        eg = eg * 0.5
                    End If

                    'current animation is idle?
                    If _preferedAnim = "idle" Then
                        eg = 0
                    End If
                    scubaExtraAnim = _preferedAnim

                Else
                    eg = 0
                    im = TSpeedMode.low
                    timeNoNPCwasNear = 0

                    If Now.Subtract(toggleOffTime).TotalMilliseconds < 1000 Then
                        stopRunAnims()
                    End If
                    'end effect if applicable
                    If jumpDeselectPressed Then
                        jumpDeselectPressed = False
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win")
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win_Out")
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "RaceTurbo")
                    End If

                End If
            End If

        End If

    End Sub


End Class
