' Runs a scripted super-speed character through the game's scripting API. On the first tick it
' runs an activation check, then reads settings and key bindings from an INI file and builds a
' main menu and an attack-mode menu. After that, each tick updates both menus and the suit state.
' Key presses toggle walk mode, pick attack types, swap suits with Ctrl hotkeys and apply menu
' choices, and each changed setting is written back to the INI. Wall running, ground following and
' dive steer the character's rotation and velocity from raycasts and share timestamps such as the
' last wall contact and last step. removeSuit and wearSuit keep suit, armour, health, proofs and
' wanted level consistent when suits change.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms

Partial Public Class TFlash
    Inherits Script

    'MENU

    Private runSpeed As Double
    ''' <summary>
    ''' Armour value handed back through the native armour call when removeSuit takes a suit off.
    ''' </summary>
    Private armorBeforeSuit As Integer
    ''' <summary>
    ''' Read from the INI with a default of True. It gates walk mode, the attack keys, the Ctrl suit
    ''' hotkeys and wearing suits from the menu, and the menu toggles it.
    ''' </summary>
    Private bEnabled As Boolean
    ''' <summary>
    ''' dive refuses a new dive within 1500 ms of this. As an unset Date it lies far in the past, so
    ''' the first dive is not held back by it.
    ''' </summary>
    Private timeDiveStarted As Date
    ''' <summary>
    ''' Set by dive at the same moment as bJumpStarted and bRunMode.
    ''' </summary>
    Private bDiving As Boolean

    ''' <summary>
    ''' Works only while no punch-run is active, no jump has started and the player has no vehicle.
    ''' While running forward in run mode, the surface counts as a wall only when three casts all
    ''' hit map geometry: a ray at the feet, a capsule 1.5 units up and a capsule offset to one
    ''' side. A hit refreshes the wall direction and contact time. bOnWall is then decided every
    ''' tick from the time since the last contact, so it can stay true briefly after the casts stop
    ''' hitting.
    ''' </summary>
    Private Sub wallRunTick()
        If noPunchRunning() AndAlso Not bJumpStarted AndAlso Not THelper.Exists(playerVehicle) Then
            Dim found As Boolean = False
            If bRunMode AndAlso bMoveForward Then
                Dim ped As Entity = Game.Player.Character
                Dim camRot As Vector3 = GameplayCamera.Rotation
                ' On the wall the body is tilted, so the character's own heading is used instead
                ' of the camera's. That way the casts follow the wall rather than the view.
                If bOnWall Then camRot = Game.Player.Character.Rotation
                ' Zeroing the pitch keeps the cast direction horizontal, even while the body is
                ' pitched 75 degrees on the wall.
                camRot.X = 0
                Dim direction As Vector3 = THelper.RotationToDirection(camRot)
                ' A short ray from the character's position along the facing direction, hitting
                ' only map geometry and ignoring the character itself.
                Dim frontRay As RaycastResult = World.Raycast(ped.Position, ped.Position + direction, IntersectOptions.Map, ped)
                Dim headRay As RaycastResult = World.RaycastCapsule(ped.Position + Vector3.WorldUp * 1.5F, ped.Position + Vector3.WorldUp * 1.5F + direction, 0.25F, IntersectOptions.Map, ped)
                If frontRay.DitHitAnything Then
                    If headRay.DitHitAnything Then
                        ' The left-offset capsule is tried first and the right one only when the
                        ' left misses. This needs the surface to reach beside the character as
                        ' well as in front.
                        Dim sideRay As RaycastResult = World.RaycastCapsule(ped.GetOffsetInWorldCoords(Vector3.RelativeLeft) + Vector3.WorldUp * 1.5F, ped.GetOffsetInWorldCoords(Vector3.RelativeLeft) + Vector3.WorldUp * 1.5F + direction, 0.25F, IntersectOptions.Map, ped)
                        If Not sideRay.DitHitAnything Then sideRay = World.RaycastCapsule(ped.GetOffsetInWorldCoords(Vector3.RelativeRight) + Vector3.WorldUp * 1.5F, ped.GetOffsetInWorldCoords(Vector3.RelativeRight) + Vector3.WorldUp * 1.5F + direction, 0.25F, IntersectOptions.Map, ped)
                        If sideRay.DitHitAnything Then
                            ' The reversed surface normal points into the wall. Only its X and Y
                            ' are kept in wallDir, and Z is overwritten with the converted 90.
                            Dim normal As Vector3 = frontRay.SurfaceNormal * -1.0F
                            Dim wallDir As Vector3 = Vector3.Normalize(headRay.HitCoords - frontRay.HitCoords)
                            wallDir.X = normal.X
                            wallDir.Y = normal.Y
                            wallDir.Z = CSng(THelper.DegreeToRadian(90))
                            wallDirection = wallDir
                            ' This timestamp feeds the grace period below and dive's 500 ms
                            ' wall-contact check.
                            timeLastWallContact = Now
                            wallHitPos = headRay.HitCoords
                            found = True
                        End If
                    End If
                End If
            End If

            Dim delay As Short = 250
            Dim speed As Double = Game.Player.Character.Velocity.Length()
            If speed >= 1500 Then
                delay = 0
            ElseIf speed >= 500 Then
                delay = 50
            End If

            ' Wall running stays active for a grace period after the last wall contact. That
            ' period is 250 ms normally, 50 ms at speed 500 or more and none at 1500 or more.
            bOnWall = Now.Subtract(timeLastWallContact).TotalMilliseconds < delay
            If bOnWall Then
                timeRunModeOn = Now
                ' The stored wall direction becomes the base rotation, and its pitch and yaw are
                ' then adjusted below.
                Dim newRot As Vector3 = THelper.directionToRotation(wallDirection, 0)
                ' The fixed 75 degree pitch lays the character against the wall. The yaw turns 45
                ' degrees one way or the other when bMoveRight or bMoveLeft is set.
                newRot.X = 75
                If bMoveRight Then
                    newRot.Z = newRot.Z - 45
                ElseIf bMoveLeft Then
                    newRot.Z = newRot.Z + 45
                End If
                Game.Player.Character.Rotation = newRot
                If bJumpStarted Then
                    bJumpStarted = False
                    THelper.anim_stopPedAnim(animDeadFall.dict, "dead_fall_up", 100)
                End If
            End If
            ' Keeps this tick's wall state for comparison on later ticks.
            bWasOnWall = bOnWall
        End If
    End Sub

    ''' <summary>
    ''' Samples points from the character's position to one unit in front, in 0.1 steps. At each
    ''' point it casts down from 2.5 units above to 12.5 units below to build groundTarget, then
    ''' pushes the vertical velocity toward a height of about 0.95 above that target. It does
    ''' nothing while on a wall or during a trick. When gentle is set, only upward corrections are
    ''' applied and at a tenth of the force.
    ''' </summary>
    Private Shared Sub followGround(Optional gentle As Boolean = False)
        If Not bOnWall AndAlso Not bTrickActive Then
            ' startPos is one unit below the character. groundTarget starts here, and the final
            ' correction runs only if the sampling moved it.
            Dim startPos As Vector3 = Game.Player.Character.Position + Vector3.WorldDown
            ' While in the air, the 200 ms cooldown between steps is waived.
            Dim inAir As Boolean = THelper.isEntInAir(Game.Player.Character, 1.5)
            groundTarget = startPos
            Dim vel As Vector3 = Game.Player.Character.Velocity
            ' Vertical speed is dropped, so the check against 100 below uses horizontal speed
            ' only.
            vel.Z = 0

            For dist As Double = 0 To 1 Step 0.1
                Dim ray As RaycastResult = World.Raycast(Game.Player.Character.GetOffsetInWorldCoords(Vector3.RelativeFront * CSng(dist)) + Vector3.WorldUp * 2.5F, Game.Player.Character.GetOffsetInWorldCoords(Vector3.RelativeFront * CSng(dist)) + Vector3.WorldUp * 2.5F + Vector3.WorldDown * 15.0F, IntersectOptions.Everything, Game.Player.Character)
                If ray.DitHitAnything Then
                    ' A map hit more than one unit above the character is taken as a wall, not a
                    ' step, and skipped. Entity hits are never skipped this way.
                    Dim blocked As Boolean = Not ray.DitHitEntity AndAlso ray.HitCoords.Z - Game.Player.Character.Position.Z > 1
                    If blocked Then Continue For
                    ' Only height changes over 0.2 relative to startPos count, which keeps small
                    ' terrain noise from producing steps.
                    If System.Math.Abs(startPos.Z - ray.HitCoords.Z) > 0.2 AndAlso (Now.Subtract(timeLastStep).TotalMilliseconds > 200 OrElse inAir) Then
                        If ray.HitCoords.Z > groundTarget.Z Then
                            If noPunchRunning() Then
                                timeLastStep = Now
                                ' When moving slowly with bMoveForward set, the target is one unit above the
                                ' step so the character clears it.
                                If vel.Length() < 100 AndAlso bMoveForward Then
                                    groundTarget.Z = ray.HitCoords.Z + 1
                                Else
                                    groundTarget.Z = ray.HitCoords.Z
                                End If
                                ' On a step up while moving forward, the horizontal velocity is
                                ' replaced along the facing direction. It is set to 500 when
                                ' speedAmountCoef is 1 and 50 otherwise.
                                If bMoveForward Then
                                    If speedAmountCoef = 1 Then
                                        vel = THelper.RotationToDirection(Game.Player.Character.Rotation) * 500.0F
                                    Else
                                        vel = THelper.RotationToDirection(Game.Player.Character.Rotation) * 50.0F
                                    End If
                                    vel.Z = 0
                                    Game.Player.Character.Velocity = vel
                                End If
                                ' The first accepted step up ends the sampling, so points farther
                                ' ahead cannot override it.
                                Exit For
                            End If
                        Else
                            ' A hit not above the current target lowers it, so later samples can
                            ' pull the target down to lower ground ahead.
                            groundTarget.Z = ray.HitCoords.Z
                        End If
                    End If
                End If
            Next

            ' An upward correction needs noPunchRunning(), but pulling down to lower ground does not.
            If groundTarget <> startPos AndAlso (noPunchRunning() OrElse groundTarget.Z < startPos.Z) Then
                ' Example: the character is at Z 10 and the target at 9, so push is 0.95 - 1 =
                ' -0.05. In low speed mode the force is -100 with scale 1, so the velocity changes
                ' by WorldDown * 5, a small pull down. With the target at 10, push is 0.95 and the
                ' change is 95 upward.
                Dim push As Double = 0.95 - (Game.Player.Character.Position.Z - groundTarget.Z)
                If gentle AndAlso push < 0 Then
                    Return
                End If
                ' The base force is -100 in low mode, -200 in medium and -400 in high. Because
                ' push is negative when the character is too high, the product always points the
                ' correction toward the target height.
                Dim force As Double = -100
                If mSpeedMode = TSpeedMode.high Then
                    force = -400
                ElseIf mSpeedMode = TSpeedMode.med Then
                    force = -200
                End If
                If gentle Then force *= 0.1
                If speedAmountCoef <> 1 Then force *= 0.05
                ' The slow-motion setting maps to a multiplier: 0.2 gives 1, 0.1 gives 2, 0 gives
                ' 10 and 0.5 gives 0.01. Any other value is used as it is.
                Dim scale As Double = timeScaleDesired
                If scale = 0.2 Then
                    scale = 1
                ElseIf scale = 0.1 Then
                    scale = 2
                ElseIf scale = 0 Then
                    scale = 10
                ElseIf scale = 0.5 Then
                    scale = 0.01
                End If
                Game.Player.Character.Velocity = Game.Player.Character.Velocity + Vector3.WorldDown * CSng(push) * CSng(scale) * CSng(force)
            End If
        End If
    End Sub

    Private Sub stopRunAnims()
        ' All four run animations blend out over 500 ms, and runSpeed is reset with them.
        THelper.anim_stopPedAnim(animMoveGeneric.dict, "walk", 500)
        THelper.anim_stopPedAnim(animMoveGeneric.dict, "sprint", 500)
        THelper.anim_stopPedAnim(animMoveGeneric.dict, "sprint_turn_l", 500)
        THelper.anim_stopPedAnim(animMoveGeneric.dict, "sprint_turn_r", 500)
        runSpeed = 0
    End Sub

    ''' <summary>
    ''' Does nothing until loadOnFirstTick reports the script loaded. The vehicle and controller
    ''' state are refreshed before suitTick, so anything it reads from them matches this tick.
    ''' </summary>
    Private Sub onTick(sender As Object, e As EventArgs) Handles Me.Tick
        If loadOnFirstTick() Then
            menuDisplayTick()
            mMenu.menuTick()
            mAttackMode.menuTick()
            ' Runs the helper roughly every 1000 / tickStep ticks.
            tickCounter += tickStep
            If tickCounter > 1000 Then
                ' Resetting to zero drops any overshoot past 1000 rather than carrying it over.
                tickCounter = 0
                THelper.avoidEternalLoading()
            End If
            playerVehicle = Game.Player.Character.CurrentVehicle
            bUsingController = THelper.usingController()
            suitTick()
            THelper.avoidRagdollTick()
        End If
    End Sub

    ''' <summary>
    ''' On the first tick runs the activation check and, only when it reports activated, loads the
    ''' script. Returns whether the script is loaded.
    ''' </summary>
    Private Function loadOnFirstTick() As Boolean
        ' bFirstRun is cleared before the check, so the activation runs once. If it does not
        ' report loaded, bScriptLoaded is not set here and onTick keeps skipping its work.
        If bFirstRun Then
            bFirstRun = False
            Dim activation As New moddingMethods(myAmmoFile)
            activation.message(myAmmoFile)
            If activation.bloaded Then loadScript()
        End If
        Return bScriptLoaded
    End Function

    ''' <summary>
    ''' The loading step behind the activation check: assets, settings (with the declarations'
    ''' defaults where a key is absent), suits and the two menus.
    ''' </summary>
    Friend Sub loadScript()
        rnd = New Random()
        loadAnimations()
        loadptfx()
        ' All three prop models use the same golf ball model.
        wooshPropModel = New Model("prop_golf_ball")
        targetPropModel = New Model("prop_golf_ball")
        lightningPropModel = New Model("prop_golf_ball")

        ' Per-user settings come from dataFolder plus mySaveFile plus ".ini". Menu layout settings
        ' come from a fixed path under the scripts folder.
        Ini = New CustomIniFile(dataFolder & mySaveFile & ".ini")
        menusIni = New CustomIniFile(".\scripts\menus.ini")
        mAttackType = Ini.settingsGetInt32("attackMode", "general", mAttackType, True)
        rayColorR = Ini.settingsGetInt32("fxColor_R", "ray_colors", rayColorR, True)
        rayColorG = Ini.settingsGetInt32("fxColor_g", "ray_colors", rayColorG, True)
        rayColorB = Ini.settingsGetInt32("fxColor_b", "ray_colors", rayColorB, True)
        mRayMode = Ini.settingsGetInt32("rayMode", "general", mRayMode, True)
        speedAmountCoef = Ini.settingsGetDouble("tmpSpeedAmountCoef", "general", speedAmountCoef, True)
        bSmashVehWindows = Ini.settingsGetBool("bSmashVehWindows", "general", bSmashVehWindows, True)
        bDisableSmallRayFX = Ini.settingsGetBool("bDisableSmallRayFX", "general", bDisableSmallRayFX, True)
        bEnabled = Ini.settingsGetBool("bEnabled", "general", True, True)
        timeScaleDesired = Ini.settingsGetDouble("timeScaleDesired", "general", timeScaleDesired, True)
        suitHealth = Ini.settingsGetInt32("suitHealth", "general", 500, True)
        suitArmor = Ini.settingsGetInt32("suitArmor", "general", 100, True)
        ' The menu key is only handed to the TMenu constructor and is not kept in a field. It
        ' defaults to F5.
        Dim menuKey As Keys = readKey("menuKey", Keys.F5)
        walkModeKey = readKey("walkModeKey", walkModeKey)
        walkModeModifier = readKey("walkModeModifier", walkModeModifier)
        superPunchKey = readKey("superPunchKey", superPunchKey)
        tornadoKey = readKey("tornadoKey", tornadoKey)
        heartAttackKey = readKey("heartAttackKey", heartAttackKey)
        thrownLightningKey = readKey("thrownLightningKey", thrownLightningKey)
        attackModeMenuKey = readKey("attackModeMenuKey", attackModeMenuKey)
        disarmKey = readKey("disarmKey", disarmKey)
        hijackKey = readKey("hijackKey", hijackKey)

        ' Suits are loaded from dataFolder. Each gets a menu item named "suit_" plus its name,
        ' with the suit object attached. onKeyDown reads that object back, and the label shows the
        ' same Ctrl hotkey that the Ctrl handler checks.
        mSuits = New TSuitClass(dataFolder)
        mMenu = New TMenu("The Flash", menuKey)
        mMenu.addItem("nopowers", "Remove powers", "")
        For Each suit As TSuitClass.TSuit In mSuits.suits
            mMenu.addItem("suit_" & suit.name, suit.name & " (Ctrl+" & suit.hotkey.ToString() & ")", "", suit)
        Next
        mMenu.addItem("set_color_r", "Ray color red", CStr(rayColorR))
        mMenu.addItem("set_color_g", "Ray color green", CStr(rayColorG))
        mMenu.addItem("set_color_b", "Ray color blue", CStr(rayColorB))
        mMenu.addItem("set_color_flash_cw", "Ray color preset: Flash", "")
        mMenu.addItem("set_color_zoom_cw", "Ray color preset: Zoom", "")
        mMenu.addItem("rayMode", "Ray mode", rayModeName())
        ' The item shows True when speedAmountCoef is 1, the same test the toggle handler uses.
        mMenu.addItem("autoSlowMo", "Auto slow motion", CStr(speedAmountCoef = 1))
        ' Shown inverted, as in the toggle handler, so the text is the opposite of the stored
        ' flag.
        mMenu.addItem("bSmashVehWindows", "Smash vehicle windows", CStr(Not bSmashVehWindows))
        mMenu.addItem("bDisableSmallRayFX", "Disable small ray effects", CStr(bDisableSmallRayFX))
        mMenu.addItem("bEnabled", "Enabled", CStr(bEnabled))
        mMenu.addItem("timeScaleDesired", "Slow motion time scale", CStr(timeScaleDesired))
        mMenu.addItem("close", "Close", "")
        ' Must follow the menu construction, because it writes into the "timeScaleDesired" item
        ' through mMenu. It also forces a loaded value other than 0.1 or 0.2 to 0.1.
        checkTimeScaleDesired()

        mAttackMode = New TMenu("Attack mode", Keys.None)
        mAttackMode.addItem("super_melee", "Supersonic Punch", "", TAttackType.super_melee)
        mAttackMode.addItem("tornado", "Tornado", "", TAttackType.tornado)
        mAttackMode.addItem("heart_attack", "Heart attack", "", TAttackType.heart_attack)
        mAttackMode.addItem("thrown_light", "Thrown Lightning", "", TAttackType.thrown_light)
        ' The menu index is the attack type's numeric value minus one. This matches the indexes 0
        ' to 3 that the attack keys set in onKeyDown.
        mAttackMode.index = CInt(mAttackType) - 1
        ' Set last, so onTick and onKeyDown start working only after every step above has
        ' completed.
        bScriptLoaded = True
    End Sub

    ''' <summary>
    ''' Reads the key name from the "keys" section, using the default's name when the key is absent.
    ''' The name is parsed case-insensitively, so "f6" gives Keys.F6, and any text that does not
    ''' parse falls back to defaultKey.
    ''' </summary>
    Private Function readKey(name As String, defaultKey As Keys) As Keys
        Dim key As Keys
        If [Enum].TryParse(Ini.settingsGetString(name, "keys", defaultKey.ToString(), True), True, key) Then Return key
        Return defaultKey
    End Function

    ''' <summary>
    ''' mMenu is Nothing until loadScript has run, so keys are ignored before loading. Sections run
    ''' in order: walk mode, attack keys, Ctrl suit hotkeys, then the menu. One key press can act in
    ''' more than one section.
    ''' </summary>
    Private Sub onKeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode <> Keys.None Then
            If mMenu Is Nothing Then
                Return
            End If

            If e.KeyCode = walkModeKey Then
                ' With no modifier configured, the walk key alone is enough. The menu closes even
                ' when no suit is worn.
                If walkModeModifier = Keys.None OrElse THelper._iskeyPressed(walkModeModifier) Then
                    mMenu.closeMenu()
                    If bEnabled AndAlso currentSuit IsNot Nothing Then
                        bStealthActive = Not bStealthActive
                        If bStealthActive Then
                            ' Switching walk mode on ends the active rays and the woosh sound.
                            stopAllRays()
                            stopWooshSound()
                            UI.ShowSubtitle("Walk mode: ON")
                        Else
                            UI.ShowSubtitle("Walk mode: OFF")
                        End If
                    End If
                End If
            End If

            If bEnabled AndAlso currentSuit IsNot Nothing Then
                ' Each attack key sets the attack type, stores it as its integer in the INI and
                ' moves the attack menu to the matching index, so the menu and the setting stay in
                ' step.
                If e.KeyCode = superPunchKey Then
                    mAttackType = TAttackType.super_melee
                    Ini.WriteINI("attackMode", "general", CStr(CInt(mAttackType)))
                    mAttackMode.index = 0
                    showAttackMode()
                ElseIf e.KeyCode = tornadoKey Then
                    mAttackType = TAttackType.tornado
                    Ini.WriteINI("attackMode", "general", CStr(CInt(mAttackType)))
                    mAttackMode.index = 1
                    showAttackMode()
                ElseIf e.KeyCode = heartAttackKey Then
                    mAttackType = TAttackType.heart_attack
                    Ini.WriteINI("attackMode", "general", CStr(CInt(mAttackType)))
                    mAttackMode.index = 2
                    showAttackMode()
                ElseIf e.KeyCode = thrownLightningKey Then
                    mAttackType = TAttackType.thrown_light
                    Ini.WriteINI("attackMode", "general", CStr(CInt(mAttackType)))
                    mAttackMode.index = 3
                    showAttackMode()
                End If
            End If

            If bEnabled Then
                ' With Ctrl held, a suit's hotkey takes off that suit if it is worn, with a full
                ' removal, and otherwise wears it in place of any current suit.
                If THelper._iskeyPressed(Keys.ControlKey) Then
                    Dim hotkeySuit As TSuitClass.TSuit = mSuits.getSuitForHotkey(e.KeyCode)
                    If hotkeySuit IsNot Nothing Then
                        If currentSuit Is hotkeySuit Then
                            removeSuit(True, True, True)
                        Else
                            wearSuit(hotkeySuit)
                        End If
                    End If
                End If
            End If

            ' While the menu is waiting for typed input, keys are not passed to it as navigation.
            If Not mMenu.userInputInProgress() Then
                If mMenu.keyDown(e.KeyCode) = TMenu.menuResult.selectItem Then
                    ' Removal items and suit items are matched by prefix, and the remaining items
                    ' by their exact name.
                    If mMenu.selectedItem().name.StartsWith("nopowers") Then
                        If bRunMode Then toggleMode()
                        removeSuit(True, True, True)
                    ElseIf mMenu.selectedItem().name.StartsWith("suit_") Then
                        If bEnabled Then
                            wearSuit(CType(mMenu.selectedItem().obj, TSuitClass.TSuit))
                        Else
                            UI.Notify("Attention!!! The Flash script mod is disabled, enable it to use the powers...", True)
                            UI.ShowSubtitle("Attention!!! The Flash script mod is disabled, enable it to use the powers...", 10000)
                        End If
                    ElseIf mMenu.selectedItem().name = "close" Then
                    ElseIf mMenu.selectedItem().name = "set_color_r" Then
                        ' The entered value is clamped to 0 to 255, so 300 becomes 255 and -5
                        ' becomes 0. It is written to the global INI and, through saveColorToSuit,
                        ' to the worn suit's file, which wearSuit reads back on the next equip.
                        rayColorR = System.Math.Max(0, System.Math.Min(255, mMenu.getUserInp_Integer(rayColorR, "Define the Red component of the Ray color", CStr(rayColorR), 10)))
                        mMenu.selectedItem().value = CStr(rayColorR)
                        Ini.WriteINI("fxColor_R", "ray_colors", CStr(rayColorR))
                        saveColorToSuit()
                        stopAllRays()
                    ElseIf mMenu.selectedItem().name = "set_color_g" Then
                        rayColorG = System.Math.Max(0, System.Math.Min(255, mMenu.getUserInp_Integer(rayColorG, "Define the Green component of the Ray color", CStr(rayColorG), 10)))
                        mMenu.selectedItem().value = CStr(rayColorG)
                        Ini.WriteINI("fxColor_g", "ray_colors", CStr(rayColorG))
                        saveColorToSuit()
                        stopAllRays()
                    ElseIf mMenu.selectedItem().name = "set_color_b" Then
                        rayColorB = System.Math.Max(0, System.Math.Min(255, mMenu.getUserInp_Integer(rayColorB, "Define the Blue component of the Ray color", CStr(rayColorB), 10)))
                        mMenu.selectedItem().value = CStr(rayColorB)
                        Ini.WriteINI("fxColor_b", "ray_colors", CStr(rayColorB))
                        saveColorToSuit()
                        stopAllRays()
                    ElseIf mMenu.selectedItem().name = "set_color_flash_cw" Then
                        ' The presets write all three components to both the global INI and the
                        ' worn suit's file.
                        rayColorR = 255
                        rayColorG = 100
                        rayColorB = 50
                        Ini.WriteINI("fxColor_R", "ray_colors", CStr(rayColorR))
                        Ini.WriteINI("fxColor_g", "ray_colors", CStr(rayColorG))
                        Ini.WriteINI("fxColor_b", "ray_colors", CStr(rayColorB))
                        saveColorToSuit()
                        UI.ShowSubtitle("New color set...")
                        stopAllRays()
                    ElseIf mMenu.selectedItem().name = "set_color_zoom_cw" Then
                        rayColorR = 50
                        rayColorG = 100
                        rayColorB = 255
                        Ini.WriteINI("fxColor_R", "ray_colors", CStr(rayColorR))
                        Ini.WriteINI("fxColor_g", "ray_colors", CStr(rayColorG))
                        Ini.WriteINI("fxColor_b", "ray_colors", CStr(rayColorB))
                        saveColorToSuit()
                        UI.ShowSubtitle("New color set...")
                        stopAllRays()
                    ElseIf mMenu.selectedItem().name = "rayMode" Then
                        ' Steps to the next ray mode and wraps to disabled after no_core.
                        mRayMode = mRayMode + 1
                        If mRayMode > TRayMode.no_core Then mRayMode = TRayMode.disabled
                        mMenu.selectedItem().value = rayModeName()
                        Ini.WriteINI("rayMode", "general", CStr(CInt(mRayMode)))
                        stopAllRays()
                    ElseIf mMenu.selectedItem().name = "autoSlowMo" Then
                        ' Switches between 1 and 0.2. Any other loaded value becomes 1 on the
                        ' first toggle, for example 0.5 becomes 1.
                        If speedAmountCoef = 1 Then
                            speedAmountCoef = 0.2
                        Else
                            speedAmountCoef = 1
                        End If
                        Ini.WriteINI("tmpSpeedAmountCoef", "general", CStr(speedAmountCoef))
                        mMenu.selectedItem().value = CStr(speedAmountCoef = 1)
                    ElseIf mMenu.selectedItem().name = "bSmashVehWindows" Then
                        bSmashVehWindows = Not bSmashVehWindows
                        Ini.WriteINIBool("bSmashVehWindows", "general", bSmashVehWindows)
                        mMenu.selectedItem().value = CStr(Not bSmashVehWindows)
                    ElseIf mMenu.selectedItem().name = "bDisableSmallRayFX" Then
                        bDisableSmallRayFX = Not bDisableSmallRayFX
                        Ini.WriteINIBool("bDisableSmallRayFX", "general", bDisableSmallRayFX)
                        mMenu.selectedItem().value = CStr(bDisableSmallRayFX)
                    ElseIf mMenu.selectedItem().name = "bEnabled" Then
                        ' Any worn suit is taken off and run mode is left before the flag flips,
                        ' so powers do not keep running across the change.
                        If bEnabled AndAlso currentSuit IsNot Nothing Then removeSuit(True, True, True)
                        If bRunMode Then toggleMode()
                        bEnabled = Not bEnabled
                        If bRunMode Then toggleMode()
                        mMenu.selectedItem().value = CStr(bEnabled)
                        Ini.WriteINIBool("bEnabled", "general", bEnabled)
                    ElseIf mMenu.selectedItem().name = "timeScaleDesired" Then
                        ' Alternates between 0.1 and 0.2. Any other value becomes 0.1.
                        If timeScaleDesired = 0.1 Then
                            timeScaleDesired = 0.2
                        Else
                            timeScaleDesired = 0.1
                        End If
                        mMenu.selectedItem().value = CStr(timeScaleDesired)
                        Ini.WriteINI("timeScaleDesired", "general", CStr(timeScaleDesired))
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub onKeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
    End Sub

    ''' <summary>
    ''' Writes the current ray color into the worn suit's own INI under "fx_color", where wearSuit
    ''' looks for it. Without a suit it does nothing.
    ''' </summary>
    Private Sub saveColorToSuit()
        If currentSuit IsNot Nothing Then
            Dim suitIni As New CustomIniFile(currentSuit.fileName)
            suitIni.WriteINI("color_r", "fx_color", CStr(rayColorR))
            suitIni.WriteINI("color_g", "fx_color", CStr(rayColorG))
            suitIni.WriteINI("color_b", "fx_color", CStr(rayColorB))
        End If
    End Sub

    ''' <summary>
    ''' Returns False and changes nothing when no suit is worn. fullRemove takes effect only
    ''' together with removeParts, and both are passed on to the suit's part removal.
    ''' </summary>
    Private Function removeSuit(fullRemove As Boolean, Optional removeParts As Boolean = True, Optional restoreWanted As Boolean = True) As Boolean
        If currentSuit IsNot Nothing Then
            wantedBuildUp = 0
            stopAllRays()
            stopWooshSound()
            ' Active powers are ended before the camera and time scale are reset.
            If isPowerBusy() Then
                If bTrickActive Then endTrick()
                If bHeartAttackActive Then endHeartAttack()
                If isLightningCharging Then releaseLightningObject()
            End If
            DestroySpecialCamera()
            Game.TimeScale = 1
            ' The wanted level is captured before the teardown and written back at the end when
            ' restoreWanted is set, so the removal steps leave it as it was.
            Dim wanted As Integer = Game.Player.WantedLevel
            THelper.allowRagdoll(Game.Player.Character)
            ' Health is reset to 100 out of a maximum of 200. bApplySuitStats makes the next active pass apply
            ' the suit's stats again, also when a suit is worn at once, as in a swap.
            Game.Player.Character.MaxHealth = 200
            Game.Player.Character.Health = 100
            bApplySuitStats = True
            Native.Function.Call(Hash.SET_PED_ARMOUR, Game.Player.Character, armorBeforeSuit)
            currentSuit.removeSuitParts(removeParts, removeParts AndAlso fullRemove)
            currentSuit = Nothing
            THelper.allowRagdoll(Game.Player.Character)
            ' All proofs are switched off once the suit is gone.
            THelper.setEntityProofs(Game.Player.Character, False, False, False, False, False, False, False, False)
            If restoreWanted Then Game.Player.WantedLevel = wanted
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Leaves run mode first. When a different suit is chosen, any current one is removed without a
    ''' full removal, and freshEquip becomes False when that removal took place. For example,
    ''' swapping suit A for B calls equip with freshEquip False, while wearing B with no suit calls
    ''' it with True.
    ''' </summary>
    Private Sub wearSuit(suit As TSuitClass.TSuit)
        Dim wanted As Integer = Game.Player.WantedLevel
        If bRunMode Then toggleMode()
        If currentSuit IsNot suit Then
            Dim freshEquip As Boolean = True
            If currentSuit IsNot Nothing Then
                If removeSuit(False, True, True) Then freshEquip = False
            End If
            currentSuit = suit
            currentSuit.equip(Game.Player.Character, False, freshEquip, True)
            Dim suitIni As New CustomIniFile(currentSuit.fileName)
            ' The ray color comes from the new suit's file, and the current color is kept for any
            ' component the file lacks.
            rayColorR = suitIni.settingsGetInt32("color_r", "fx_color", rayColorR, True)
            rayColorG = suitIni.settingsGetInt32("color_g", "fx_color", rayColorG, True)
            rayColorB = suitIni.settingsGetInt32("color_b", "fx_color", rayColorB, True)
        End If
        ' The melee attacks are pointed at the player's character on every call, even when the
        ' same suit is worn again.
        For Each attack As THelper.TMeleeAttack In THelper.meleeAttacks
            attack.user = Game.Player.Character
        Next
        ' The suit is still equipped while disabled, and only the notice is shown.
        If Not bEnabled Then
            UI.Notify("Attention!!! The Flash script mod is disabled, enable it to use the powers...", True)
            UI.ShowSubtitle("Attention!!! The Flash script mod is disabled, enable it to use the powers...", 10000)
        End If
        ' Restores the wanted level captured on entry, undoing any change the swap made.
        Game.Player.WantedLevel = wanted
    End Sub

    ''' <summary>
    ''' Keeps timeScaleDesired to the two values the menu offers. Any other value, for example 0.5,
    ''' becomes 0.1 and is saved and shown in the menu.
    ''' </summary>
    Private Sub checkTimeScaleDesired()
        If timeScaleDesired <> 0.1 AndAlso timeScaleDesired <> 0.2 Then
            timeScaleDesired = 0.1
            Ini.WriteINI("timeScaleDesired", "general", CStr(timeScaleDesired))
            mMenu.findItem("timeScaleDesired").value = CStr(timeScaleDesired)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing while a jump is under way or over water. If the character is not high enough in
    ''' the air, touched a wall within 500 ms or dived within the last 1500 ms, the velocity is
    ''' zeroed instead.
    ''' </summary>
    Private Sub dive()
        If Not bJumpStarted AndAlso Not THelper.isEntOverWater(Game.Player.Character, 2) Then
            Dim canDive As Boolean = THelper.isEntInAir(Game.Player.Character, 3) AndAlso Now.Subtract(timeLastWallContact).TotalMilliseconds > 500 AndAlso Now.Subtract(timeDiveStarted).TotalMilliseconds > 1500
            If Not canDive Then
                Game.Player.Character.Velocity = Vector3.Zero
            Else
                bJumpStarted = True
                ' The dive keeps 75 percent of the current velocity. Example: with speedAmountCoef
                ' 1 and a velocity of (40, 0, 0), jumpDirection is (30, 0, 0), shorter than 100.
                ' It is flattened and given 1000 downward, so (30, 0, -1000) becomes the new
                ' velocity.
                jumpDirection = Game.Player.Character.Velocity * 0.75F
                If speedAmountCoef = 1 AndAlso jumpDirection.Length() < 100 Then
                    jumpDirection.Z = 0
                    jumpDirection += Vector3.WorldDown * 1000.0F
                    Game.Player.Character.Velocity = jumpDirection
                End If
                timeJumpStarted = Now
                canSwitchDirections = True
                timeFreeFallingSet = Now
                ' Both ramps restart at 1, and run mode is switched on together with the dive
                ' flags.
                vMaxRamp = 1
                speedRamp = 1
                bRunMode = True
                bDiving = True
                timeDiveStarted = Now
            End If
        End If
    End Sub

    ''' <summary>
    ''' Has a side effect: each call ends any stop animation past its cutoff, with a blend of 2,
    ''' before reporting.
    ''' </summary>
    Private Function isRunStopPlaying() As Boolean
        If THelper.anim_isPlayingPedAnim(animMoveGeneric.dict, "rstop_l", 1) AndAlso THelper.anim_getAnimTime(animMoveGeneric.dict, "rstop_l") > 0.5 Then THelper.anim_stopPedAnim(animMoveGeneric.dict, "rstop_l", 2)
        If THelper.anim_isPlayingPedAnim(animMoveGeneric.dict, "rstop_r", 1) AndAlso THelper.anim_getAnimTime(animMoveGeneric.dict, "rstop_r") > 0.5 Then THelper.anim_stopPedAnim(animMoveGeneric.dict, "rstop_r", 2)
        If THelper.anim_isPlayingPedAnim(animMoveGeneric.dict, "wstop_l", 1) AndAlso THelper.anim_getAnimTime(animMoveGeneric.dict, "wstop_l") > 0.25 Then THelper.anim_stopPedAnim(animMoveGeneric.dict, "wstop_l", 2)
        If THelper.anim_isPlayingPedAnim(animMoveGeneric.dict, "wstop_r", 1) AndAlso THelper.anim_getAnimTime(animMoveGeneric.dict, "wstop_r") > 0.25 Then THelper.anim_stopPedAnim(animMoveGeneric.dict, "wstop_r", 2)
        If THelper.anim_isPlayingPedAnim(animMoveGeneric.dict, "wstop_l_0", 1) AndAlso THelper.anim_getAnimTime(animMoveGeneric.dict, "wstop_l_0") > 0.25 Then THelper.anim_stopPedAnim(animMoveGeneric.dict, "wstop_l_0", 2)
        If THelper.anim_isPlayingPedAnim(animMoveGeneric.dict, "wstop_r_0", 1) AndAlso THelper.anim_getAnimTime(animMoveGeneric.dict, "wstop_r_0") > 0.25 Then THelper.anim_stopPedAnim(animMoveGeneric.dict, "wstop_r_0", 2)
        ' Walk stops are cut after a quarter and run stops after half. Only a playing run stop, or
        ' stopAnimActive, keeps this True.
        Return stopAnimActive OrElse THelper.anim_isPlayingPedAnim(animMoveGeneric.dict, "rstop_l", 1) OrElse THelper.anim_isPlayingPedAnim(animMoveGeneric.dict, "rstop_r", 1)
    End Function

End Class
