' Handles switching the player's speed mode on and off, the stop and skid that follow, and a
' scripted carjack. toggleMode flips bRunMode and resets sounds, hit lists, camera shake and
' screen effects that other parts of the class share. It refuses entry in several player states,
' and on exit it picks a stop animation from the speed the player had before the toggle. A hard
' stop fills the stopAnim fields, which updateStopAnim then reads on each call to pace the clip,
' emit skid particles and push the player forward. jackVehicle leaves the mode first, then blocks
' with Wait loops while it attaches the player beside a seat, ejects the occupants and seats the
' player as driver.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms
Imports NAudio.Wave


Partial Public Class TFlash : Inherits Script

    ''' <summary>
    ''' Only reset to zero here, on every toggle.
    ''' </summary>
    Private swimSpinAcc As Double

    ''' <summary>
    ''' toggleMode picks the foot skid when more than 1000 ms have passed since this time, otherwise
    ''' the landing roll.
    ''' </summary>
    Private lastAirTime As DateTime
    ''' <summary>
    ''' Compared on each toggle to detect a second toggle within 1000 ms.
    ''' </summary>
    Private lastToggleTime As DateTime
    ''' <summary>
    ''' While set, toggleMode refuses to turn the mode on.
    ''' </summary>
    Private suitLocked As Boolean
    ''' <summary>
    ''' Written when the mode is turned off.
    ''' </summary>
    Private lastStopTime As DateTime
    Private toggleOffTime As DateTime
    Private toggledOff As Boolean

    ''' <summary>
    ''' Stop-animation state filled by toggleMode on a hard stop and consumed by updateStopAnim.
    ''' stopAnimSkidTime is an animation phase, while the two Short durations are milliseconds
    ''' measured from stopAnimStart.
    ''' </summary>
    Private stopAnimActive As Boolean
    Private stopAnimStart As DateTime
    Private stopAnimSkidTime As Double
    Private stopAnimSpeedEarly As Double
    Private stopAnimSpeedLate As Double
    Private stopAnimSkidSpeed As Double
    Private stopAnimDuration As Short
    Private stopAnimSkidDuration As Short
    Private stopAnimFirstSkid As Boolean
    Private stopAnimBone As Bone

    ''' <summary>
    ''' Holds the previous isRunStopPlaying result, so enableControls runs only when it changes from
    ''' true to false.
    ''' </summary>
    Private controlsDisabled As Boolean
    ''' <summary>
    ''' Both flags are set on every toggleMode call, including calls that then refuse to enter the
    ''' mode.
    ''' </summary>
    Private pendingReset As Boolean
    Private pendingEffectReset As Boolean
    ''' <summary>
    ''' A Z value below -300 * speedAmountCoef forces a hard stop on exit. It is zeroed after each
    ''' exit.
    ''' </summary>
    Private peakVelocity As Vector3

    Private jackAnimDict As String
    ''' <summary>
    ''' Copied into jackAnimDict at the start of every jack.
    ''' </summary>
    Private jackAnimDictDefault As String = "veh@truck@mixer@ds@enter_exit"

    'stuck ped unstucking
    Private Shared stuckPeds As List(Of Ped)

    Private Shared camShaking As Boolean
    Private Shared bSprintPressed As Boolean

    ''' <summary>
    ''' Expects to be called repeatedly. Control locking follows isRunStopPlaying on every call, but
    ''' the skid logic only runs while stopAnimActive is set.
    ''' </summary>
    Private Sub updateStopAnim()
        Dim disable As Boolean = isRunStopPlaying()

        If controlsDisabled AndAlso Not disable Then
            enableControls()
        End If

        controlsDisabled = disable

        If disable Then
            disableControls()
        End If

        If stopAnimActive Then
            ' Leaving the ground cancels the stop at once, with no velocity reset.
            If THelper.isEntInAir(Game.Player.Character, 1) Then
                stopAnimActive = False
                THelper.anim_stopPedAnim(stopAnimDict, stopAnimName, 2)
                Return
            End If

            ' Nothing is sampled until more than 100 ms have passed since the last animation play
            ' call.
            If THelper.timeSinceLastAnimPlay() > 100 Then
                ' The stop ends when the clip is gone or stopAnimDuration ms have passed,
                ' whichever comes first (1000 ms for the foot skid, 2000 ms for the roll).
                stopAnimActive = THelper.anim_isPlayingPedAnim(stopAnimDict, stopAnimName, 1) AndAlso Now.Subtract(stopAnimStart).TotalMilliseconds < stopAnimDuration

                Dim animTime As Double = THelper.anim_getAnimTime(stopAnimDict, stopAnimName)
                Dim elapsed As Double = Now.Subtract(stopAnimStart).TotalMilliseconds

                ' Three speeds are used. Past the skid phase and inside the skid window the clip
                ' plays at the skid speed. Past the skid phase after the window it plays late
                ' speed, and before the phase it plays early speed. Example for the foot skid
                ' (phase 0.0749, window 500 ms): phase 0.1 at 300 ms gives 0.1, and at 600 ms
                ' gives 1.2.
                If animTime > stopAnimSkidTime AndAlso elapsed < stopAnimSkidDuration Then
                    THelper.anim_setAnimSpeed(stopAnimDict, stopAnimName, stopAnimSkidSpeed)

                    THelper.ptfx_triggerOnPedBone(Game.Player.Character, stopAnimBone, "scr_carsteal4_tyre_spiked", "scr_carsteal3",
                                                  New Vector3(0, 0, 0), New Vector3(0, 0, 0), 0.5)

                    ' Applies a random alpha from 0 to 0.5 to the skid particle.
                    Native.Function.Call(Hash.SET_PARTICLE_FX_NON_LOOPED_ALPHA, rnd.NextDouble() * 0.5)

                    ' Runs on the first skid frame only. It plays the skid sound once, snaps the
                    ' clip to the skid phase and nearly freezes it at 0.001, overriding the skid
                    ' speed set above for that frame.
                    If stopAnimFirstSkid Then
                        stopAnimFirstSkid = False
                        THelper.playSoundFromEntity(-1, "FBI_HEIST_SETUP_1_Car_Park_Skid_CR", Game.Player.Character, "")
                        THelper.anim_setAnimTime(stopAnimDict, stopAnimName, stopAnimSkidTime)
                        THelper.anim_setAnimSpeed(stopAnimDict, stopAnimName, 0.001)
                    End If
                ElseIf animTime > stopAnimSkidTime Then
                    THelper.anim_setAnimSpeed(stopAnimDict, stopAnimName, stopAnimSpeedLate)
                Else
                    THelper.anim_setAnimSpeed(stopAnimDict, stopAnimName, stopAnimSpeedEarly)
                End If

                If elapsed < stopAnimSkidDuration Then
                    ' Keeps the player sliding at 20 units along their facing for the whole skid
                    ' window.
                    Game.Player.Character.Velocity = THelper.RotationToDirection(Game.Player.Character.Rotation) * 20
                End If

                If Not stopAnimActive Then
                    ' Ending the stop also kills the forward push.
                    THelper.anim_stopPedAnim(stopAnimDict, stopAnimName, 2)
                    Game.Player.Character.Velocity = Vector3.Zero
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every call clears the shared effect state first, even when the mode then refuses to turn on.
    ''' </summary>
    Private Sub toggleMode()
        ' Never assigned, so it serves as a zero offset and a zero rotation for the splash
        ' particle.
        Dim noOffset As Vector3

        bRunMode = Not bRunMode

        ' Toggling again within 1000 ms halves the mode speed and drops the boost. bSprintPressed is
        ' checked after this, so it overrides that penalty with full values.
        If Now.Subtract(lastToggleTime).TotalMilliseconds < 1000 Then
            vMaxRamp = 0.5
            speedRamp = 0
        End If

        ' This check comes after the quick-toggle check, so holding sprint always restores full
        ' ramp values.
        If bSprintPressed Then
            vMaxRamp = 1
            speedRamp = 1
        End If

        lastToggleTime = Now

        ' Captured before the animations and effects are reset, so the exit-speed checks below see
        ' the motion from before the toggle.
        Dim startVelocity As Vector3 = Game.Player.Character.Velocity

        stopRunAnims()

        pendingReset = True
        pendingEffectReset = True
        bBoomArmed = True
        bTurboBoomArmed = True

        If Not bWindLoopStopped Then
            THelper.stopSound(windLoopSound)
            bWindLoopStopped = True
        End If

        If Not bSprintLoopStopped Then
            THelper.stopSound(sprintLoopSound)
            bSprintLoopStopped = True
        End If

        hitPeds.Clear()
        THelper.meleeAttacksVictims.Clear()

        stopWooshSound()

        Game.Player.Character.ResetAlpha()
        swimSpinAcc = 0

        GameplayCamera.StopShaking()
        camShaking = False

        Native.Function.Call(Hash._STOP_ALL_SCREEN_EFFECTS)

        If bJumpSoundPlaying Then
            bJumpSoundPlaying = False
            THelper.stopSound(mJumpSoundId)
        End If

        stopAllRays()

        ' A refused entry sets the flag back and returns before DestroySpecialCamera and the exit
        ' branch run.
        If bRunMode Then
            If Not bEnabled OrElse suitLocked OrElse currentSuit Is Nothing Then
                bRunMode = False
                Return
            End If

            If Game.Player.Character.IsRagdoll OrElse Not Game.Player.Character.IsAlive OrElse Not Game.Player.CanControlCharacter OrElse THelper.Exists(playerVehicle) Then
                bRunMode = False
                Return
            End If

            ' Example: airborne 5 m above ground, not on a wall and not in water, means the mode
            ' is refused.
            If THelper.isEntInAir(Game.Player.Character) AndAlso Game.Player.Character.Position.Z - THelper.getGroundPos(Game.Player.Character.Position).Z > 3 AndAlso Not bOnWall AndAlso Not Game.Player.Character.IsInWater Then
                bRunMode = False
                Return
            End If
        End If

        DestroySpecialCamera()

        stopAnimActive = False

        If Not bRunMode Then
            toggledOff = True
            toggleOffTime = Now

            ' Restores the normal sprint multiplier, time scale and a max speed of 80.
            Native.Function.Call(Hash.SET_RUN_SPRINT_MULTIPLIER_FOR_PLAYER, Game.Player, 1.0)
            Game.TimeScale = 1
            Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, Game.Player.Character, 80.0)

            If currentRunAnim <> "" Then
                THelper.anim_stopPedAnim(animRun.dict, currentRunAnim, 50)
            End If

            lastStopTime = Now

            stopWooshSound()

            If THelper.isEntOverWater(Game.Player.Character, 2) OrElse Game.Player.Character.IsInWater Then
                Game.Player.Character.Velocity = Vector3.Zero
            End If

            ' With speedAmountCoef at 1, an exit speed of 600 or a peak fall below -300 gives a
            ' hard stop, 150 gives a run stop, and 50 gives a walk stop.
            If startVelocity.Length() > 500 * speedAmountCoef OrElse peakVelocity.Z < -300 * speedAmountCoef Then
                ' Over or in water there is no stop animation, only a splash particle.
                stopAnimActive = Not (THelper.isEntOverWater(Game.Player.Character, -1) OrElse Game.Player.Character.IsInWater)
                stopAnimStart = Now

                If Not stopAnimActive Then
                    THelper.ptfx_triggerOnEntity(Game.Player.Character, "scr_ojdg4_water_exp", "scr_oddjobtraffickingair", noOffset, noOffset, 1)
                Else
                    ' Chooses a foot skid on a random side when the player has been grounded for
                    ' more than 1000 ms, otherwise the skydive landing roll with longer timings.
                    If Now.Subtract(lastAirTime).TotalMilliseconds > 1000 Then
                        If rnd.NextDouble() < 0.5 Then
                            stopAnimName = "rstop_l"
                            stopAnimBone = Bone.SKEL_L_Foot
                        Else
                            stopAnimName = "rstop_r"
                            stopAnimBone = Bone.SKEL_R_Foot
                        End If

                        stopAnimDict = animMoveGeneric.dict
                        stopAnimSkidTime = 0.0749
                        stopAnimSpeedLate = 1.2
                        stopAnimSpeedEarly = 2
                        stopAnimSkidSpeed = 0.1
                        stopAnimDuration = 1000
                        stopAnimSkidDuration = 500
                    Else
                        stopAnimName = "land_roll"
                        stopAnimDict = animSkydive.dict
                        stopAnimSkidTime = 0.2715
                        stopAnimSpeedLate = 1.2
                        stopAnimSpeedEarly = 2
                        stopAnimSkidSpeed = 0.01
                        stopAnimDuration = 2000
                        stopAnimSkidDuration = 1000
                        stopAnimBone = Bone.SKEL_L_Foot
                    End If

                    THelper.anim_playPedAnim(stopAnimDict, stopAnimName, 50, THelper.animFlags.unk2_air, False)
                    ' Launches the player forward at 100 units so the stop plays as a slide.
                    Game.Player.Character.Velocity = THelper.RotationToDirection(Game.Player.Character.Rotation) * 100
                End If

                ' Only set when not over water, so a skid over water keeps whatever value this
                ' flag had before.
                If Not THelper.isEntOverWater(Game.Player.Character, -1) Then
                    stopAnimFirstSkid = True
                End If
            Else
                If startVelocity.Length() > 100 * speedAmountCoef Then
                    Game.Player.Character.Velocity = Vector3.Zero

                    If rnd.NextDouble() < 0.5 Then
                        THelper.anim_playPedAnim(animMoveGeneric.dict, "rstop_l", 20, THelper.animFlags.unk3, False)
                    Else
                        THelper.anim_playPedAnim(animMoveGeneric.dict, "rstop_r", 20, THelper.animFlags.unk3, False)
                    End If
                Else
                    Game.Player.Character.Velocity = Vector3.Zero

                    If rnd.NextDouble() < 0.5 Then
                        THelper.anim_playPedAnim(animMoveGeneric.dict, "wstop_l_0", 8, THelper.animFlags.unk3, False)
                    Else
                        THelper.anim_playPedAnim(animMoveGeneric.dict, "wstop_r_0", 8, THelper.animFlags.unk3, False)
                    End If

                    ' The walk stop is the only exit case that re-enables controls here. The other
                    ' cases leave that to updateStopAnim.
                    enableControls()
                End If
            End If

            peakVelocity = Vector3.Zero
        Else
            ' The entry branch stops any fire on the player, plays the skid sound when sprint is
            ' held, and sets a particle alpha from 0 to 0.25.
            Game.Player.Character.Task.ClearAllImmediately()

            Native.Function.Call(Hash.STOP_ENTITY_FIRE, Game.Player.Character)

            If bSprintPressed Then
                THelper.playSoundFromEntity(-1, "FBI_HEIST_SETUP_1_Car_Park_Skid_CR", Game.Player.Character, "")
            End If

            Native.Function.Call(Hash.SET_PARTICLE_FX_NON_LOOPED_ALPHA, rnd.NextDouble() * 0.25)
        End If
    End Sub

    ''' <summary>
    ''' Blocks the script with Wait calls until the player is seated. Any exception falls through to
    ''' a final attempt to seat the player as driver.
    ''' </summary>
    Private Sub jackVehicle(ByVal veh As Vehicle, ByVal driverSide As Boolean)
        Dim attachRot As Vector3
        Dim victim As Ped
        Dim seatPos As Vector3
        Dim playerOffset As Vector3
        Dim attachOffset As Vector3
        Dim playerPos As Vector3
        Dim heightDiff As Double
        Dim heightStep As Double

        Try
            If THelper.Exists(veh) Then
                ' Leaving the mode runs the normal exit stop logic before the jack begins.
                If bRunMode Then
                    toggleMode()
                End If

                disableControls()

                Game.Player.Character.Task.ClearAllImmediately()

                victim = Nothing

                If driverSide Then
                    victim = veh.GetPedOnSeat(VehicleSeat.Driver)
                Else
                    victim = veh.GetPedOnSeat(VehicleSeat.Passenger)
                End If

                seatPos = Vector3.Zero

                ' Resolves the seat position through a fallback chain: the side seat bone, then
                ' "seat_f", then the driver seat bone, then the vehicle origin. Vector3.Zero
                ' counts as not found.
                If driverSide Then
                    seatPos = THelper.getEntityBoneCoord(veh, THelper.getEntityBoneIndexByName(veh, "seat_dside_f"))
                Else
                    seatPos = THelper.getEntityBoneCoord(veh, THelper.getEntityBoneIndexByName(veh, "seat_pside_f"))
                End If

                If seatPos = Vector3.Zero Then
                    seatPos = THelper.getEntityBoneCoord(veh, THelper.getEntityBoneIndexByName(veh, "seat_f"))
                End If

                If seatPos = Vector3.Zero Then
                    seatPos = THelper.getEntityBoneCoord(veh, THelper.getEntityBoneIndexByName(veh, "seat_dside_f"))
                End If

                If seatPos = Vector3.Zero Then
                    seatPos = veh.Position
                End If

                ' Converts the seat position into vehicle-local coordinates so the attach offset
                ' moves with the vehicle.
                attachOffset = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, veh, seatPos.X, seatPos.Y, seatPos.Z)

                playerPos = Game.Player.Character.Position
                playerOffset = Native.Function.Call(Of Vector3)(Hash.GET_OFFSET_FROM_ENTITY_GIVEN_WORLD_COORDS, veh, playerPos.X, playerPos.Y, playerPos.Z)

                heightDiff = playerOffset.Z - attachOffset.Z
                heightStep = heightDiff * 0.02

                playerOffset.X = attachOffset.X
                playerOffset.Y = attachOffset.Y
                playerOffset.Z = CSng(playerOffset.Z - 0.5)

                ' Shifts the attach point 0.7 along local X (minus for the driver side, plus for
                ' the passenger side), 0.05 back along Y and 0.3 up. The passenger side is also
                ' turned 90 degrees about Z.
                If driverSide Then
                    attachOffset.X = CSng(attachOffset.X - 0.7)
                Else
                    attachOffset.X = CSng(attachOffset.X + 0.7)
                End If

                attachOffset.Y = CSng(attachOffset.Y - 0.05)
                attachOffset.Z = CSng(attachOffset.Z + 0.3)

                attachRot = Vector3.Zero

                If Not driverSide Then
                    attachRot = New Vector3(0, 0, 90)
                End If

                If driverSide Then
                    ' Door index 0 is opened for the driver side and 1 for the passenger side.
                    Native.Function.Call(Hash.SET_VEHICLE_DOOR_OPEN, veh, 0, 0, 0)
                Else
                    Native.Function.Call(Hash.SET_VEHICLE_DOOR_OPEN, veh, 1, 0, 0)
                End If

                THelper.attachEntToEnt(Game.Player.Character, veh, 0, 0, attachOffset, attachRot, False, False, False, False, True)

                jackAnimDict = jackAnimDictDefault

                ' Applied after the first attach, so the 0.2 drop for tall vehicles only affects
                ' the re-attaches in the second loop.
                If veh.Model.GetDimensions().Z > 2 Then
                    attachOffset.Z = CSng(attachOffset.Z - 0.2)
                End If

                THelper.anim_playPedAnimSecure(Game.Player.Character, jackAnimDict, jackAnimName, 8, THelper.animFlags.unk2_air, True)

                Wait(50)

                veh.SmashWindow(VehicleWindow.FrontLeftWindow)

                ' With no occupant, the clip jumps straight to phase 0.45.
                If Not THelper.Exists(victim) Then
                    THelper.anim_setAnimTime(Game.Player.Character, jackAnimDict, jackAnimName, 0.45)
                End If

                ' Plays the clip at double speed until phase 0.2, disabling controls again on each
                ' tick.
                While THelper.anim_isPlayingPedAnim(Game.Player.Character, jackAnimDict, jackAnimName, 0.2)
                    Wait(10)
                    THelper.anim_setAnimSpeed(Game.Player.Character, jackAnimDict, jackAnimName, 2)
                    disableControls()
                End While

                ' Aircraft occupants are cleared at once, while others are tasked to leave with
                ' flag 4096. Both are then ragdolled for 3000 ms.
                If THelper.Exists(victim) Then
                    victim.Task.ClearAll()
                    victim.Task.ClearSecondary()
                    victim.AlwaysKeepTask = False
                    victim.AlwaysKeepTask = True

                    If veh.Model.IsHelicopter OrElse veh.Model.IsPlane Then
                        victim.Task.ClearAllImmediately()
                    Else
                        Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, victim, veh, 4096)
                    End If

                    victim.CanRagdoll = True

                    If victim.Health < 0 Then
                        victim.Task.ClearAllImmediately()
                    End If

                    Native.Function.Call(Hash.SET_PED_TO_RAGDOLL, victim, 3000, 3000, 0, 0, 0)
                End If

                ' The driver seat is checked again, so a passenger-side jack also ejects the
                ' driver.
                victim = veh.GetPedOnSeat(VehicleSeat.Driver)

                If THelper.Exists(victim) Then
                    victim.Task.ClearAll()
                    victim.Task.ClearSecondary()
                    victim.AlwaysKeepTask = False
                    victim.AlwaysKeepTask = True

                    If veh.Model.IsHelicopter OrElse veh.Model.IsPlane Then
                        victim.Task.ClearAllImmediately()
                    Else
                        Native.Function.Call(Hash.TASK_LEAVE_VEHICLE, victim, veh, 4096)
                    End If

                    victim.CanRagdoll = True

                    If victim.Health < 0 Then
                        victim.Task.ClearAllImmediately()
                    End If

                    Native.Function.Call(Hash.SET_PED_TO_RAGDOLL, victim, 3000, 3000, 0, 0, 0)
                End If

                ' Slides the player 0.01 along local X per tick at 1.5x speed until phase 0.65.
                While THelper.anim_isPlayingPedAnim(Game.Player.Character, jackAnimDict, jackAnimName, 0.65)
                    Wait(10)
                    attachOffset.X = CSng(attachOffset.X + 0.01)
                    THelper.attachEntToEnt(Game.Player.Character, veh, 0, 0, attachOffset, attachRot, False, False, False, False, True)
                    THelper.anim_setAnimSpeed(Game.Player.Character, jackAnimDict, jackAnimName, 1.5)
                    disableControls()
                End While

                enableControls()

                ' Seats the player as driver (-1) twice, 200 ms apart. Between the two calls, a
                ' victim still in the vehicle is cleared and ragdolled for 2000 ms.
                Native.Function.Call(Hash.SET_PED_INTO_VEHICLE, Game.Player.Character, veh, -1)

                Wait(200)

                If THelper.Exists(victim) Then
                    If victim.CurrentVehicle = veh Then
                        victim.Task.ClearAllImmediately()
                        THelper.setPedToRagdoll(victim, 2000, 2000, 0, True, True, False)
                    End If
                End If

                Native.Function.Call(Hash.SET_PED_INTO_VEHICLE, Game.Player.Character, veh, -1)

                veh = Nothing
            End If
        Catch ex As Exception
            ' If this attempt also fails, the error is ignored.
            Try
                Native.Function.Call(Hash.SET_PED_INTO_VEHICLE, Game.Player.Character, veh, -1)
            Catch
            End Try
        End Try
    End Sub

End Class
