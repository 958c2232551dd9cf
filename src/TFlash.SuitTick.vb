' Runs the suit's per-pass update. While the suit is active, it reasserts the suit's protections
' and blocked controls, watches for death and for loss of the suit's user, and runs the power
' sub-ticks in a fixed order. It then reads movement and aim input, picks a target by widening
' capsule casts, drives the attack-mode menu and bullet time, and in run mode sets the player's
' velocity, heading, animation, time scale, field of view, screen effects and sounds. While
' inactive, it undoes those settings once. State is carried between passes in the fields below and
' in class-wide timestamps and flags. Several early Exit Sub calls skip everything after them, so
' the order of the steps matters.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Partial Public Class TFlash
    Inherits Script

    ''' <summary>
    ''' headingOffsetTarget is picked from the held movement keys in the velocity step.
    ''' headingOffset eases halfway toward it on each pass, so a target of 90 starting from 0 gives
    ''' 45, then 67.5, then 78.75. headingOffset is added to the character's heading and subtracted
    ''' from the movement yaw.
    ''' </summary>
    Private headingOffsetTarget, headingOffset As Double
    ''' <summary>
    ''' Latches the heavy splash sound so it plays once per entry into water. It is cleared on the
    ''' first dry run pass.
    ''' </summary>
    Private bWaterSplashPlayed As Boolean
    Private lastRunSpeed As Double
    Private timeLastDryCheck As Date
    ''' <summary>
    ''' bSlowMotion records that bullet time has taken over Game.TimeScale. Releasing aim then
    ''' resets mSpeedFactor and the time scale once, not on every pass.
    ''' </summary>
    Private bApplySuitStats, bDeathSeen, bSlowMotion As Boolean
    Private timeNoMoveKey As Date
    ''' <summary>
    ''' Starts armed, so the first run pass above the low tier plays boom.wav.
    ''' </summary>
    Private bBoomArmed As Boolean = True
    ''' <summary>
    ''' Starts armed, so the first run pass above the medium tier plays boom3.wav.
    ''' </summary>
    Private bTurboBoomArmed As Boolean = True
    Private timeLandingSettle As Date
    Private bLandingSettle As Boolean

    ''' <summary>
    ''' Each pass either applies the active mode (bEnabled set and currentSuit present) or, once that has been
    ''' off for over a second, restores normal play once.
    ''' </summary>
    Private Sub suitTick()

        ' The same test is repeated further down. Passes that take the restore branch here then
        ' fall through to the end of the method, while the removeSuit calls in this block exit
        ' first.
        If bEnabled AndAlso currentSuit IsNot Nothing Then

            ' Lock-on is turned off on every active pass. The restore branch turns it back on.
            Native.Function.Call(Hash.SET_PLAYER_LOCKON, Game.Player, False)

            ' bApplySuitStats is set only by the restore branch and by removeSuit, so applySuitStats runs once, on the
            ' first active pass after a restore.
            If bApplySuitStats = True Then
                bApplySuitStats = False
                applySuitStats()
            End If
            ' Set on every active pass to arm the one-time restore that the inactive branch
            ' performs.
            bSpecialMoveFinished = True
            ' TimeSpecialMoveEnded is refreshed on every active pass, so the restore below waits 1000 ms after the
            ' last active pass, not after activation.
            TimeSpecialMoveEnded = Now
            If Not bHeartAttackActive Then
                ' Reapplied on every active pass except while bHeartAttackActive. The restore
                ' branch passes False for all eight flags.
                setEntityProofs(Game.Player.Character, False, False, True, True, False, False, False, False)
            End If
            ' Issued on every active pass. The restore branch calls allowRagdoll to undo it.
            avoidRagdoll(Game.Player.Character, 5000, False)
            ' INPUT_CONTEXT stays disabled while active and is re-enabled by the restore branch.
            toggleControl(controls.INPUT_CONTEXT, False)


            'is player dead?
            Dim bPlayerIsAlive As Boolean = Game.Player.Character.IsAlive
            ' Sampled only when tickCounter is a multiple of 200. bDeathSeen latches a death on one sample; on a
            ' later sample with the player alive, the mode ends.
            If tickCounter Mod 200 = 0 Then
                If bDeathSeen AndAlso bPlayerIsAlive Then
                    bDeathSeen = False
                    resetTimeOut()
                    ' Polls every 100 ms, for at most 5000 ms after resetTimeOut, until the player
                    ' can control the character again, and only then removes the suit. Script.Wait
                    ' yields the script during the wait.
                    Do While Not Game.Player.CanControlCharacter AndAlso Not timedOut(5000)
                        Script.Wait(100)
                    Loop
                    ' removeSuit ends the mode, so the pass stops here rather than running the
                    ' rest of the update.
                    removeSuit(False, False, False)
                    Exit Sub
                Else
                    ' A sample taken while the player is alive clears the latch. A death therefore
                    ' has to be seen on one sample and life on a later one.
                    bDeathSeen = Game.Player.Character.IsDead
                End If
            End If
            ' Nothing below runs while the player is dead, so a tornado is ended here, where trickTick
            ' would end it.
            If Not bPlayerIsAlive Then
                If bTrickActive Then endTrick()
                Exit Sub
            End If


            ' These weapon and melee inputs are disabled on every active pass. The restore branch
            ' re-enables them, together with INPUT_COVER and INPUT_SELECT_WEAPON, which this
            ' method never disables.
            toggleControl(controls.INPUT_MELEE_ATTACK_LIGHT, False)
            toggleControl(controls.INPUT_SELECT_WEAPON_UNARMED, False)
            toggleControl(controls.INPUT_SELECT_WEAPON_MELEE, False)
            toggleControl(controls.INPUT_SELECT_WEAPON_SHOTGUN, False)
            toggleControl(controls.INPUT_SELECT_WEAPON_HEAVY, False)
            ' Called on every active pass that gets past the death checks.
            currentSuit.keepPartsVisible()

        Else
            If Now.Subtract(TimeSpecialMoveEnded).TotalMilliseconds > 1000 Then
                ' Set on every inactive pass after the first second, so the next active pass calls
                ' applySuitStats again.
                bApplySuitStats = True
                ' bSpecialMoveFinished limits the restore to once per active period, even though this branch is
                ' reached on every inactive pass after the first second.
                If bSpecialMoveFinished Then
                    bSpecialMoveFinished = False
                    Native.Function.Call(Hash.SET_PLAYER_LOCKON, Game.Player, True)
                    ' A stop that holds its last frame is ended here, since updateStopAnim runs only
                    ' while a suit is active.
                    If stopAnimActive Then
                        stopAnimActive = False
                        ' The last argument of 2 is the blend passed to anim_stopPedAnim.
                        anim_stopPedAnim(stopAnimDict, stopAnimName, 2)
                    End If
                    setEntityProofs(Game.Player.Character, False, False, False, False, False, False, False, False)

                    allowRagdoll(Game.Player.Character)
                    ' Puts the sprint multiplier back to 1.0 and the time scale back to 1. This
                    ' undoes any slowdown left by bullet time, the menu or run mode.
                    Native.Function.Call(Hash.SET_RUN_SPRINT_MULTIPLIER_FOR_PLAYER, Game.Player, 1.0)
                    toggleControl(controls.INPUT_CONTEXT, True)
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

        If bEnabled AndAlso currentSuit IsNot Nothing Then

            ' Drawn on every active pass, before the user check and before the vehicle exit.
            drawHostileMarkers()

            ' The mode ends as soon as currentSuit.user no longer exists or is not the player's current
            ' character.
            If Not (Exists(currentSuit.user) AndAlso currentSuit.user.Handle = Game.Player.Character.Handle) Then
                removeSuit(False, False, False)
                Exit Sub
            End If

            If bRunMode Then
                timeRunModeOn = Now
            Else
                If bTrailsOn AndAlso Not bJumpStarted Then
                    ' While bRunMode is on, timeRunModeOn is kept current, so bTrailsOn only clears once bRunMode has been off
                    ' for over 1000 ms and neither isPowerBusy() nor isLightningCharging holds.
                    If Now.Subtract(timeRunModeOn).TotalMilliseconds > 1000 AndAlso Not isPowerBusy() AndAlso Not isLightningCharging Then
                        bTrailsOn = False
                        ' Clearing the trails also stops every ray effect.
                        stopAllRays()
                    End If
                End If
            End If


            ' hijackTick runs before the vehicle check. It is therefore the only power sub-tick
            ' that keeps running while playerVehicle exists.
            hijackTick()

            ' While playerVehicle exists, the rest of the update is skipped.
            If Exists(playerVehicle) Then
                Exit Sub
            End If


            ' Hand and hit-ped rays are drawn on every pass that is not in a vehicle, before any
            ' input is read.
            drawHandRays()
            drawHitPedRays()

            If bDiving Then
                ' bDiving lasts at most 1000 ms from timeDiveStarted. After the first 200 ms, any upward velocity
                ' cancels it together with bJumpStarted.
                bDiving = (Now.Subtract(timeDiveStarted).TotalMilliseconds < 1000)
                If Now.Subtract(timeDiveStarted).TotalMilliseconds > 200 AndAlso Game.Player.Character.Velocity.Z > 0 Then
                    bDiving = False
                    bJumpStarted = False
                    ' Cancelling a dive also flips run mode through toggleMode and clears the
                    ' character's tasks at once.
                    toggleMode()
                    Game.Player.Character.Task.ClearAllImmediately()
                End If
            End If
            ' timePowerBusy marks the last pass where isPowerBusy() held. It gives the 100 ms guard on the duck
            ' toggle, the mSpeedFactor snap and the fast animation start.
            If isPowerBusy() Then timePowerBusy = Now

            ' These sub-ticks run on every on-foot pass, including during a disarm or a heart
            ' attack, which only gate the input step below.
            disarmTick()

            heartAttackTick()
            updateStopAnim()
            doAllMeleeAttacksTick()
            wallRunTick()
            ' lastAirTime holds the last pass on which the character was in the air.
            If isEntInAir(Game.Player.Character) Then lastAirTime = Now

            ' Everything from here on, including input and run-mode motion, is skipped while
            ' bDisarming or bHeartAttackActive holds.
            If Not bDisarming AndAlso Not bHeartAttackActive Then
                ' Duck toggles walk mode. It is ignored during a flash-step, and for 100 ms after
                ' any power use so that a power's own duck press does not toggle it.
                If Not bJumpStarted AndAlso Now.Subtract(timePowerBusy).TotalMilliseconds > 100 AndAlso isButtonJustPressed(controls.INPUT_DUCK) Then
                    bStealthActive = Not bStealthActive
                    If bStealthActive Then
                        stopAllRays()
                        stopWooshSound()
                        UI.ShowSubtitle("Walk mode: ON")
                    Else
                        UI.ShowSubtitle("Walk mode: OFF")
                    End If
                    ' Passes false, so the game's own stealth stance is cancelled. Walk mode lives
                    ' only in bStealthActive.
                    Native.Function.Call(Hash.SET_PED_STEALTH_MOVEMENT, Game.Player.Character, 0, 0)
                End If

                ' With bUsingController set, the buttons shift: aim acts as sprint (bSprintPressed) and attack acts as aim
                ' (bAimPressed).
                bSprintPressed = ((Not bUsingController AndAlso isButtonPressed(controls.INPUT_SPRINT)) OrElse (bUsingController AndAlso isButtonPressed(controls.INPUT_AIM)))
                bMoveForward = isButtonPressed(controls.INPUT_MOVE_UP_ONLY)

                ' Backward input is kept local because it is used only within this pass.
                Dim DirBackwards As Boolean = isButtonPressed(controls.INPUT_MOVE_DOWN_ONLY)
                bMoveLeft = isButtonPressed(controls.INPUT_MOVE_LEFT_ONLY)
                bMoveRight = isButtonPressed(controls.INPUT_MOVE_RIGHT_ONLY)


                bAimPressed = ((Not bUsingController AndAlso isButtonPressed(controls.INPUT_AIM)) OrElse (bUsingController AndAlso isButtonPressed(controls.INPUT_ATTACK)))
                ' Pressing sprint always drops walk mode.
                If bSprintPressed Then bStealthActive = False

                trickTick()
                ' While a trick is running, trickTick owns the player and the rest of the update
                ' is skipped.
                If bTrickActive Then Exit Sub

                controllerInput()

                ' When noPunchRunning is false, only the bone trails are updated and the rest of
                ' the pass is skipped.
                If Not noPunchRunning() Then
                    boneTrailsTick()
                    Exit Sub
                End If

                If bTimeSlowed Then
                    ' Slowed time lasts 1000 ms from timeSlowedStart. When it expires, the rays
                    ' and woosh sound are stopped once.
                    bTimeSlowed = (Now.Subtract(timeSlowedStart).TotalMilliseconds < 1000)
                    If Not bTimeSlowed Then
                        stopAllRays()
                        stopWooshSound()
                    End If
                End If

                ' Any movement key or bJumpStarted counts as movement, unless walk mode is on. bJumpStarted overrides
                ' walk mode.
                If (bMoveForward OrElse DirBackwards OrElse bMoveLeft OrElse bMoveRight OrElse bJumpStarted) AndAlso (Not bStealthActive OrElse bJumpStarted) Then
                    ' Run mode is entered only when no power is busy. It is left as soon as no
                    ' movement key or jump holds.
                    If Not bRunMode AndAlso Not isPowerBusy() Then toggleMode()
                Else
                    timeNoMoveKey = Now
                    If bRunMode Then toggleMode()
                End If

                ' TimeCombo is stamped while speed exceeds 200, so trackFightingPeds(False) keeps running until 1500 ms
                ' after the last fast pass.
                If bRunMode AndAlso Now.Subtract(TimeCombo).TotalMilliseconds < 1500 Then
                    trackFightingPeds(False)
                Else
                    If bPedsTracked Then
                        ' After run mode or the combo window ends, tracked peds are kept for 2000
                        ' ms from timePedsTracked and then each one is removed.
                        bPedsTracked = (Now.Subtract(timePedsTracked).TotalMilliseconds < 2000)
                        If Not bPedsTracked Then
                            ' Counting down keeps the remaining indices valid if remove() takes
                            ' the item out of trackedPeds.
                            For i As Integer = trackedPeds.Count - 1 To 0 Step -1
                                trackedPeds.Item(i).remove()
                            Next
                        End If
                    End If
                End If

                'Find entity in crosshair
                If Not isPowerBusy() Then
                    If Exists(playerVehicle) Then
                        targetEntity = Nothing
                        GoTo skipCapsuleStuff
                    End If

                    ' The cast starts on the camera's line of sight, as far out as the player is
                    ' from the camera and 0.1 m lower. With the camera 4 m from the player, it
                    ' starts 4 m ahead of the camera, so things between the camera and the player
                    ' are not hit.
                    Dim pos As Vector3 = Vector3.WorldDown * 0.1F + GameplayCamera.Position + (GameplayCamera.Direction * GameplayCamera.Position.DistanceTo(Game.Player.Character.Position))
                    Dim rotPerpDir As Vector3 = HeadingToDirection(directionToHeading(GameplayCamera.Direction) + 90)
                    Dim castedEnt As RaycastResult
                    Dim bHitEntity As Boolean = False

                    Dim capsuleRadius As Double = 0.1
                    ' The capsule grows by 0.1 from 0.1 up to about 2, each time cast 100 m along
                    ' the view. The first and thinnest capsule that hits a ped wins, which favours
                    ' the ped nearest the crosshair centre.
                    Do While capsuleRadius <= 2
                        castedEnt = World.RaycastCapsule(pos, pos + (GameplayCamera.Direction * 100.0F), CSng(capsuleRadius), IntersectOptions.Peds1, Game.Player.Character)
                        If castedEnt.DitHitEntity Then
                            bHitEntity = True
                            Exit Do
                        End If
                        capsuleRadius += 0.1
                    Loop
                    ' Only when no ped was hit, a second sweep looks for mission entities,
                    ' starting at radius 0.01 and stopping once the radius passes 1.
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
                    ' castedEnt holds a result only after at least one cast has run. bHitEntity
                    ' confirms that one of them hit.
                    If bHitEntity AndAlso castedEnt.DitHitEntity Then
                        targetEntity = castedEnt.HitEntity

                        ' A dead ped is never kept as the target.
                        If isPed(targetEntity) AndAlso targetEntity.IsDead Then targetEntity = Nothing 'Ped dead

                        If Exists(targetEntity) Then

                            ' Beyond 20 m, super_melee, heart_attack and tornado lose the target.
                            ' Between 10 and 20 m, only heart_attack does. A ped at 15 m is
                            ' dropped for heart_attack but kept for tornado, and thrown_light
                            ' keeps any hit the cast finds.
                            Dim pedDist As Double = targetEntity.Position.DistanceTo(Game.Player.Character.Position)
                            If pedDist > 20 Then
                                If mAttackType = TAttackType.super_melee OrElse mAttackType = TAttackType.heart_attack OrElse mAttackType = TAttackType.tornado Then
                                    targetEntity = Nothing 'Ped far away
                                End If
                            ElseIf pedDist > 10 Then
                                If mAttackType = TAttackType.heart_attack Then
                                    targetEntity = Nothing 'Cant heart attack and run away
                                End If
                            End If
                        End If
                    Else
                        targetEntity = Nothing
                    End If
