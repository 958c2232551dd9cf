' Drives a superhero-speed game script: the class keeps the player's speed mode, jump, trick,
' melee, effect, sound and camera state in fields, and per-tick routines read and update that
' shared state. Animation dictionaries and particle assets are loaded by name before use. The
' scripted follow camera is created, smoothed toward the player and destroyed again depending on
' speed mode and view mode, and the menu is reopened when a shared settings file asks for it. A
' trick run starts with startTrick and is undone by endTrick, which restores position, collision,
' camera, time scale, sounds and effects. Shared fields and shared routines hold state that every
' instance of the class reads and writes together.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Windows.Forms
Imports THelper

Partial Public Class TFlash
    Inherits Script

    ''' <summary>
    ''' Each animation field is filled by loadAnimations through THelper.checkAnimSetLoaded, and
    ''' later code reads its dict member when playing, stopping or speeding up clips.
    ''' </summary>
    Dim animRun As TAnimDict
    Dim animMoveGeneric As TAnimDict
    Dim animProjectile As TAnimDict
    Dim animMeleeFpsB As TAnimDict
    Dim animDeadFall As TAnimDict
    Dim animMeleeFps As TAnimDict
    Dim animKnife As TAnimDict
    Dim animSkydive As TAnimDict
    Dim bFirstRun As Boolean = True
    Dim bSpecialMoveFinished As Boolean = False
    Dim bScriptLoaded As Boolean
    ''' <summary>
    ''' Defaults to 0.5; jumpFreeFallTick forces both this and speedRamp to 1 on every free-fall
    ''' tick.
    ''' </summary>
    Dim vMaxRamp As Double = 0.5
    ''' <summary>
    ''' Scripted follow camera owned by UpdateMainCamera; Nothing means the game camera is
    ''' rendering, and DestroySpecialCamera puts it back to Nothing.
    ''' </summary>
    Dim mCam As Camera
    Dim walkModeKey As Keys
    Dim walkModeModifier As Keys
    Dim Ini As CustomIniFile
    Dim menusIni As CustomIniFile
    Dim tickStep As Short
    Dim currentRunAnim As String

    Public mMenu As TMenu
    Public mAttackMode As TMenu

    Shared dataFolder As String
    Dim mySaveFile As String
    Dim myAmmoFile As String
    Dim mySaveText As String

    ''' <summary>
    ''' Shared tick count that updateWooshSound tests with Mod 200 to space out prop creation
    ''' attempts.
    ''' </summary>
    Shared tickCounter As Short
    ''' <summary>
    ''' Throttle stamp for menuDisplayTick; starting at Now in the constructor means the first
    ''' settings check happens about one second after construction.
    ''' </summary>
    Dim mControlsTick As Date

    ' working with time
    Dim TimeSpecialMoveEnded As Date
    Dim TimeCombo As Date
    Dim TimePlayerDeath_Delay As Date
    Dim TimeDisplayMiniGame As Date
    Dim timeStartedAnim As Date

    Dim mPedList As List(Of Integer)
    ''' <summary>
    ''' Camera offset in the player's local frame, eased toward a target each tick rather than
    ''' jumping to it.
    ''' </summary>
    Dim mainCamPos As Vector3

    Shared timeJumpStarted As Date
    Dim timeDPressed As Double = 0
    Dim turboPassCount As Double = 0
    Dim bPedsTracked As Boolean = False
    Dim TimeStartedStealth As Date
    Shared timeSlowedStart As Date
    Dim mSlowFactor As Double = 0.1
    Dim mSelectedIndex As Integer = -1
    Dim mStoredSpeed As Double = 0
    Dim mStoredDistance As Double = 0
    Dim mAnimNames As New List(Of String)
    Dim mAnimDicts As New List(Of String)
    Dim timeListChecked As Date
    Dim mListCheckInterval As Short = 1000
    Dim mSoundNames As New List(Of String)
    Dim timeNoFire As Date
    Dim timeNoExplosion As Date
    Dim windLoopSound As Integer = -1
    Dim sprintLoopSound As Integer = -1
    Dim bWindLoopStopped As Boolean = True
    Dim bSprintLoopStopped As Boolean = True

    ' object arrays
    Dim mRayList As New List(Of Integer)
    ''' <summary>
    ''' Single particle handles use -1 for none; stopAllRays stops each one that is set and writes
    ''' -1 back, so a repeated call does not stop it twice.
    ''' </summary>
    Dim waterTrailFx As Integer = -1
    Dim mVomitRay As Integer = -1
    Dim mDrawLineRay As Integer = -1
    Dim mDrawLine As Boolean = False
    Private Const speedLow As Double = 1500
    Private Const speedMed As Double = 5000
    Private Const speedHigh As Double = 15000
    Dim jumpHeight As Double = 0
    Dim bJumpStarted As Boolean = False
    ''' <summary>
    ''' Velocity written to the player on every free-fall tick; its Z is lowered afterwards, so each
    ''' change takes effect on the following tick.
    ''' </summary>
    Dim jumpDirection As Vector3
    Dim canSwitchDirections As Boolean = True
    ''' <summary>
    ''' Free-fall start stamp; 500 ms after it, jumpFreeFallTick allows direction switching even
    ''' with jump held.
    ''' </summary>
    Dim timeFreeFallingSet As Date
    Dim mJumpSoundId As Integer = -1
    Dim bJumpSoundPlaying As Boolean = False
    Dim timeJumpDirChanged As Date
    Dim mJumpRay As Integer = -1
    Shared trickTargetPos As Vector3
    Dim timeTrickStarted As Date
    Dim trickSpeed As Double
    Dim trickCam As Camera = Nothing
    ''' <summary>
    ''' startTrick resets this to 1.
    ''' </summary>
    Dim trickProgress As Double = 1
    Dim windSoundId As Integer = -1
    ''' <summary>
    ''' Hidden, frozen prop that startTrick uses to fix the trick target point in the world;
    ''' endTrick parks and deletes it.
    ''' </summary>
    Dim trickTargetProp As Prop = Nothing
    Dim trickSpinAngle As Double = 0
    ''' <summary>
    ''' Player position when the trick began; endTrick teleports the player back here.
    ''' </summary>
    Dim trickStartPos As Vector3
    Dim trickSpinSpeed As Double = 1
    ''' <summary>
    ''' endTrick stops every particle handle in this list.
    ''' </summary>
    Dim trickRayList As New List(Of Integer)
    Dim bTrickCollision As Boolean = True
    Dim targetEntity As Entity = Nothing
    Dim mAttackType As TAttackType = TAttackType.super_melee
    Dim superPunches As New List(Of TSuperPunch)
    Dim superPunchQueue As New List(Of TSuperPunch)
    Dim mMeleeAttacks As New List(Of THelper.TMeleeAttack)
    Shared currentMeleeAttack As THelper.TMeleeAttack
    Dim fireTrapRay As Integer = -1
    Dim fireTrapTimeToDelete As Date
    Dim bStealthActive As Boolean = False
    Dim timeAttackKeyUp As Date
    Dim bAttackKeyHeld As Boolean = False
    Dim menuMouseAccum As Integer = 0
    Dim disarmPed As Ped = Nothing
    Dim bCrouching As Boolean = False
    Dim bFrontRollQuicker As Boolean = False
    Dim raceDisplayed As Boolean = False
    Dim disarmKey As Keys = Keys.R
    Dim minHoldTime As Integer = 500
    Dim maxHoldTime As Integer = 500
    Dim bButtonDir As Boolean = True
    Dim oldSpeed As Double = 0
    Dim prevVehicleDriver As Ped = Nothing
    Dim bWasInVehicle As Boolean = False
    Dim bFallStarted As Boolean = False
    Dim bCanFall As Boolean = True
    Dim executionFor As String = ""
    Dim bExecuting As Boolean = False
    Dim timeExecutionStarted As Date
    Dim cam_wall_current As Integer = -1
    Dim cam_wall_initial As Integer = -1
    Dim cam_wall_finish As Integer = -1
    Dim flyingtime As Date
    Dim bFlying As Boolean = False
    Dim bWallRunning As Boolean = False
    Dim wallSpeedMultiply As Double = 1
    Dim lightningTrail As New List(Of Vector3)
    Dim bTimeFrozen As Boolean = False
    Dim lightningVictims As New List(Of Entity)
    Dim timeFrozenStarted As Date
    Dim bEggHasHit As Boolean = False
    Dim mSpeedFactor As Double = 1
    Dim speedRamp As Double = 0
    Dim timeRunModeOn As Date
    Dim timeLeftVehicle As Date
    Dim timeEnteredVehicle As Date
    Shared timeLastHit As Date
    Shared timeLastPedHit As Date
    Dim wallDirection As Vector3
    Dim timeLastWallContact As Date
    Dim wallHitPos As Vector3
    Dim bWasOnWall As Boolean = False
    Shared timeLastStep As Date
    Dim bScreenEffectOn As Boolean = False
    Dim bCanJump As Boolean = True
    Dim resetFullAttack As Boolean = False
    Dim disableCollision As Boolean = False
    Dim superPunchKey As Keys = Keys.D1
    Dim tornadoKey As Keys = Keys.D2
    Dim heartAttackKey As Keys = Keys.D3
    Dim thrownLightningKey As Keys = Keys.D4
    Shared wooshPropModel As Model
    Dim targetPropModel As Model
    Dim mSuits As TSuitClass
    Dim currentSuit As TSuitClass.TSuit = Nothing
    Dim bSuitChanged As Boolean = False
    Dim attackModeMenuKey As Keys = Keys.E
    Dim lastTargetPos As Vector3
    Dim maxRange As Double = 200
    Dim eggProp As Prop = Nothing
    Dim eggsShellcolor As Integer
    Dim timeEggThrown As Date
    Dim scaleformReloadList As New List(Of String)
    Dim offSoundFile As String = ".\scripts\Quantum Break files\off.mp3"
    Dim timeSoundPlayed As Date
    Dim bSoundPlaying As Boolean = False
    Dim prevRacingTime As Date
    Dim bRacing As Boolean = False
    Dim bRaceFinished As Boolean = False
    Dim timeRaceStarted As Date
    Dim stopAnimName As String = "rstop_l"
    Dim stopAnimDict As String
    Dim animPhaseA As Double = 0.0749
    Dim animSpeedA As Double = 2
    Dim animSpeedB As Double = 1.2
    Dim animBlend As Double = 0.1
    Dim animDurationA As Short = 1000
    Dim animDurationB As Short = 500
    Dim bAnimPlayed As Boolean = False
    Dim targetBone As Bone
    Dim bEnteringVehicle As Boolean = False
    Dim bExitingVehicle As Boolean = False
    Dim bJackingVehicle As Boolean = False
    Dim bVehicleJacked As Boolean = False
    Dim vehicleEntryPos As Vector3
    Dim vehicleAnimName As String = ""
    Dim vehicleExitDict As String = "veh@truck@mixer@ds@enter_exit"
    Dim jackAnimName As String = "jack_dead_perp"
    Dim hijackKey As Keys = Keys.F
    Dim hijackTarget As Vehicle = Nothing
    Dim wantedBuildUp As Double = 0
    Dim bSmashVehWindows As Boolean = True
    Dim smashedEntities As New List(Of Entity)

    Shared storedPeds As New List(Of Ped)
    Shared groundPunchHold As TSuperPunch = Nothing
    Shared bTimeSlowed As Boolean = False
    Shared wooshSoundId As Integer = -1
    ''' <summary>
    ''' Hidden prop that carries the woosh sound; it is reused rather than deleted, and
    ''' stopWooshSound parks it below the map.
    ''' </summary>
    Shared wooshProp As Prop = Nothing
    ''' <summary>
    ''' Latch: False while the woosh sound is playing, so updateWooshSound starts it only once until
    ''' stopWooshSound resets it.
    ''' </summary>
    Shared bWooshCanPlay As Boolean = True
    Shared bWooshAttached As Boolean = True
    ''' <summary>
    ''' Shared so the shared updateWooshSound can shorten the sound distance during a trick.
    ''' </summary>
    Shared bTrickActive As Boolean = False
    Shared trickRadiusFactor As Double = 1
    ''' <summary>
    ''' Trick after-images; endTrick finishes each one and then empties the list.
    ''' </summary>
    Shared tornadoVictims As New List(Of TTornadoVictim)
    Shared mRayMode As TRayMode = TRayMode.full
    Shared bDisableSmallRayFX As Boolean = False
    Shared punchHitHandles As New List(Of Integer)
    ''' <summary>
    ''' Super punches ticked once per frame by doAllMeleeAttacksTick.
    ''' </summary>
    Shared tickedSuperPunches As New List(Of TSuperPunch)
    Shared bAimPressed As Boolean = False
    Shared bMoveForward As Boolean = False
    Shared bMoveRight As Boolean = False
    Shared bMoveLeft As Boolean = False
    Shared bVortexActive As Boolean = False
    Shared trackedPeds As New List(Of TTrackedPed)
    Shared handRayLength As Double = 1
    Shared hitPeds As New List(Of Ped)
    Shared speedAmountCoef As Double = 1
    Shared bOnWall As Boolean = False
    ''' <summary>
    ''' Point 1000 units straight below the world origin.
    ''' </summary>
    Shared groundTarget As Vector3 = Vector3.WorldDown * 1000.0F
    Shared mSpeedMode As TSpeedMode = TSpeedMode.low
    Shared rayColorR As Integer = 255
    Shared rayColorG As Integer = 100
    Shared rayColorB As Integer = 50
    ''' <summary>
    ''' stopAllRays calls stopRay on each trail, but the list itself is kept.
    ''' </summary>
    Shared boneTrails As New List(Of TBoneTrail)
    Shared playerVehicle As Vehicle = Nothing
    ''' <summary>
    ''' Read by jumpFreeFallTick, where 0.2, 0.1 and 0.0 are mapped to fall-speed multipliers 1, 2
    ''' and 10.
    ''' </summary>
    Shared timeScaleDesired As Double = 0.1

    ''' <summary>
    ''' Registers seven dictionaries by name; animMeleeFps and animMeleeFpsB are both given the same
    ''' dictionary name.
    ''' </summary>
    Private Sub loadAnimations()
        THelper.checkAnimSetLoaded(animMoveGeneric, "move_m@generic")
        THelper.checkAnimSetLoaded(animMeleeFps, "melee@unarmed@streamed_core_fps")
        THelper.checkAnimSetLoaded(animMeleeFpsB, "melee@unarmed@streamed_core_fps")
        THelper.checkAnimSetLoaded(animProjectile, "weapons@projectile@")
        THelper.checkAnimSetLoaded(animDeadFall, "dead@fall")
        THelper.checkAnimSetLoaded(animKnife, "melee@knife@streamed_core")
        THelper.checkAnimSetLoaded(animSkydive, "skydive@parachute@")
    End Sub

    ''' <summary>
    ''' Requests each particle asset by name so later effect calls can use them.
    ''' </summary>
    Private Sub loadptfx()
        THelper.ptfx_requestAsset("scr_armenian1")
        THelper.ptfx_requestAsset("scr_minigametennis")
        THelper.ptfx_requestAsset("scr_fbi5a")
        THelper.ptfx_requestAsset("scr_trevor2")
        THelper.ptfx_requestAsset("scr_solomon3")
        THelper.ptfx_requestAsset("scr_fbi3")
        THelper.ptfx_requestAsset("scr_carsteal3")
        THelper.ptfx_requestAsset("scr_oddjobtraffickingair")
        THelper.ptfx_requestAsset("scr_finale2")
        THelper.ptfx_requestAsset("scr_family1")
        THelper.ptfx_requestAsset("scr_reconstructionaccident")
        THelper.ptfx_requestAsset("scr_rcextreme2")
        THelper.ptfx_requestAsset("scr_agencyheistb")
    End Sub

    ''' <summary>
    ''' Sets file names, the shared data folder, the walk-mode key pair N with left Control and the
    ''' tick step, and clears camera and animation state. dataFolder is shared, so every new
    ''' instance writes it again.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        myAmmoFile = "The Flash v1.0.4 by PelriRia"
        mySaveFile = "TFlash"
        mySaveText = "xxxxxxxxxx"
        dataFolder = ".\scripts\The Flash Files\"
        mControlsTick = Now
        walkModeKey = Keys.N
        walkModeModifier = Keys.LControlKey
        tickStep = 5
        bFirstRun = True
        tickCounter = 0
        currentRunAnim = ""
        animMoveGeneric = Nothing
        mCam = Nothing
        bSpecialMoveFinished = False
        bScriptLoaded = False
        mPedList = New List(Of Integer)
        timeStartedAnim = Now
    End Sub


    ''' <summary>
    ''' Uses a scripted camera that trails the player only while the speed mode is above low, the
    ''' follow view mode is not 4 and isPowerBusy is False; otherwise the scripted camera
    ''' is destroyed and the game camera returns.
    ''' </summary>
    Private Sub UpdateMainCamera()
        ' The view-mode value is compared with 4 below; in that mode, in low speed mode, or while
        ' a power is busy, the scripted camera is removed.
        Dim viewMode As Integer = Native.Function.Call(Of Integer)(Hash.GET_FOLLOW_PED_CAM_VIEW_MODE)
        Dim camWantToChange As Boolean = viewMode = 4 OrElse mSpeedMode = TSpeedMode.low OrElse isPowerBusy()
        If camWantToChange Then
            DestroySpecialCamera()
        Else
            If IsNothing(mCam) Then
                ' On creation the offset is the camera's direction in the player's frame scaled by
                ' its current distance, so the new camera starts where the game camera already is;
                ' it becomes the rendering camera only on the next tick.
                mCam = World.CreateCamera(GameplayCamera.Position, GameplayCamera.Rotation, GameplayCamera.FieldOfView)
                mainCamPos = Vector3.Normalize(Game.Player.Character.GetOffsetFromWorldCoords(GameplayCamera.Position)) * GameplayCamera.Position.DistanceTo(Game.Player.Character.Position)
            Else
                ' Reassigned only when another camera has taken over, which happens for example
                ' after endTrick clears RenderingCamera.
                If World.RenderingCamera <> mCam Then
                    World.RenderingCamera = mCam
                End If
                ' Target distance shrinks as field of view grows: with a field of view of 50 it is
                ' 5 * (1 - 50/400) = 4.375 units.
                Dim appCamPos As Vector3 = Vector3.Normalize(Game.Player.Character.GetOffsetFromWorldCoords(GameplayCamera.Position)) * 5.0F * (1.0F - mCam.FieldOfView / 400.0F)
                ' Moves one tenth of the remaining gap each tick, so a 2-unit gap closes by 0.2,
                ' then 0.18, and so on, giving a smooth approach.
                mainCamPos += (appCamPos - mainCamPos) * 0.1F
                ' Re-attached each tick with the eased offset, and the rotation is copied so
                ' aiming still follows the game camera.
                mCam.AttachTo(Game.Player.Character, mainCamPos)
                mCam.Rotation = GameplayCamera.Rotation
            End If

        End If
    End Sub

    Private Sub menuDisplayTick()
        ' Runs at most once per second.
        If Now.Subtract(mControlsTick).TotalMilliseconds > 1000 Then
            mControlsTick = Now

            ' Afterdisplay
            If menusIni.settingsGetString("menu", "display", "", True) = THelper.getScriptname() Then
                menusIni.WriteINI("menu", "display", "")
                mAttackMode.closeMenu()
                mMenu.closeMenu()
                mMenu.showMenu()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Can be called on every tick; it does nothing when no scripted camera exists, and clearing
    ''' RenderingCamera hands the view back to the game.
    ''' </summary>
    Private Sub DestroySpecialCamera()
        If mCam IsNot Nothing Then
            mCam.Destroy()
            World.RenderingCamera = Nothing
            mCam = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Ticks every queued super punch first; when a held ground punch has stopped attacking it is
    ''' released and TimeCombo is stamped, and only then do the class's and the helper's melee ticks
    ''' run.
    ''' </summary>
    Private Sub doAllMeleeAttacksTick()
        Dim a As TSuperPunch
        For Each a In tickedSuperPunches
            a.tick()
        Next


        If groundPunchHold IsNot Nothing AndAlso groundPunchHold.bAttacking = False Then
            groundPunchHold = Nothing
            TimeCombo = Now
        End If
        meleeAttackTick()
        THelper.meleeAttacksTick()

    End Sub


    Private Sub fillRadialMenuList()

    End Sub

    ''' <summary>
    ''' Stops handles without clearing the list; stopAllRays clears it afterwards.
    ''' </summary>
    Private Sub stopListedRays()
        Dim o As Integer
        For Each o In mRayList
            THelper.ptfx_stop(o)
        Next
    End Sub
    ''' <summary>
    ''' Stops the listed rays, every single-handle effect and every bone trail. The trick ray list
    ''' is not touched here, and endTrick stops it separately.
    ''' </summary>
    Private Sub stopAllRays()
        stopListedRays()
        mRayList.Clear()
        If Not waterTrailFx = -1 Then
            THelper.ptfx_stop(waterTrailFx)
            waterTrailFx = -1
        End If
        If Not mVomitRay = -1 Then
            THelper.ptfx_stop(mVomitRay)
            mVomitRay = -1
        End If
        If Not mDrawLineRay = -1 Then
            THelper.ptfx_stop(mDrawLineRay)
            mDrawLineRay = -1
        End If
        If Not fireTrapRay = -1 Then
            THelper.ptfx_stop(fireTrapRay)
            fireTrapRay = -1
        End If
        Dim customCam As TBoneTrail
        For Each customCam In boneTrails
            customCam.stopRay()
        Next
    End Sub

    ''' <summary>
    ''' Runs once per free-fall tick: it applies the stored jump velocity, makes the fall steeper,
    ''' and keeps the fall animation playing at a speed tied to the time scale.
    ''' </summary>
    Private Sub jumpFreeFallTick()
        Dim MaxFreeFallSpeed As Double
        Dim UMult As Double
        timeRunModeOn = Now
        vMaxRamp = 1
        speedRamp = 1
        Game.Player.Character.Velocity = jumpDirection

        Dim jumpButtonPressed As Boolean = THelper.isButtonPressed(THelper.controls.INPUT_JUMP)
        Dim DMod As Int32 = 10
        ' canSwitchDirections is only ever set True here, never cleared, so once jump is released,
        ' 500 ms pass, or low mode is active, the descent below keeps applying.
        If Not jumpButtonPressed OrElse Now.Subtract(timeFreeFallingSet).TotalMilliseconds > 500 OrElse mSpeedMode = TSpeedMode.low Then
            canSwitchDirections = True
        End If
        ' Holding jump inside the first 500 ms in med or high mode therefore keeps the vertical
        ' speed unchanged.
        If Not jumpButtonPressed OrElse canSwitchDirections Then
            ' Downward speed grows each tick until Z passes -1000. In low mode with
            ' speedAmountCoef 1 the step is 10 * 0.75 = 7.5; it is 15 in med and 25 in high.
            If jumpDirection.Z > -1000 Then
                If mSpeedMode = TSpeedMode.med Then
                    DMod = 15
                ElseIf mSpeedMode = TSpeedMode.high Then
                    DMod = 25
                End If
                ' Worked case: in med mode with coefficient 1, starting from Z 0, Z is -990 after
                ' 66 ticks, still above -1000, so one more step leaves it at -1005, where it
                ' stays.
                If mSpeedMode <= TSpeedMode.low Then
                    jumpDirection.Z -= (DMod * speedAmountCoef * 0.75)
                Else
                    jumpDirection.Z -= (DMod * speedAmountCoef)
                End If
            End If
        End If

        ' If the clip is not playing, it is restarted no more often than every 100 ms; otherwise
        ' only its playback speed is adjusted.
        If Not THelper.anim_isPlayingPedAnim(animDeadFall.dict, "dead_fall_up", 1) Then
            If THelper.timeSinceLastAnimPlay() > 100 Then
                THelper.anim_playPedAnim(animDeadFall.dict, "dead_fall_up", 100 * speedAmountCoef, animFlags.SecondaryNoInterruption, False)
            End If
        Else
            ' Any other time scale is used as is; for example 0.5 gives MaxFreeFallSpeed 0.25 and
            ' a clip speed of 3.75 * speedAmountCoef.
            UMult = timeScaleDesired
            If UMult = 0.2 Then
                UMult = 1
            ElseIf UMult = 0.1 Then
                UMult = 2
            ElseIf UMult = 0.0 Then
                UMult = 10
            End If
            ' Example: with the default 0.1, UMult is 2, MaxFreeFallSpeed is 1 and the fall
            ' animation plays at 15 * speedAmountCoef.
            MaxFreeFallSpeed = 0.5 * UMult
            THelper.anim_setAnimSpeed(animDeadFall.dict, "dead_fall_up", 15 * MaxFreeFallSpeed * speedAmountCoef)
        End If
    End Sub

    ''' <summary>
    ''' The -1 default means "use the current mSpeedMode"; callers can pass a mode to size the
    ''' distance for a different one.
    ''' </summary>
    Private Shared Sub updateWooshSound(Optional ByVal speedMode As TSpeedMode = CType(-1, TSpeedMode))
        Dim camDirection As Vector3
        Dim distance As Double
        If Not THelper.Exists(wooshProp) Then
            ' Creation is tried only when tickCounter is a multiple of 200, not on every tick.
            If tickCounter Mod 200 = 0 Then
                wooshProp = World.CreateProp(wooshPropModel, THelper.getCreationPos(15, 15), False, False)
            End If
        Else
            ' The prop is placed along the player-to-camera direction at distance * 0.6: 27 units
            ' for low, 18 for med, 12 for high and 6 during a trick.
            wooshProp.IsVisible = False
            bWooshAttached = True
            camDirection = Vector3.Normalize(Game.Player.Character.GetOffsetFromWorldCoords(GameplayCamera.Position))
            distance = 45
            If speedMode = CType(-1, TSpeedMode) Then
                speedMode = mSpeedMode
            End If
            If speedMode = TSpeedMode.med Then
                distance = 30
            ElseIf speedMode = TSpeedMode.high Then
                distance = 20
            End If
            If bTrickActive Then
                distance = 10
            End If
            wooshProp.AttachTo(Game.Player.Character, 0, camDirection * CSng(distance) * 0.6F, Vector3.Zero)
            ' The sound ID is fetched only once and then reused.
            If wooshSoundId = -1 Then
                THelper.getSoundID(wooshSoundId)
            End If
            If bWooshCanPlay Then
                ' Playback starts only with a positive ID; otherwise bWooshCanPlay stays True and
                ' the next tick tries again.
                If wooshSoundId > 0 Then
                    bWooshCanPlay = False
                    THelper.playSoundFromEntity(wooshSoundId, "Woosh_01", wooshProp, "FBI_HEIST_ELEVATOR_SHAFT_DEBRIS_SOUNDS")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parks the prop frozen 50 units below the origin instead of deleting it, so updateWooshSound
    ''' can reattach it on its next call. The sound is stopped only if it was started.
    ''' </summary>
    Private Shared Sub stopWooshSound()
        If bWooshAttached AndAlso THelper.Exists(wooshProp) Then
            bWooshAttached = False
            wooshProp.Detach()
            wooshProp.FreezePosition = True
            wooshProp.Position = Vector3.WorldDown * 50.0F
        End If
        If Not bWooshCanPlay Then
            THelper.stopSound(wooshSoundId)
            bWooshCanPlay = True
        End If
    End Sub

    ''' <summary>
    ''' Sets the trick state, positions a trick camera, starts the sprint clip and wind sound, and
    ''' fixes the target point with a hidden prop; endTrick undoes all of this.
    ''' </summary>
    Private Sub startTrick(ByVal target As Entity)
        bTrickActive = True
        timeTrickStarted = Now
        trickStartPos = Game.Player.Character.Position
        Dim camDirection As Vector3 = GameplayCamera.Direction
        ' Flattening makes the pull-back horizontal, but the vector is not renormalized, so a
        ' camera pitched 30 degrees pulls back about 8 * 0.87 ≈ 6.9 units.
        camDirection.Z = 0
        Dim camPos As Vector3 = GameplayCamera.Position - camDirection * 8.0F
        trickCam = World.CreateCamera(camPos, GameplayCamera.Rotation, 50)
        Dim afterImage As TTornadoVictim
        Dim targetDirection As Vector3
        Dim heading As Double
        Dim propRotation As Vector3
        If THelper.Exists(target) Then
            trickTargetPos = target.Position
            afterImage = New TTornadoVictim(target, False)
            If trickCam IsNot Nothing Then
                trickCam.Direction = Vector3.Normalize(target.Position + Vector3.WorldUp - trickCam.Position)
            End If
        Else
            trickTargetPos = Game.Player.Character.Position
            If trickCam IsNot Nothing Then
                trickCam.Direction = Vector3.Normalize(trickTargetPos + Vector3.WorldUp - trickCam.Position)
            End If
        End If
        ' Tasks are cleared so the sprint clip is not blocked by a running task.
        Game.Player.Character.Task.ClearAllImmediately()
        trickSpeed = 5
        THelper.anim_playPedAnim(animMoveGeneric.dict, "sprint", 50, animFlags.SecondaryNoInterruption, False)
        trickProgress = 1
        If windSoundId < 1 Then
            THelper.getSoundID(windSoundId)
        End If
        If windSoundId > 0 Then
            THelper.playSoundFromEntity(windSoundId, "Helicopter_Wind", Game.Player.Character, "BASEJUMPS_SOUNDS")
        End If
        THelper.setCollision(Game.Player.Character, True, True)
        bTrickCollision = True
        trickRadiusFactor = 1
        ' The prop is attached at the target's local offset and then detached, which leaves it in
        ' the world at the target. The Wait calls give each step a frame to take effect.
        trickTargetProp = World.CreateProp(targetPropModel, THelper.getCreationPos(15, 15), False, False)
        Wait(10)
        If THelper.Exists(trickTargetProp) Then
            THelper.setCollision(trickTargetProp, False, True)
            trickTargetProp.IsVisible = False
            trickTargetProp.AttachTo(Game.Player.Character, 0, Game.Player.Character.GetOffsetFromWorldCoords(trickTargetPos), Vector3.Zero)
            Wait(0)
            trickTargetProp.Detach()
            Wait(0)
            trickTargetProp.FreezePosition = True
            targetDirection = Vector3.Normalize(trickTargetPos - Game.Player.Character.Position)
            ' The prop's heading is the direction to the target minus 35 degrees, with pitch and
            ' roll zeroed, and the trick aims at a point 1.5 units above the prop.
            heading = THelper.directionToHeading(targetDirection) - 35
            propRotation = THelper.directionToRotation(THelper.HeadingToDirection(heading), 0)
            propRotation.X = 0
            propRotation.Y = 0
            trickTargetProp.Rotation = propRotation
            trickTargetPos = trickTargetProp.Position + Vector3.WorldUp * 1.5F
            THelper.setCollision(trickTargetProp, False, True)
            trickTargetProp.FreezePosition = True
            trickTargetProp.IsVisible = False
        End If
    End Sub

    ''' <summary>
    ''' Reverses startTrick: ray, sound and after-image cleanup, the player sent back to the start,
    ''' velocity zeroed, maximum speed set to 80, and camera and time scale restored.
    ''' TimeSpecialMoveEnded and bSpecialMoveFinished mark the special move as ended.
    ''' </summary>
    Private Sub endTrick()
        bTrickActive = False
        Dim rayId As Integer
        For Each rayId In trickRayList
            THelper.ptfx_stop(rayId)
        Next
        THelper.setCollision(Game.Player.Character, True, True)
        Game.Player.Character.Position = trickStartPos
        ' Prop cleanup sits in an empty Try so a failure there does not skip the rest of the
        ' restore.
        Try
            If THelper.Exists(trickTargetProp) Then
                trickTargetProp.Detach()
                trickTargetProp.IsVisible = False
                trickTargetProp.Position = Vector3.WorldDown * 50.0F
                trickTargetProp.Delete()
                trickTargetProp = Nothing
            End If
        Catch ex As Exception
        End Try
        THelper.anim_stopPedAnim(animMoveGeneric.dict, "sprint", 100)
        stopAllRays()
        stopWooshSound()
        Dim afterImage As TTornadoVictim
        For Each afterImage In tornadoVictims
            afterImage.finish()
        Next
        tornadoVictims.Clear()
        TimeSpecialMoveEnded = Now
        bSpecialMoveFinished = True
        Game.Player.Character.Velocity = Vector3.Zero
        Native.Function.Call(Hash.SET_ENTITY_MAX_SPEED, Game.Player.Character, 80.0)
        World.RenderingCamera = Nothing
        If trickCam IsNot Nothing Then
            trickCam.Destroy()
            trickCam = Nothing
        End If
        Game.TimeScale = 1
        Game.Player.Character.ResetAlpha()
        THelper.stopSound(windSoundId)
        trickSpinSpeed = 1
    End Sub

End Class
