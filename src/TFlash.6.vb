Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms

Partial Public Class TFlash
    Inherits Script

    Private df As THelper.TAnimDict
    Private B8AAA As Double = 0.5
    Private dm As Keys
    Private dn As Keys
    Private dp As CustomIniFile
    Private dr As Short

    'MENU

    Private Shared ef As Date
    Private eg As Double
    Private fh As Vector3
    Private fi As Boolean
    Private fj As Date
    Private gq As Boolean
    Private hb As Integer
    Private he As Boolean
    Private C00A1 As Boolean
    Private hv As Double
    Private hw As Date
    Private C20A1 As Vector3
    Private ie As Date
    Private ig As Vector3
    Private ii As Boolean
    Private Shared ij As Date
    Private iv As Keys = Keys.D1
    Private iw As Keys = Keys.D2
    Private ix As Keys = Keys.D3
    Private iy As Keys = Keys.D4
    Private B40AA As TSuitClass
    Private jb As Boolean
    Private jl As Date
    Private jm As Boolean
    Private jn As Boolean
    Private kh As Double
    Private ki As Boolean = True
    Private Shared go As Boolean
    Private Shared BHAAA As Boolean
    Private Shared CHAA1 As Boolean
    Private Shared B20AA As Double = 1
    Private Shared ik As Vector3 = Vector3.WorldDown * 1000.0F
    Private Shared jc As Double = 0.1

    Private Sub wallRunTick()
        ' Wall probing is skipped during a dive or inside a vehicle.
        If noPunchRunning() AndAlso Not fg AndAlso Not THelper.Exists(it) Then
            Dim found As Boolean = False
            If dl AndAlso go Then
                Dim ped As Entity = Game.Player.Character
                Dim camRot As Vector3 = GameplayCamera.Rotation
                ' Once the character is on a wall, the probes follow its own heading rather than
                ' the camera.
                If ih Then camRot = Game.Player.Character.Rotation
                ' Pitch is zeroed so the probes run level whatever the camera tilt.
                camRot.X = 0
                Dim direction As Vector3 = THelper.RotationToDirection(camRot)
                Dim frontRay As RaycastResult = World.Raycast(ped.Position, ped.Position + direction, IntersectOptions.Map, ped)
                Dim headRay As RaycastResult = World.RaycastCapsule(ped.Position + Vector3.WorldUp * 1.5F, ped.Position + Vector3.WorldUp * 1.5F + direction, 0.25F, IntersectOptions.Map, ped)
                If frontRay.DitHitAnything Then
                    ' A wall counts only when the feet-level ray, the head capsule 1.5 up and one
                    ' of the side capsules all hit map geometry.
                    If headRay.DitHitAnything Then
                        Dim sideRay As RaycastResult = World.RaycastCapsule(ped.GetOffsetInWorldCoords(Vector3.RelativeLeft) + Vector3.WorldUp * 1.5F, ped.GetOffsetInWorldCoords(Vector3.RelativeLeft) + Vector3.WorldUp * 1.5F + direction, 0.25F, IntersectOptions.Map, ped)
                        If Not sideRay.DitHitAnything Then sideRay = World.RaycastCapsule(ped.GetOffsetInWorldCoords(Vector3.RelativeRight) + Vector3.WorldUp * 1.5F, ped.GetOffsetInWorldCoords(Vector3.RelativeRight) + Vector3.WorldUp * 1.5F + direction, 0.25F, IntersectOptions.Map, ped)
                        If sideRay.DitHitAnything Then
                            ' The horizontal facing comes from the inverted wall normal, so the
                            ' character faces into the wall.
                            Dim normal As Vector3 = frontRay.SurfaceNormal * -1.0F
                            Dim wallDir As Vector3 = Vector3.Normalize(headRay.HitCoords - frontRay.HitCoords)
                            wallDir.X = normal.X
                            wallDir.Y = normal.Y
                            ' The Z component holds 90 degrees in radians, about 1.571, before the
                            ' vector is turned into a rotation.
                            wallDir.Z = CSng(THelper.DegreeToRadian(90))
                            C20A1 = wallDir
                            ie = Now
                            ig = headRay.HitCoords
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
            ih = Now.Subtract(ie).TotalMilliseconds < delay
            If ih Then
                hw = Now
                Dim newRot As Vector3 = THelper.directionToRotation(C20A1, 0)
                ' The fixed 75 degree pitch lays the character against the wall. The yaw turns 45
                ' degrees one way or the other when BHAAA or CHAA1 is set.
                newRot.X = 75
                If BHAAA Then
                    newRot.Z = newRot.Z - 45
                ElseIf CHAA1 Then
                    newRot.Z = newRot.Z + 45
                End If
                Game.Player.Character.Rotation = newRot
                ' Touching a wall ends a dive and stops its falling animation.
                If fg Then
                    fg = False
                    THelper.anim_stopPedAnim(df.dict, "dead_fall_up", 100)
                End If
            End If
            ii = ih
        End If
    End Sub

    Private Shared Sub followGround(Optional gentle As Boolean = False)
        If Not ih AndAlso Not fq Then
            Dim startPos As Vector3 = Game.Player.Character.Position + Vector3.WorldDown
            Dim inAir As Boolean = THelper.isEntInAir(Game.Player.Character, 1.5)
            ik = startPos
            Dim vel As Vector3 = Game.Player.Character.Velocity
            vel.Z = 0

            ' Samples the ground from the feet to one unit ahead. Each ray starts 2.5 above and
            ' reaches 15 below.
            For dist As Double = 0 To 1 Step 0.1
                Dim ray As RaycastResult = World.Raycast(Game.Player.Character.GetOffsetInWorldCoords(Vector3.RelativeFront * CSng(dist)) + Vector3.WorldUp * 2.5F, Game.Player.Character.GetOffsetInWorldCoords(Vector3.RelativeFront * CSng(dist)) + Vector3.WorldUp * 2.5F + Vector3.WorldDown * 15.0F, IntersectOptions.Everything, Game.Player.Character)
                If ray.DitHitAnything Then
                    ' Map hits more than 1 unit above the character are walls or overhangs, not
                    ' ground, so they are skipped.
                    Dim blocked As Boolean = Not ray.DitHitEntity AndAlso ray.HitCoords.Z - Game.Player.Character.Position.Z > 1
                    If blocked Then Continue For
                    ' Height changes under 0.2 are ignored. Steps are taken at most every 200 ms
                    ' unless the character is airborne.
                    If System.Math.Abs(startPos.Z - ray.HitCoords.Z) > 0.2 AndAlso (Now.Subtract(ij).TotalMilliseconds > 200 OrElse inAir) Then
                        If ray.HitCoords.Z > ik.Z Then
                            If noPunchRunning() Then
                                ij = Now
                                ' When moving slowly with go set, the target is one unit above the
                                ' step so the character clears it.
                                If vel.Length() < 100 AndAlso go Then
                                    ik.Z = ray.HitCoords.Z + 1
                                Else
                                    ik.Z = ray.HitCoords.Z
                                End If
                                If go Then
                                    If B20AA = 1 Then
                                        vel = THelper.RotationToDirection(Game.Player.Character.Rotation) * 500.0F
                                    Else
                                        vel = THelper.RotationToDirection(Game.Player.Character.Rotation) * 50.0F
                                    End If
                                    vel.Z = 0
                                    Game.Player.Character.Velocity = vel
                                End If
                                ' The first step up found ends the scan. Lower hits only move the
                                ' target down, and the scan goes on.
                                Exit For
                            End If
                        Else
                            ik.Z = ray.HitCoords.Z
                        End If
                    End If
                End If
            Next

            ' An upward correction needs noPunchRunning(), but pulling down to lower ground does not.
            If ik <> startPos AndAlso (noPunchRunning() OrElse ik.Z < startPos.Z) Then
                ' Positive when the character stands less than 0.95 above the target, which lifts
                ' it. For example, Z 10 over a target of 9.5 gives 0.45, and over 8.5 gives -0.55,
                ' which pulls it down.
                Dim push As Double = 0.95 - (Game.Player.Character.Position.Z - ik.Z)
                ' A gentle call never pulls the character down.
                If gentle AndAlso push < 0 Then
                    Return
                End If
                Dim force As Double = -100
                If im = TSpeedMode.high Then
                    force = -400
                ElseIf im = TSpeedMode.med Then
                    force = -200
                End If
                If gentle Then force *= 0.1
                ' When the speed coefficient is not 1, the correction drops to 5 percent.
                If B20AA <> 1 Then force *= 0.05
                ' Maps the desired time scale to a strength factor: 0.2 gives 1, 0.1 gives 2, 0
                ' gives 10 and 0.5 gives 0.01. Any other value is used as it is.
                Dim scale As Double = jc
                If scale = 0.2 Then
                    scale = 1
                ElseIf scale = 0.1 Then
                    scale = 2
                ElseIf scale = 0 Then
                    scale = 10
                ElseIf scale = 0.5 Then
                    scale = 0.01
                End If
                ' Force is negative, so WorldDown times a positive push points up. For example,
                ' push 0.45 with scale 1 and force -100 adds 45 upward.
                Game.Player.Character.Velocity = Game.Player.Character.Velocity + Vector3.WorldDown * CSng(push) * CSng(scale) * CSng(force)
            End If
        End If
    End Sub

    Private Sub stopRunAnims()
        ' All four run animations blend out over 500 ms, and eg is reset with them.
        THelper.anim_stopPedAnim(dc.dict, "walk", 500)
        THelper.anim_stopPedAnim(dc.dict, "sprint", 500)
        THelper.anim_stopPedAnim(dc.dict, "sprint_turn_l", 500)
        THelper.anim_stopPedAnim(dc.dict, "sprint_turn_r", 500)
        eg = 0
    End Sub

    Private Sub onTick(sender As Object, e As EventArgs) Handles Me.Tick
        If loadOnFirstTick() Then
            menuDisplayTick()
            mMenu.menuTick()
            mAttackMode.menuTick()
            ' Runs the helper roughly every 1000 / dr ticks.
            B9AAA += dr
            If B9AAA > 1000 Then
                B9AAA = 0
                THelper.avoidEthernalLoading()
            End If
            it = Game.Player.Character.CurrentVehicle
            iu = THelper.usingController()
            suitTick()
            THelper.avoidRagdollTick()
        End If
    End Sub

    ''' <summary>
    ''' On the first tick runs the activation check and, only when it reports activated, loads the
    ''' script. Returns whether the script is loaded.
    ''' </summary>
    Private Function loadOnFirstTick() As Boolean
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
        ec = New Random()
        loadAnimations()
        loadptfx()
        wooshPropModel = New Model("prop_golf_ball")
        targetPropModel = New Model("prop_golf_ball")
        tgtLightningModelName = New Model("prop_golf_ball")

        dp = New CustomIniFile(dt & mySaveFile & ".ini")
        Ini2 = New CustomIniFile(".\scripts\menus.ini")
        CGAA1 = dp.settingsGetInt32("attackMode", "general", CGAA1, True)
        io = dp.settingsGetInt32("fxColor_R", "ray_colors", io, True)
        ip = dp.settingsGetInt32("fxColor_g", "ray_colors", ip, True)
        B30AA = dp.settingsGetInt32("fxColor_b", "ray_colors", B30AA, True)
        ge = dp.settingsGetInt32("rayMode", "general", ge, True)
        B20AA = dp.settingsGetDouble("tmpSpeedAmountCoef", "general", B20AA, True)
        ki = dp.settingsGetBool("bSmashVehWindows", "general", ki, True)
        BGAAA = dp.settingsGetBool("bDisableSmallRayFX", "general", BGAAA, True)
        jb = dp.settingsGetBool("bEnabled", "general", True, True)
        jc = dp.settingsGetDouble("timeScaleDesired", "general", jc, True)
        untransPlayerHealth = dp.settingsGetInt32("suitHealth", "general", 500, True)
        untransTgtHealth = dp.settingsGetInt32("suitArmor", "general", 100, True)
        Dim menuKey As Keys = readKey("menuKey", Keys.F5)
        dm = readKey("walkModeKey", dm)
        dn = readKey("walkModeModifier", dn)
        iv = readKey("superPunchKey", iv)
        iw = readKey("tornadoKey", iw)
        ix = readKey("heartAttackKey", ix)
        iy = readKey("thrownLightningKey", iy)
        useKey = readKey("attackModeMenuKey", useKey)
        BA0AA = readKey("disarmKey", BA0AA)
        C70A1 = readKey("hijackKey", C70A1)

        B40AA = New TSuitClass(dt)
        mMenu = New TMenu("The Flash", menuKey)
        mMenu.addItem("nopowers", "Remove powers", "")
        For Each suit As TSuitClass.TSuit In B40AA.suits
            mMenu.addItem("suit_" & suit.name, suit.name & " (Ctrl+" & suit.hotkey.ToString() & ")", "", suit)
        Next
        mMenu.addItem("set_color_r", "Ray color red", CStr(io))
        mMenu.addItem("set_color_g", "Ray color green", CStr(ip))
        mMenu.addItem("set_color_b", "Ray color blue", CStr(B30AA))
        mMenu.addItem("set_color_flash_cw", "Ray color preset: Flash", "")
        mMenu.addItem("set_color_zoom_cw", "Ray color preset: Zoom", "")
        mMenu.addItem("rayMode", "Ray mode", rayModeName())
        mMenu.addItem("autoSlowMo", "Auto slow motion", CStr(B20AA = 1))
        mMenu.addItem("bSmashVehWindows", "Smash vehicle windows", CStr(Not ki))
        mMenu.addItem("bDisableSmallRayFX", "Disable small ray effects", CStr(BGAAA))
        mMenu.addItem("bEnabled", "Enabled", CStr(jb))
        mMenu.addItem("timeScaleDesired", "Slow motion time scale", CStr(jc))
        mMenu.addItem("close", "Close", "")
        checkTimeScaleDesired()

        mAttackMode = New TMenu("Attack mode", Keys.None)
        mAttackMode.addItem("super_melee", "Supersonic Punch", "", TAttackType.super_melee)
        mAttackMode.addItem("tornado", "Tornado", "", TAttackType.tornado)
        mAttackMode.addItem("heart_attack", "Heart attack", "", TAttackType.heart_attack)
        mAttackMode.addItem("thrown_light", "Thrown Lightning", "", TAttackType.thrown_light)
        mAttackMode.index = CInt(CGAA1) - 1
        bScriptLoaded = True
    End Sub

    Private Function readKey(name As String, defaultKey As Keys) As Keys
        Dim key As Keys
        If [Enum].TryParse(dp.settingsGetString(name, "keys", defaultKey.ToString(), True), True, key) Then Return key
        Return defaultKey
    End Function

    Private Sub onKeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode <> Keys.None Then
            ' Keys are ignored until the menu exists.
            If mMenu Is Nothing Then
                Return
            End If

            If e.KeyCode = dm Then
                ' With no modifier key set, the menu key alone toggles walk mode.
                If dn = Keys.None OrElse THelper._iskeyPressed(dn) Then
                    mMenu.closeMenu()
                    If jb AndAlso C40A1 IsNot Nothing Then
                        gq = Not gq
                        If gq Then
                            stopAllRays()
                            stopWooshSound()
                            UI.ShowSubtitle("Walk mode: ON")
                        Else
                            UI.ShowSubtitle("Walk mode: OFF")
                        End If
                    End If
                End If
            End If

            If jb AndAlso C40A1 IsNot Nothing Then
                If e.KeyCode = iv Then
                    CGAA1 = TAttackType.super_melee
                    ' Hotkeys save the attack mode as its integer value and keep the menu index in
                    ' step with it.
                    dp.WriteINI("attackMode", "general", CStr(CInt(CGAA1)))
                    mAttackMode.index = 0
                    showAttackMode()
                ElseIf e.KeyCode = iw Then
                    CGAA1 = TAttackType.tornado
                    dp.WriteINI("attackMode", "general", CStr(CInt(CGAA1)))
                    mAttackMode.index = 1
                    showAttackMode()
                ElseIf e.KeyCode = ix Then
                    CGAA1 = TAttackType.heart_attack
                    dp.WriteINI("attackMode", "general", CStr(CInt(CGAA1)))
                    mAttackMode.index = 2
                    showAttackMode()
                ElseIf e.KeyCode = iy Then
                    CGAA1 = TAttackType.thrown_light
                    dp.WriteINI("attackMode", "general", CStr(CInt(CGAA1)))
                    mAttackMode.index = 3
                    showAttackMode()
                End If
            End If

            If jb Then
                If THelper._iskeyPressed(Keys.ControlKey) Then
                    Dim hotkeySuit As TSuitClass.TSuit = B40AA.getSuitForHotkey(e.KeyCode)
                    If hotkeySuit IsNot Nothing Then
                        ' Ctrl plus the hotkey of the worn suit removes it. Another suit's hotkey
                        ' swaps to that suit.
                        If C40A1 Is hotkeySuit Then
                            removeSuit(True, True, True)
                        Else
                            wearSuit(hotkeySuit)
                        End If
                    End If
                End If
            End If

            If Not mMenu.userInputInProgress() Then
                If mMenu.keyDown(e.KeyCode) = TMenu.menuResult.selectItem Then
                    If mMenu.selectedItem().name.StartsWith("nopowers") Then
                        If dl Then toggleMode()
                        removeSuit(True, True, True)
                    ElseIf mMenu.selectedItem().name.StartsWith("suit_") Then
                        If jb Then
                            wearSuit(CType(mMenu.selectedItem().obj, TSuitClass.TSuit))
                        Else
                            UI.Notify("Attention!!! The Flash script mod is disabled, enable it to use the powers...", True)
                            UI.ShowSubtitle("Attention!!! The Flash script mod is disabled, enable it to use the powers...", 10000)
                        End If
                    ElseIf mMenu.selectedItem().name = "close" Then
                    ElseIf mMenu.selectedItem().name = "set_color_r" Then
                        ' Typed values are clamped to 0..255 before they are used and saved.
                        io = System.Math.Max(0, System.Math.Min(255, mMenu.getUserInp_Integer(io, "Define the Red component of the Ray color", CStr(io), 10)))
                        mMenu.selectedItem().value = CStr(io)
                        dp.WriteINI("fxColor_R", "ray_colors", CStr(io))
                        ' The colour is also written into the worn suit's file, so it follows the
                        ' suit.
                        saveColorToSuit()
                        stopAllRays()
                    ElseIf mMenu.selectedItem().name = "set_color_g" Then
                        ip = System.Math.Max(0, System.Math.Min(255, mMenu.getUserInp_Integer(ip, "Define the Green component of the Ray color", CStr(ip), 10)))
                        mMenu.selectedItem().value = CStr(ip)
                        dp.WriteINI("fxColor_g", "ray_colors", CStr(ip))
                        saveColorToSuit()
                        stopAllRays()
                    ElseIf mMenu.selectedItem().name = "set_color_b" Then
                        B30AA = System.Math.Max(0, System.Math.Min(255, mMenu.getUserInp_Integer(B30AA, "Define the Blue component of the Ray color", CStr(B30AA), 10)))
                        mMenu.selectedItem().value = CStr(B30AA)
                        dp.WriteINI("fxColor_b", "ray_colors", CStr(B30AA))
                        saveColorToSuit()
                        stopAllRays()
                    ElseIf mMenu.selectedItem().name = "set_color_flash_cw" Then
                        io = 255
                        ip = 100
                        B30AA = 50
                        dp.WriteINI("fxColor_R", "ray_colors", CStr(io))
                        dp.WriteINI("fxColor_g", "ray_colors", CStr(ip))
                        dp.WriteINI("fxColor_b", "ray_colors", CStr(B30AA))
                        saveColorToSuit()
                        UI.ShowSubtitle("New color set...")
                        stopAllRays()
                    ElseIf mMenu.selectedItem().name = "set_color_zoom_cw" Then
                        io = 50
                        ip = 100
                        B30AA = 255
                        dp.WriteINI("fxColor_R", "ray_colors", CStr(io))
                        dp.WriteINI("fxColor_g", "ray_colors", CStr(ip))
                        dp.WriteINI("fxColor_b", "ray_colors", CStr(B30AA))
                        saveColorToSuit()
                        UI.ShowSubtitle("New color set...")
                        stopAllRays()
                    ElseIf mMenu.selectedItem().name = "rayMode" Then
                        ge = CType(ge + 1, TRayMode)
                        ' Cycles through values 0 to 2, then back to disabled.
                        If ge > 2 Then ge = TRayMode.disabled
                        mMenu.selectedItem().value = rayModeName()
                        dp.WriteINI("rayMode", "general", CStr(CInt(ge)))
                        stopAllRays()
                    ElseIf mMenu.selectedItem().name = "autoSlowMo" Then
                        ' Toggles between 1 and 0.2. The menu shows True for 1.
                        If B20AA = 1 Then
                            B20AA = 0.2
                        Else
                            B20AA = 1
                        End If
                        dp.WriteINI("tmpSpeedAmountCoef", "general", CStr(B20AA))
                        mMenu.selectedItem().value = CStr(B20AA = 1)
                    ElseIf mMenu.selectedItem().name = "bSmashVehWindows" Then
                        ki = Not ki
                        dp.WriteINIBool("bSmashVehWindows", "general", ki)
                        mMenu.selectedItem().value = CStr(Not ki)
                    ElseIf mMenu.selectedItem().name = "bDisableSmallRayFX" Then
                        BGAAA = Not BGAAA
                        dp.WriteINIBool("bDisableSmallRayFX", "general", BGAAA)
                        mMenu.selectedItem().value = CStr(BGAAA)
                    ElseIf mMenu.selectedItem().name = "bEnabled" Then
                        ' While the mod is enabled, any worn suit is removed before the flag
                        ' flips.
                        If jb AndAlso C40A1 IsNot Nothing Then removeSuit(True, True, True)
                        If dl Then toggleMode()
                        jb = Not jb
                        If dl Then toggleMode()
                        mMenu.selectedItem().value = CStr(jb)
                        dp.WriteINIBool("bEnabled", "general", jb)
                    ElseIf mMenu.selectedItem().name = "timeScaleDesired" Then
                        ' Toggles between 0.1 and 0.2. Any other value becomes 0.1.
                        If jc = 0.1 Then
                            jc = 0.2
                        Else
                            jc = 0.1
                        End If
                        mMenu.selectedItem().value = CStr(jc)
                        dp.WriteINI("timeScaleDesired", "general", CStr(jc))
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub onKeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
    End Sub

    ''' <summary>
    ''' Does nothing when no suit is worn.
    ''' </summary>
    Private Sub saveColorToSuit()
        If C40A1 IsNot Nothing Then
            Dim suitIni As New CustomIniFile(C40A1.fileName)
            suitIni.WriteINI("color_r", "fx_color", CStr(io))
            suitIni.WriteINI("color_g", "fx_color", CStr(ip))
            suitIni.WriteINI("color_b", "fx_color", CStr(B30AA))
        End If
    End Sub

    ''' <summary>
    ''' Returns False and changes nothing when no suit is worn.
    ''' </summary>
    Private Function removeSuit(fullRemove As Boolean, Optional removeParts As Boolean = True, Optional restoreWanted As Boolean = True) As Boolean
        If C40A1 IsNot Nothing Then
            kh = 0
            stopAllRays()
            stopWooshSound()
            If isPowerBusy() Then
                If fq Then endTrick()
                If timeStopHasForcedMovementState Then endHeartAttack()
                If isLightningCharging Then releaseLightningObject()
            End If
            DestroySpecialCamera()
            Game.TimeScale = 1
            ' The wanted level is read before the resets below so it can be put back afterwards.
            Dim wanted As Integer = Game.Player.WantedLevel
            THelper.allowRagdoll(Game.Player.Character)
            ' Health is reset to 100 out of a maximum of 200. ha makes the next active pass apply
            ' the suit's stats again, also when a suit is worn at once, as in a swap.
            Game.Player.Character.MaxHealth = 200
            Game.Player.Character.Health = 100
            ha = True
            Native.Function.Call(CType(&HCEA04D83135264CCUL, Hash), Game.Player.Character, hb)
            ' Parts are fully removed only when both removeParts and fullRemove are true.
            C40A1.removeSuitParts(removeParts, removeParts AndAlso fullRemove)
            C40A1 = Nothing
            THelper.allowRagdoll(Game.Player.Character)
            THelper.setEntityProofs(Game.Player.Character, False, False, False, False, False, False, False, False)
            If restoreWanted Then Game.Player.WantedLevel = wanted
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub wearSuit(suit As TSuitClass.TSuit)
        Dim wanted As Integer = Game.Player.WantedLevel
        If dl Then toggleMode()
        If C40A1 IsNot suit Then
            Dim freshEquip As Boolean = True
            If C40A1 IsNot Nothing Then
                ' Swapping suits takes the old one off without a full remove and tells equip that
                ' this is not a fresh equip.
                If removeSuit(False, True, True) Then freshEquip = False
            End If
            C40A1 = suit
            C40A1.equip(Game.Player.Character, False, freshEquip, True)
            Dim suitIni As New CustomIniFile(C40A1.fileName)
            ' Colours come from the new suit's file, keeping the current values where the file has
            ' none.
            io = suitIni.settingsGetInt32("color_r", "fx_color", io, True)
            ip = suitIni.settingsGetInt32("color_g", "fx_color", ip, True)
            B30AA = suitIni.settingsGetInt32("color_b", "fx_color", B30AA, True)
        End If
        ' Attacks are rebound to the character even when the same suit is picked again.
        For Each attack As THelper.TMeleeAttack In THelper.meleeAttacks
            attack.user = Game.Player.Character
        Next
        If Not jb Then
            UI.Notify("Attention!!! The Flash script mod is disabled, enable it to use the powers...", True)
            UI.ShowSubtitle("Attention!!! The Flash script mod is disabled, enable it to use the powers...", 10000)
        End If
        Game.Player.WantedLevel = wanted
    End Sub

    Private Sub checkTimeScaleDesired()
        ' Only 0.1 and 0.2 are valid. Anything else is reset to 0.1 and saved.
        If jc <> 0.1 AndAlso jc <> 0.2 Then
            jc = 0.1
            dp.WriteINI("timeScaleDesired", "general", CStr(jc))
            mMenu.findItem("timeScaleDesired").value = CStr(jc)
        End If
    End Sub

    Private Sub dive()
        If Not fg AndAlso Not THelper.isEntOverWater(Game.Player.Character, 2) Then
            ' Diving needs 3 units of air below, more than 500 ms since the last wall contact and
            ' more than 1500 ms since the last dive. Otherwise the character is stopped dead.
            Dim canDive As Boolean = THelper.isEntInAir(Game.Player.Character, 3) AndAlso Now.Subtract(ie).TotalMilliseconds > 500 AndAlso Now.Subtract(jl).TotalMilliseconds > 1500
            If Not canDive Then
                Game.Player.Character.Velocity = Vector3.Zero
            Else
                fg = True
                fh = Game.Player.Character.Velocity * 0.75F
                ' At a coefficient of 1 and low speed, the dive drops horizontal motion and adds
                ' 1000 downward.
                If B20AA = 1 AndAlso fh.Length() < 100 Then
                    fh.Z = 0
                    fh += Vector3.WorldDown * 1000.0F
                    Game.Player.Character.Velocity = fh
                End If
                ef = Now
                canSwitchDirections = True
                fj = Now
                B8AAA = 1
                hv = 1
                dl = True
                jm = True
                jl = Now
            End If
        End If
    End Sub

    Private Function isRunStopPlaying() As Boolean
        If THelper.anim_isPlayingPedAnim(dc.dict, "rstop_l", 1) AndAlso THelper.anim_getAnimTime(dc.dict, "rstop_l") > 0.5 Then THelper.anim_stopPedAnim(dc.dict, "rstop_l", 2)
        If THelper.anim_isPlayingPedAnim(dc.dict, "rstop_r", 1) AndAlso THelper.anim_getAnimTime(dc.dict, "rstop_r") > 0.5 Then THelper.anim_stopPedAnim(dc.dict, "rstop_r", 2)
        If THelper.anim_isPlayingPedAnim(dc.dict, "wstop_l", 1) AndAlso THelper.anim_getAnimTime(dc.dict, "wstop_l") > 0.25 Then THelper.anim_stopPedAnim(dc.dict, "wstop_l", 2)
        If THelper.anim_isPlayingPedAnim(dc.dict, "wstop_r", 1) AndAlso THelper.anim_getAnimTime(dc.dict, "wstop_r") > 0.25 Then THelper.anim_stopPedAnim(dc.dict, "wstop_r", 2)
        If THelper.anim_isPlayingPedAnim(dc.dict, "wstop_l_0", 1) AndAlso THelper.anim_getAnimTime(dc.dict, "wstop_l_0") > 0.25 Then THelper.anim_stopPedAnim(dc.dict, "wstop_l_0", 2)
        If THelper.anim_isPlayingPedAnim(dc.dict, "wstop_r_0", 1) AndAlso THelper.anim_getAnimTime(dc.dict, "wstop_r_0") > 0.25 Then THelper.anim_stopPedAnim(dc.dict, "wstop_r_0", 2)
        ' Walk stops are cut after a quarter and run stops after half. Only a playing run stop, or
        ' jn, keeps this True.
        Return stopAnimActive OrElse THelper.anim_isPlayingPedAnim(dc.dict, "rstop_l", 1) OrElse THelper.anim_isPlayingPedAnim(dc.dict, "rstop_r", 1)
    End Function

End Class