skipCapsuleStuff:
                End If

                'control thrown desired entity
                If Exists(targetEntity) Then
                    ' The marker is shown for tornado, super_melee and thrown_light whenever a
                    ' target exists.
                    If mAttackType = TAttackType.tornado Then
                        drawTargetMarker()

                    ElseIf mAttackType = TAttackType.super_melee Then
                        drawTargetMarker()

                    ElseIf mAttackType = TAttackType.thrown_light Then
                        drawTargetMarker()

                    ElseIf mAttackType = TAttackType.heart_attack Then
                        ' For heart_attack, the marker appears only with no current victim and a
                        ' live human ped within 10 m that is in line of sight.
                        If Not Exists(heartAttackVictim) Then
                            If targetEntity.IsAlive Then
                                If isPed(targetEntity) AndAlso Native.Function.Call(Of Boolean)(Hash.IS_PED_HUMAN, targetEntity) Then
                                    If targetEntity.Position.DistanceTo(Game.Player.Character.Position) < 10 Then
                                        If hasLineOfSight(targetEntity) Then drawTargetMarker()
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' timeAttackKeyUp is reset on every pass the key is up, so Now minus timeAttackKeyUp is how long it has been
                ' held. The menu opens after 320 ms. A release before 300 ms quick-selects
                ' super_melee.
                If _iskeyPressed(attackModeMenuKey) Then
                    ' Remembers that the key was down, so the release pass can tell a tap from no
                    ' press at all.
                    bAttackKeyHeld = True


                    'open attack mode menu
                    If Now.Subtract(timeAttackKeyUp).TotalMilliseconds > 320 Then


                        ' While the menu is open, camera controls are off and the menu is drawn at
                        ' a fixed screen offset.
                        If Not mAttackMode.bMenuOn Then mAttackMode.showMenu()
                        toggleCameraControls(False)
                        mAttackMode.drawOffset_X = 0.55
                        mAttackMode.drawOffset_Y = 0.35

                        ' Mouse Y is scaled by 0.2 and accumulated in menuMouseAccum. Each time menuMouseAccum passes ±10,
                        ' the index moves one step, clamped to the list, and the remainder is
                        ' dropped. A change of 60 gives 12, so one step down.
                        Dim theValue As Integer = CInt(getMouseChange_Y(False) * 0.2)
                        menuMouseAccum += theValue

                        If menuMouseAccum < -10 Then
                            menuMouseAccum = 0
                            mAttackMode.index -= 1
                            If mAttackMode.index < 0 Then mAttackMode.index = 0

                        ElseIf menuMouseAccum > 10 Then
                            menuMouseAccum = 0
                            mAttackMode.index += 1
                            If mAttackMode.index > mAttackMode.itens.Count - 1 Then mAttackMode.index = mAttackMode.itens.Count - 1
                        End If

                        ' Time runs at 0.1 while the menu is open. The release pass sets it back
                        ' to 1.
                        Game.TimeScale = 0.1

                    End If
                Else

                    'changed attack mode
                    If mAttackMode.bMenuOn Then
                        toggleCameraControls(True)
                        Game.TimeScale = 1
                        mAttackMode.closeMenu()
                        ' The chosen item's obj becomes the attack type and is written to the ini
                        ' under attackMode in general, so the choice is kept between sessions.
                        mAttackType = CInt(mAttackMode.selectedItem.obj)
                        Ini.WriteINI("attackMode", "general", CStr(mAttackType))


                        'quick select super melee
                    ElseIf bAttackKeyHeld AndAlso Now.Subtract(timeAttackKeyUp).TotalMilliseconds < 300 Then
                        startAttack(TAttackType.super_melee)

                    End If

                    bAttackKeyHeld = False
                    ' Stamped on every pass with the key up. The held time therefore counts from
                    ' the press.
                    timeAttackKeyUp = Now

                End If

                If Not bRunMode Then
                    If bLandingSettle Then
                        ' bLandingSettle lasts 2000 ms from timeLandingSettle. On the ground, or in its first 100 ms,
                        ' velocity moves 25% per pass toward (0,0,-1): (40,0,0) becomes
                        ' (30,0,-0.25).
                        bLandingSettle = (Now.Subtract(timeLandingSettle).TotalMilliseconds < 2000)

                        If Not isEntInAir(Game.Player.Character) OrElse Now.Subtract(timeLandingSettle).TotalMilliseconds < 100 Then
                            Game.Player.Character.Velocity += (Vector3.WorldDown - Game.Player.Character.Velocity) * 0.25F
                        End If
                    End If
                End If

                ' handleLightningThrow runs on every pass that reaches this point, in or out of
                ' run mode.
                handleLightningThrow()




                'force slow time
                'Bullet cam
                If bAimPressed AndAlso (Not isPowerBusy() OrElse (isLightningCharging AndAlso Exists(lightningProp) AndAlso Not lightningProp.IsAttached())) Then
                    ' While the run-stop animation plays, the time scale is left alone.
                    If Not isRunStopPlaying() Then
                        ' Within 1000 ms of isPowerBusy(), slow motion starts fully at 0.1. Otherwise mSpeedFactor
                        ' falls 0.05 per pass from 1.
                        If Now.Subtract(timePowerBusy).TotalMilliseconds < 1000 Then
                            mSpeedFactor = 0.1
                        End If

                        ' The factor is applied before it is lowered, so the time scale runs 1,
                        ' 0.95, 0.9 and so on until it stops at about 0.1.
                        Game.TimeScale = CSng(mSpeedFactor)
                        If mSpeedFactor > 0.1 Then mSpeedFactor -= 0.05


                        ' When the player is standing unarmed with nothing else going on, bullet
                        ' time holds the generic idle pose, and restarts it only if it is not
                        ' already playing.
                        If Not bRunMode AndAlso Not isPowerBusy() AndAlso Not Exists(heartAttackVictim) AndAlso Game.Player.Character.Weapons.Current.Hash = WeaponHash.Unarmed AndAlso Not isLightningCharging Then

                            If Not anim_isPlayingPedAnim(animMoveGeneric.dict, "idle", 1) Then
                                anim_playPedAnim(animMoveGeneric.dict, "idle", 8.0, animFlags.cancelable, False)
                            End If
                        End If
                        bSlowMotion = True
                    End If
                ElseIf bSlowMotion Then
                    ' Releasing aim restores full speed once and resets the ramp, so the next
                    ' bullet time starts again from 1.
                    bSlowMotion = False
                    mSpeedFactor = 1
                    Game.TimeScale = 1
                End If

                ' Every 500th count, storedPeds is rebuilt with the human peds within 100 m, other than
                ' the player.
                If tickCounter Mod 500 = 0 Then
                    storedPeds.Clear()
                    Dim peds As Ped() = Nothing
                    peds = World.GetNearbyPeds(Game.Player.Character.Position, 100)
                    For i As Integer = 0 To peds.Length - 1
                        Dim _ped As Ped = peds(i)
                        If Exists(_ped) AndAlso _ped.Handle <> Game.Player.Character.Handle AndAlso Native.Function.Call(Of Boolean)(Hash.IS_PED_HUMAN, _ped) Then
                            storedPeds.Add(_ped)
                        End If
                    Next

                End If

                ' The free-fall step runs only during a flash-step.
                If bJumpStarted Then jumpFreeFallTick()

                ' Both run on every pass that reaches here, whether or not run mode is on.
                smashThroughTick()
                knockDownPedsAhead()


                If bRunMode Then

                    ' peakVelocity is updated only while isEntInAir with 5 is false. During that
                    ' airtime it keeps the last velocity taken before it.
                    If Not isEntInAir(Game.Player.Character, 5) Then
                        peakVelocity = Game.Player.Character.Velocity
                    End If


                    UpdateMainCamera()


                    ' Keyboard attack or controller dive starts the current attack while running.
                    If (Not bUsingController AndAlso isButtonJustPressed(controls.INPUT_ATTACK)) OrElse (bUsingController AndAlso isButtonJustPressed(controls.INPUT_DIVE)) Then
                        startAttack(0)
                    End If



                    Dim maxPlayerSpeed As Double = System.Math.Max(0.7, 1.0F - (Game.Player.Character.Velocity.Length() / 4000.0F))


                    ' With a movement key or a jump, the woosh sound is kept updated. Otherwise
                    ' the woosh, the rays and all three screen effects are stopped.
                    If DirBackwards OrElse bMoveForward OrElse bMoveLeft OrElse bMoveRight OrElse bJumpStarted Then
                        updateWooshSound(TSpeedMode.none)
                    Else
                        stopWooshSound()
                        stopAllRays()
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win")
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win_Out")
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "RaceTurbo")
                    End If

                    ' Damage comes only after an explosion has been within 1.5 m for 2000 ms, or
                    ' fire for 3000 ms. timeNoExplosion and timeNoFire are reset on any sampled pass without one.
                    ' Sampling happens on every 200th count only.
                    If tickCounter Mod 200 = 0 Then
                        If realExplosionInArea(Game.Player.Character.Position, 1.5) Then
                            If Now.Subtract(timeNoExplosion).TotalMilliseconds > 2000 Then damagePed(Game.Player.Character, 3, 1)
                        Else
                            timeNoExplosion = Now
                        End If
                        Dim playerPos As Vector3 = Game.Player.Character.Position

                        'fire near the player
                        If Native.Function.Call(Of Integer)(Hash.GET_NUMBER_OF_FIRES_IN_RANGE, playerPos.X, playerPos.Y, playerPos.Z, 1.5) > 0 Then
                            If Now.Subtract(timeNoFire).TotalMilliseconds > 3000 Then damagePed(Game.Player.Character, 3, 1)
                        Else
                            timeNoFire = Now
                        End If
                    End If

                    ' lastTargetPos is the aim point: the first hit within 50 m along the camera, or the
                    ' point 50 m out.
                    lastTargetPos = GameplayCamera.Position + (GameplayCamera.Direction * 50.0F)
                    Dim aimRay As RaycastResult = World.Raycast(GameplayCamera.Position, lastTargetPos, IntersectOptions.Everything, Game.Player.Character)
                    If aimRay.DitHitAnything Then
                        lastTargetPos = aimRay.HitCoords
                    End If
                    ' The natives return -1 when there has been no death or arrest. Mapping -1 to
                    ' 10000 keeps that case clear of the 2000 ms checks below.
                    Dim timeSinceDeath As Double = Native.Function.Call(Of Integer)(Hash.GET_TIME_SINCE_LAST_DEATH)
                    Dim timeSinceArrest As Double = Native.Function.Call(Of Integer)(Hash.GET_TIME_SINCE_LAST_ARREST)
                    If timeSinceDeath = -1 Then timeSinceDeath = 10000
                    If timeSinceArrest = -1 Then timeSinceArrest = 10000

                    Dim _currentWeapon As Weapon = Game.Player.Character.Weapons.Current
                    Dim currentWeaponGroup As WeaponGroup = Game.Player.Character.Weapons.Current.Group

                    Dim bUsingHeavyWeapon As Boolean = (currentWeaponGroup <> WeaponGroup.Unarmed AndAlso currentWeaponGroup <> WeaponGroup.Melee AndAlso currentWeaponGroup <> WeaponGroup.PetrolCan AndAlso (currentWeaponGroup <> WeaponGroup.Thrown OrElse _currentWeapon.Hash = WeaponHash.Grenade OrElse _currentWeapon.Hash = WeaponHash.Molotov OrElse _currentWeapon.Hash = WeaponHash.StickyBomb OrElse _currentWeapon.Hash = WeaponHash.ProximityMine))

                    Dim bUsingBulkyWeapon As Boolean = (_currentWeapon.Hash = WeaponHash.Grenade OrElse _currentWeapon.Hash = WeaponHash.Molotov OrElse _currentWeapon.Hash = WeaponHash.StickyBomb OrElse _currentWeapon.Hash = WeaponHash.ProximityMine)


                    Dim _isRagdoll As Boolean = Game.Player.Character.IsRagdoll OrElse Game.Player.Character.IsGettingUp
                    Dim _aimingHeavyWeapon As Boolean = bAimPressed
                    Dim _inVehicle As Boolean = Exists(playerVehicle)


                    ' Run mode ends on ragdoll or getting up, death, loss of control, a death or
                    ' arrest within 2000 ms, or being in a vehicle.
                    If _isRagdoll OrElse Not Game.Player.Character.IsAlive OrElse Not Game.Player.CanControlCharacter OrElse timeSinceDeath < 2000 OrElse timeSinceArrest < 2000 OrElse _inVehicle Then
                        toggleMode()
                        Exit Sub
                    End If

                    If bJumpStarted Then
                        ' The first 500 ms of a flash-step are kept even near the ground, giving
                        ' the launch time to lift off. After that, nearing the ground within 0.7
                        ' ends it and stops the fall animation.
                        If Not isEntInAir(Game.Player.Character, 0.7) AndAlso Now.Subtract(timeJumpStarted).TotalMilliseconds > 500 Then
                            bJumpStarted = False 'disable flash-step
                            anim_stopPedAnim(animDeadFall.dict, "dead_fall_up", 100)
                        End If
                    Else
                        If isButtonJustPressed(controls.INPUT_JUMP) Then

                            'start flash-step
                            bJumpStarted = True
                            ' The launch starts from the current velocity with its vertical part
                            ' removed.
                            Dim initialDir As Vector3 = Game.Player.Character.Velocity
                            initialDir.Z = 0
                            Dim intensity As Double = 0.2
                            Dim hrzIntensity As Double = 0.85

                            ' The launch is horizontal velocity times hrzIntensity plus 1200 times
                            ' intensity upward. When speedAmountCoef is 1, the horizontal part is at least
                            ' 250 along the facing direction. At the high tier a 300 forward
                            ' velocity gives 255 forward and 840 up. Otherwise the minimum is 5,
                            ' with 42, 72 or 84 up for low, med and high.
                            If Not speedAmountCoef = 1 Then
                                If initialDir.Length() < 5 Then initialDir = (RotationToDirection(Game.Player.Character.Rotation) * 5)
                                intensity = 0.035
                                hrzIntensity = 1.0
                                If mSpeedMode = TSpeedMode.high Then
                                    intensity = 0.07
                                    hrzIntensity = 1.0
                                ElseIf mSpeedMode = TSpeedMode.med Then
                                    intensity = 0.06
                                    hrzIntensity = 1.0
                                End If

                            Else
                                If initialDir.Length() < 250 Then initialDir = (RotationToDirection(Game.Player.Character.Rotation) * 250)
                                If mSpeedMode = TSpeedMode.high Then
                                    intensity = 0.7
                                ElseIf mSpeedMode = TSpeedMode.med Then
                                    intensity = 0.3
                                End If

                            End If

                            jumpDirection = (initialDir * CSng(hrzIntensity)) + (Vector3.WorldUp * 1200.0F * CSng(intensity))

                            ' These stamps start the flash-step timers, and direction switching is
                            ' locked at launch.
                            timeJumpStarted = Now
                            canSwitchDirections = False
                            timeFreeFallingSet = Now

                            play3DSound(dataFolder & "boom2.wav", GameplayCamera.Position, False, True, 1, 25, 10000, 100)


                        End If
                    End If


                    ' _slowFactor starts from the desired time scale and is then remapped further
                    ' down for speed.
                    Dim _slowFactor As Double = timeScaleDesired

                    'find out water level
                    Dim pedPos As Vector3 = Game.Player.Character.Position
                    ' The water surface is looked up one metre above the ground under the player.
                    ' The over-water test further down treats -666.0 as no water, which leaves a
                    ' large height difference, so then only IsInWater can trigger this branch.
                    pedPos.Z = CSng(getWaterHeight(getGroundPos(pedPos) + Vector3.WorldUp))
                    If Game.Player.Character.IsInWater OrElse (Game.Player.Character.Position.Z - pedPos.Z) < 1.35 Then

                        ' A handle of -1 means no effect is running. The water trail starts once,
                        ' and the vomit and line rays are stopped and reset to -1.
                        If waterTrailFx = -1 Then waterTrailFx = ptfx_startOnEntity(Game.Player.Character, "cs_water_boat_Jetmax_bow", "scr_armenian1", New Vector3(-0.5F, -1.8F, -0.5F), Vector3.Zero, 2)
                        If mVomitRay <> -1 Then
                            ptfx_stop(mVomitRay)
                            mVomitRay = -1
                        End If
                        If mDrawLineRay <> -1 Then
                            ptfx_stop(mDrawLineRay)
                            mDrawLineRay = -1
                        End If


                        If Not bWaterSplashPlayed Then
                            bWaterSplashPlayed = True
                            playSoundFromEntity(-1, "VEHICLE_WATER_SPLASH_HEAVY_SCRIPT", Game.Player.Character, "")
                        End If

                        ' Faster tiers splash more often: every 75 counts at low, 50 at med and 20
                        ' at high.
                        Dim _SoundPfxRate As Integer = 75
                        If mSpeedMode = TSpeedMode.med Then
                            _SoundPfxRate = 50
                        ElseIf mSpeedMode = TSpeedMode.high Then
                            _SoundPfxRate = 20
                        End If
                        If tickCounter Mod _SoundPfxRate = 0 Then playSoundFromEntity(-1, "MULT_ASSAS_WATER_SPLASH_master", Game.Player.Character, "")
                        If tickCounter Mod 50 = 0 Then ptfx_triggerOnEntity(Game.Player.Character, "scr_extrm4_water_splash", "scr_rcextreme2", Vector3.WorldDown * 0.35F, Vector3.Zero, 1)

                    Else
                        ' Leaving the water rearms the splash sound and stops the trail.
                        bWaterSplashPlayed = False
                        If waterTrailFx <> -1 Then
                            ptfx_stop(waterTrailFx)
                            waterTrailFx = -1
                        End If

                        If Not bJumpStarted AndAlso Not bOnWall AndAlso (Now.Subtract(timeLastDryCheck).TotalMilliseconds > 2000) Then
                            timeLastDryCheck = Now

                        ElseIf bJumpStarted Then
                            ' During a flash-step on dry ground, the fire trap ray is stopped and
                            ' its handle reset.
                            If fireTrapRay <> -1 Then
                                ptfx_stop(fireTrapRay)
                                fireTrapRay = -1
                            End If
                        End If

                    End If


                    ' Falling more than 10 m above dry ground outside bJumpStarted, bTrickActive and bOnWall, or being
                    ' attached, leaves the run.
                    If (Not bJumpStarted AndAlso Not bTrickActive AndAlso isEntInAir(Game.Player.Character) AndAlso Not isEntOverWater(Game.Player.Character, -1) AndAlso Game.Player.Character.Position.Z - getGroundPos(Game.Player.Character.Position).Z > 10 AndAlso Not bOnWall) OrElse Game.Player.Character.IsAttached() Then
                        toggleMode()
                        Exit Sub
                    End If

                    ' bCanChangeCamPitch is false while jumping, tricking, climbing or vaulting.
                    ' It gates heading, velocity, ground following and run animations below.
                    Dim bCanChangeCamPitch As Boolean = (Not bJumpStarted AndAlso Not bTrickActive AndAlso Not Game.Player.Character.IsClimbing AndAlso Not Game.Player.Character.IsVaulting)

                    'determine slow time, 0.1 means slow Time, 1 means normal time
                    If Game.Player.Character.Velocity.Length() > 200 Then TimeCombo = Now
                    ' speedRamp rises 0.15 per pass while below 1, so from 0 it reaches 1.05 on the
                    ' seventh pass.
                    If speedRamp < 1 Then speedRamp += 0.15

                    If Not speedAmountCoef = 1 Then
                        _slowFactor = 1
                    End If

                    ' Time eases from halfway toward timeScaleDesired as speedRamp rises: timeScaleDesired 0.2 gives 0.6 at speedRamp 0 and
                    ' 0.2 at speedRamp 1. When speedAmountCoef is not 1, time stays at 1.
                    Game.TimeScale = CSng(_slowFactor + (((1 - _slowFactor) * 0.5) * (1 - (speedRamp / 1))))

                    ' mSlowFactor keeps the unmapped value before the remap below.
                    mSlowFactor = _slowFactor
                    ' Exact matches only. 0.2 becomes 1, 0.1 becomes 2, 0 becomes 10, and 0.5
                    ' becomes 0.01 with runSpeed reset. Other values pass through unchanged. mSlowFactor keeps
                    ' the raw value.
                    If _slowFactor = 0.2 Then
                        _slowFactor = 1
                    ElseIf _slowFactor = 0.1 Then
                        _slowFactor = 2
                    ElseIf _slowFactor = 0 Then
                        _slowFactor = 10
                    ElseIf _slowFactor = 0.5 Then
                        _slowFactor = 0.01
                        runSpeed = 0
                    End If

                    Dim _tempRate As Integer = 100
                    If _slowFactor = 0.5 Then
                        _tempRate = 500
                    End If

                    ' Heals 10 on every 100th count while health is below 80% of max. With a max
                    ' of 200, anything under 160 gains 10.
                    If tickCounter Mod 100 = 0 Then
                        If Game.Player.Character.Health < Game.Player.Character.MaxHealth * 0.8 Then
                            Game.Player.Character.Health += 10
                        End If
                    End If


                    ' Both scale with the mapped _slowFactor. A mapped value of 1 gives 0.08, and
                    ' 2 gives 0.16.
                    Dim _addAnimSpeed As Double = 0.08 * _slowFactor
                    Dim _addVelocity As Double = 0.08 * _slowFactor
                    Dim _preferedAnim As String = "idle"
                    Dim _speed As Double = 0
                    animRun = animMoveGeneric

                    ' These first speeds and animations depend on direction. When a movement key
                    ' is held, the tier step below replaces _speed with speedLow, speedMed or
                    ' speedHigh. A left or right press alone leaves the animation at idle until
                    ' the velocity step sets sprint.
                    If bMoveForward Then
                        If bSprintPressed AndAlso bCanChangeCamPitch AndAlso Not bMoveLeft AndAlso Not bMoveRight Then
                            _preferedAnim = "sprint"
                            _speed = 1700
                        Else
                            _preferedAnim = "sprint"
                            _speed = 700
                        End If
                    ElseIf DirBackwards Then

                        _preferedAnim = "sprint"
                        _speed = 700

                        If bSprintPressed AndAlso Not _aimingHeavyWeapon Then
                            _speed = 700
                        End If
                    ElseIf bMoveLeft OrElse bMoveRight Then
                        _speed = 700
                    End If

                    Dim _isMoving As Boolean = Not noPunchRunning()
                    ' The character turns with the camera unless bCanChangeCamPitch is false (a
                    ' controller with sprint held is exempt), _isMoving holds or the player is in
                    ' a vehicle.
                    If Not ((Not bCanChangeCamPitch AndAlso (Not usingController() OrElse Not bSprintPressed)) OrElse _isMoving OrElse _inVehicle) Then

                        headingOffset += (headingOffsetTarget - headingOffset) * 0.5

                        If Not bOnWall Then
                            ' When the camera looks behind, the reversed view direction is used,
                            ' so the character faces the way the camera actually points.
                            If GameplayCamera.IsLookingBehind Then
                                Game.Player.Character.Heading = CSng(directionToHeading(GameplayCamera.Direction * -1) + headingOffset)
                            Else
                                Game.Player.Character.Heading = CSng(directionToHeading(GameplayCamera.Direction) + headingOffset)
                            End If
                        End If

                    End If


                    Dim bUsingTurbo As Boolean = False
                    If bMoveForward OrElse DirBackwards OrElse bMoveLeft OrElse bMoveRight OrElse bJumpStarted OrElse bTrickActive Then

                        ' Bone trails update whenever there is movement, a jump or a trick. Jumps
                        ' and tricks then leave before the speed tiers, effects and velocity
                        ' below.
                        boneTrailsTick()

                        If bJumpStarted OrElse bTrickActive Then Exit Sub


                        ' Sound IDs are fetched only when missing, that is at 0 or below. The wind
                        ' loop restarts once after each stop.
                        If windLoopSound <= 0 Then getSoundID(windLoopSound)
                        If bWindLoopStopped Then
                            bWindLoopStopped = False
                            If windLoopSound > 0 Then
                                playSoundFromEntity(windLoopSound, "Helicopter_Wind_Idle", Game.Player.Character, "BASEJUMPS_SOUNDS")
                            End If
                        End If

                        ' Without sprint the speed is the low tier. With sprint it is the medium
                        ' tier and _addVelocity is scaled by 1.5. With sprint and aim it is the
                        ' high tier and _addVelocity is doubled, which also sets bUsingTurbo.
                        If Not bSprintPressed Then
                            _speed = speedLow
                            mSpeedMode = TSpeedMode.low
                            If Not bSprintLoopStopped Then stopSound(sprintLoopSound)
                            bSprintLoopStopped = True
                        Else
                            If sprintLoopSound <= 0 Then getSoundID(sprintLoopSound)
                            If bSprintLoopStopped Then bSprintLoopStopped = False

                            If bAimPressed Then
                                bUsingTurbo = True
                                _speed = speedHigh
                                _addVelocity *= 2
                                mSpeedMode = TSpeedMode.high
                            Else
                                _speed = speedMed
                                _addVelocity *= 1.5
                                mSpeedMode = TSpeedMode.med
                            End If
                        End If


                    Else
                        ' With no movement key, both loops are stopped once, and their flags
                        ' prevent repeated stops.
                        If Not bWindLoopStopped Then
                            stopSound(windLoopSound)
                            bWindLoopStopped = True
                        End If
                        If Not bSprintLoopStopped Then
                            stopSound(sprintLoopSound)
                            bSprintLoopStopped = True
                        End If
                    End If

                    ' lastRunSpeed holds the last speed, so effects and sounds change only when the speed
                    ' changes. boom.wav plays on leaving 1500 for a higher speed. boom3.wav plays
                    ' on reaching 15000 and is rearmed below it. toggleMode stops every effect,
                    ' rearms both booms and sets pendingEffectReset, so the next run starts its
                    ' effect and boom again.
                    If Not lastRunSpeed = _speed OrElse pendingEffectReset Then
                        'play screen effect
                        bScreenEffectOn = True
                        ' Each tier starts one screen effect and stops the other two. A speed
                        ' matching no tier sets the camera's field of view to 50 instead.
                        If _speed = speedLow Then
                            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win")
                            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "RaceTurbo")
                            Native.Function.Call(Hash._START_SCREEN_EFFECT, "MP_Celeb_Win_Out", 0, True)

                        ElseIf _speed = speedMed Then
                            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win_Out")
                            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "RaceTurbo")
                            Native.Function.Call(Hash._START_SCREEN_EFFECT, "MP_Celeb_Win", 0, True)

                        ElseIf _speed = speedHigh Then
                            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win")
                            Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win_Out")
                            Native.Function.Call(Hash._START_SCREEN_EFFECT, "RaceTurbo", 0, True)

                        Else
                            If mCam IsNot Nothing Then mCam.FieldOfView = 50
                        End If
                        If bBoomArmed AndAlso _speed <> speedLow AndAlso _speed > 0 Then
                            bBoomArmed = False
                            play3DSound(dataFolder & "boom.wav", GameplayCamera.Position, False, True, 1, 25, 10000, 100)
                        End If
                        If Not bBoomArmed AndAlso _speed = speedLow Then
                            bBoomArmed = True
                        End If
                        If bTurboBoomArmed AndAlso _speed > speedMed AndAlso _speed > 0 Then
                            bTurboBoomArmed = False
                            play3DSound(dataFolder & "boom3.wav", GameplayCamera.Position, False, True, 1, 25, 10000, 100)
                        End If
                        If Not bTurboBoomArmed AndAlso _speed < speedHigh Then
                            bTurboBoomArmed = True
                        End If

                        lastRunSpeed = _speed
                        pendingEffectReset = False
                    End If


                    ' The jump sound stops 500 ms after timeJumpDirChanged.
                    If bJumpSoundPlaying Then
                        bJumpSoundPlaying = Now.Subtract(timeJumpDirChanged).TotalMilliseconds < 500
                        If Not bJumpSoundPlaying Then
                            stopSound(mJumpSoundId)
                        End If
                    End If
                    If mCam IsNot Nothing Then

                        ' The field of view eases 10% per pass toward 70, 75 or 100 by tier. Going
                        ' from 70 toward 100 gives 73, then 75.7.
                        Dim _targetFov As Integer = 70
                        If _speed = speedMed Then
                            _targetFov = 75
                        ElseIf _speed = speedHigh Then
                            _targetFov = 100
                        End If
                        mCam.FieldOfView += (_targetFov - mCam.FieldOfView) * 0.1
                    End If
                    If _speed = speedHigh Then
                        ' Counts passes at 15000 and adds them to runSpeed's target, so turbo keeps
                        ' accelerating until the run stops.
                        turboPassCount += 1
                    Else
                        turboPassCount = 0
                    End If

                    ' The tier speed is scaled by _addAnimSpeed. With a mapped _slowFactor of 1,
                    ' 700 becomes 56.
                    _speed = _speed * _addAnimSpeed

                    ' runSpeed moves 5% per pass toward its target: from 0 toward 2400 it reaches 120.
                    runSpeed += (_speed + turboPassCount - runSpeed) * 0.05

                    ' The game's speed cap is twice runSpeed, but never below 80.
                    Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, Game.Player.Character, System.Math.Max(80, runSpeed * 2))

                    ' The downward ray finds anything within 5 m under the player. It is one of
                    ' the three conditions that allow velocity to be driven.
                    Dim belowVehs As RaycastResult = World.Raycast(Game.Player.Character.Position, Game.Player.Character.Position + Vector3.WorldDown * 5.0F, IntersectOptions.Everything, Game.Player.Character)


                    Dim waterZ As Double = getWaterHeight(getGroundPos(Game.Player.Character.Position) + Vector3.WorldUp)
                    ' A height of -666.0 means no water was found under the player.
                    Dim _overWater As Boolean = (waterZ <> -666.0)

                    ' Velocity is driven only with something within 5 m below, over water, or with
                    ' bOnWall set.
                    If Not bJumpStarted AndAlso Not bTrickActive AndAlso (belowVehs.DitHitAnything OrElse _overWater OrElse bOnWall) AndAlso bCanChangeCamPitch AndAlso Not _isMoving Then
                        If Not _isRagdoll Then

                            ' Z of the rotation is the yaw. The key offsets below are applied to
                            ' it.
                            Dim _rot As Vector3 = Game.Player.Character.Rotation
                            If bMoveForward Then
                                headingOffsetTarget = 0
                            End If

                            ' Net yaw offsets: back 180, left +90, right -90, forward-left +45,
                            ' forward-right -45, back-left -225, back-right -135. headingOffsetTarget takes the
                            ' same headings for the heading offset (back-left as 135).
                            If DirBackwards Then
                                _rot.Z -= 180
                                _preferedAnim = "sprint"
                                headingOffsetTarget = -180
                            End If
                            If bMoveLeft Then
                                _rot.Z += 90
                                _preferedAnim = "sprint"
                                headingOffsetTarget = 90
                                If DirBackwards Then
                                    _rot.Z -= 135
                                    _preferedAnim = "sprint"
                                    headingOffsetTarget = 135
                                ElseIf bMoveForward Then
                                    _rot.Z -= 45
                                    _preferedAnim = "sprint"
                                    headingOffsetTarget = 45
                                End If
                            ElseIf bMoveRight Then
                                _rot.Z -= 90
                                _preferedAnim = "sprint"
                                headingOffsetTarget = -90
                                If DirBackwards Then
                                    _rot.Z += 135
                                    _preferedAnim = "sprint"
                                    headingOffsetTarget = -135
                                ElseIf bMoveForward Then
                                    _rot.Z += 45
                                    _preferedAnim = "sprint"
                                    headingOffsetTarget = -45
                                End If
                            End If
                            ' Subtracting headingOffset cancels the heading offset added to the character, so
                            ' movement stays aligned with the camera.
                            _rot.Z = CSng(_rot.Z - headingOffset)
                            If Not _inVehicle Then
                                ' Velocity is runSpeed × vMaxRamp × speedRamp × speedAmountCoef. vMaxRamp ramps by 0.01 per
                                ' pass up to 1.
                                Game.Player.Character.Velocity = (RotationToDirection(_rot) * CSng(runSpeed) * CSng(vMaxRamp) * CSng(speedRamp) * CSng(speedAmountCoef))
                                If vMaxRamp < 1 Then vMaxRamp += 0.01
                            End If
                        End If
                    End If


                    ' Under the same gates, dry ground is followed with followGround, while over
                    ' water the height is held near 1.15 m.
                    If Not (bJumpStarted OrElse bTrickActive OrElse Not bCanChangeCamPitch OrElse _isMoving) Then
                        If _overWater = False Then

                            followGround(False)

                        Else

                            ' The pull is diff times _slowFactor times 100, pointing up. At 1.0 m
                            ' above the water with _slowFactor 1, diff is 0.15 and 15 is added
                            ' upward. Above 1.15 m the pull points down.
                            Dim targ As Double = 1.15
                            Dim diff As Double = targ - (Game.Player.Character.Position.Z - waterZ)
                            Dim lookAtYaw As Double = -100

                            Game.Player.Character.Velocity += (Vector3.WorldDown * CSng(diff) * CSng(_slowFactor) * CSng(lookAtYaw))

                        End If
                    End If

                    ' Clearing the preferred animation stops the run animation while pitch is
                    ' locked, while moving or while in a vehicle.
                    If Not bCanChangeCamPitch OrElse _isMoving OrElse _inVehicle Then _preferedAnim = ""

                    If _preferedAnim = "" OrElse _preferedAnim = "idle" Then
                        ' Stops the current run animation with a blend of 50 and forgets it.
                        If currentRunAnim <> "" Then
                            anim_stopPedAnim(animRun.dict, currentRunAnim, 50)
                            currentRunAnim = ""
                        End If
                    Else

                        If Not anim_isPlayingPedAnim(animRun.dict, _preferedAnim, 1) Then
                            ' A restart waits 100 ms since the last play, and clears all tasks
                            ' before playing.
                            If timeSinceLastAnimPlay() > 100 Then
                                Game.Player.Character.Task.ClearAllImmediately()
                                Dim animSpeed As Double = 30
                                ' timeNoMoveKey is stamped whenever no movement key is held. So the fast
                                ' start applies when sprinting, within 1 s of isPowerBusy(), or after
                                ' movement has been held for over a second.
                                If bSprintPressed OrElse Now.Subtract(timePowerBusy).TotalMilliseconds < 1000 OrElse Now.Subtract(timeNoMoveKey).TotalMilliseconds > 1000 Then
                                    animSpeed = 200
                                    speedRamp = 1.0 'make full speed
                                    vMaxRamp = 1 'make V-max
                                End If
                                ' The play speed never drops below 8. A speedAmountCoef of 0.02
                                ' with speed 30 gives 0.6, which is raised to 8.
                                anim_playPedAnim(animRun.dict, _preferedAnim, System.Math.Max(8, (animSpeed * speedAmountCoef)), animFlags.loop Or animFlags.upperBodyOnly, False)
                            End If
                        Else
                            ' While the animation plays, its speed follows the ramps. A medium
                            ' tier with mapped factor 1 (_addVelocity 0.12) at full ramps gives
                            ' 14.4.
                            anim_setAnimSpeed(animRun.dict, _preferedAnim, 120 * _addVelocity * vMaxRamp * speedRamp * speedAmountCoef)
                        End If

                    End If


                    'current animation has changed
                    If currentRunAnim <> _preferedAnim Then
                        ' Changing animation halves runSpeed, and idle zeroes it, so speed rebuilds
                        ' through the 5% easing.
                        runSpeed = runSpeed * 0.5
                    End If

                    'current animation is idle?
                    If _preferedAnim = "idle" Then
                        runSpeed = 0
                    End If
                    ' Recorded after the comparisons above, so the next pass can detect a change
                    ' of animation.
                    currentRunAnim = _preferedAnim

                Else
                    ' Outside run mode, speed is zeroed and the tier and turbo count reset, so the
                    ' next run ramps up from rest.
                    runSpeed = 0
                    mSpeedMode = TSpeedMode.low
                    turboPassCount = 0

                    ' Run animations are stopped only during the first second after toggleOffTime.
                    If Now.Subtract(toggleOffTime).TotalMilliseconds < 1000 Then
                        stopRunAnims()
                    End If
                    'end effect if applicable
                    If bScreenEffectOn Then
                        bScreenEffectOn = False
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win")
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "MP_Celeb_Win_Out")
                        Native.Function.Call(Hash._STOP_SCREEN_EFFECT, "RaceTurbo")
                    End If

                End If
            End If

        End If

    End Sub


End Class
