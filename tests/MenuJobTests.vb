Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native
Imports Xunit

''' <summary>Loading, the main menu, suit hotkeys, suit removal and the shared menu request, driven as the game drives them.</summary>
Public Class MenuJobTests

    <Fact>
    Public Sub LoadingReadsTheSettingsWithDefaultsAndBuildsTheMenus()
        Dim flash As TFlash = StartScript(loadBehindCheck:=False)
        File.WriteAllText(Folder & "TFlash.ini", "[general]" & vbLf & "attackMode=3" & vbLf & "bSmashVehWindows=False" & vbLf & "[keys]" & vbLf & "menuKey=F6" & vbLf)
        flash.loadScript()
        Host.RunFrame()
        Assert.True(Native.Function.Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, "move_m@generic"))
        Assert.True(Native.Function.Call(Of Boolean)(Hash.HAS_NAMED_PTFX_ASSET_LOADED, "scr_minigametennis"))
        Host.PressKey(Keys.F6)
        Dim shown As List(Of String) = MenuLines()
        For Each line As String In {"Red suit (Ctrl+D5)", "Yellow suit (Ctrl+D6)", "Smash vehicle windows: True", "Ray mode: Full", "Close"}
            Assert.Contains(line, shown)
        Next
        Assert.Equal(2, flash.mAttackMode.index)
        ' Absent keys are written back with their defaults.
        Assert.Contains("rayMode=1", Settings())
        Assert.Contains("suitHealth=500", Settings())
    End Sub

    <Fact>
    Public Sub MenuColoursAreClampedSavedIntoTheWornSuitAndRestartTheTrails()
        StartScript()
        Choose("Red suit")
        Assert.Equal({5, 0}, Part(Host.Player.Character, 3))
        Host.HoldControl(32)
        Host.HoldControl(21)
        Host.RunFrames(40)
        Dim trails As List(Of Integer) = Host.ActiveLoopedEffects.Keys.ToList()
        Assert.NotEmpty(trails)
        Choose("Ray color green", "300")
        Assert.Contains("Ray color green: 255", MenuLines())
        Assert.Contains("fxColor_g=255", Settings())
        Assert.Contains("color_g=255", File.ReadAllText(Folder & "suit_red.ini"))
        Host.RunFrame()
        Assert.NotEmpty(Host.ActiveLoopedEffects)
        Assert.Empty(trails.Intersect(Host.ActiveLoopedEffects.Keys))
        Choose("Ray color preset: Zoom")
        Assert.Contains("fxColor_R=50", Settings())
        Assert.Contains("fxColor_b=255", Settings())
        Assert.Contains("color_b=255", File.ReadAllText(Folder & "suit_red.ini"))
        Choose("Ray color preset: Flash")
        Assert.Contains("fxColor_b=50", Settings())
        Host.ReleaseControl(32)
        Host.ReleaseControl(21)
        Choose("Remove powers")
        Assert.Equal({0, 0}, Part(Host.Player.Character, 3))
        ' The skid stop that the release began is ended without the suit, and does not hold the player.
        Host.RunFrames(90)
        For Each skid As String In {"rstop_l", "rstop_r"}
            Assert.False(Native.Function.Call(Of Boolean)(Hash.IS_ENTITY_PLAYING_ANIM, Host.Player.Character, "move_m@generic", skid, 3))
        Next
    End Sub

    <Fact>
    Public Sub MenuTogglesAreSavedAndReadBackAtTheNextStart()
        StartScript()
        For Each caption As String In {"Ray mode", "Auto slow motion", "Smash vehicle windows", "Disable small ray effects", "Slow motion time scale", "Enabled", "Close"}
            Choose(caption)
        Next
        Host.RunFrame()
        Assert.Empty(Host.DrawnText)
        For Each line As String In {"rayMode=2", "tmpSpeedAmountCoef=0.2", "bSmashVehWindows=False", "bDisableSmallRayFX=True", "timeScaleDesired=0.2", "bEnabled=False"}
            Assert.Contains(line, Settings())
        Next
        Restart()
        Host.PressKey(Keys.F5)
        For Each line As String In {"Ray mode: No core rays", "Auto slow motion: False", "Smash vehicle windows: True", "Disable small ray effects: True", "Slow motion time scale: 0.2", "Enabled: False"}
            Assert.Contains(line, MenuLines())
        Next
        ' Disabled: neither the hotkey nor the menu puts a suit on.
        WearRedSuit()
        Choose("Red suit")
        Assert.Equal({0, 0}, Part(Host.Player.Character, 3))
        Assert.Contains(Host.Notifications, Function(n) n.Contains("mod is disabled"))
        ' The ray mode cycles on; the shared settings go back to their defaults.
        Choose("Ray mode")
        Assert.Contains("Ray mode: Disabled", MenuLines())
        Choose("Ray mode")
        Assert.Contains("Ray mode: Full", MenuLines())
        Choose("Auto slow motion")
        Choose("Disable small ray effects")
        Choose("Slow motion time scale")
        Assert.Contains("timeScaleDesired=0.1", Settings())
    End Sub

    <Fact>
    Public Sub CtrlAndASuitsHotkeyWearsItOrTakesItOff()
        StartScript()
        WearRedSuit()
        Assert.Equal({5, 0}, Part(Host.Player.Character, 3))
        CtrlKey(Keys.D6)
        Assert.Equal({5, 1}, Part(Host.Player.Character, 3))
        Assert.Equal({500, 500}, {Host.Player.Character.Health, Host.Player.Character.MaxHealth}) ' the swap keeps the stats
        CtrlKey(Keys.D6)
        Assert.Equal({0, 0}, Part(Host.Player.Character, 3))
    End Sub

    <Fact>
    Public Sub SuitIsRemovedOnDeathOrCharacterSwitchAndItsStatsComeBackWhenWornAgain()
        StartScript()
        Dim player As Ped = Host.Player.Character
        player.Armor = 30
        WearRedSuit()
        Assert.Equal({500, 500, 100}, {player.Health, player.MaxHealth, player.Armor})
        ' Death is looked for every 40 frames.
        player.Health = 0
        Host.RunFrames(45)
        player.Health = 200 ' the game brings the player back
        Host.RunFrames(45)
        Assert.Equal({100, 200, 30}, {player.Health, player.MaxHealth, player.Armor})
        Host.RunFor(1100)
        WearRedSuit()
        Assert.Equal({500, 500, 100}, {player.Health, player.MaxHealth, player.Armor})
        WearRedSuit() ' off: his own outfit, not the suit left on him at death
        Assert.Equal({0, 0}, Part(player, 3))
        WearRedSuit()
        Dim other As Ped = Host.SwitchCharacter()
        Host.RunFrames(2)
        Assert.Equal({100, 200}, {other.Health, other.MaxHealth})
        ' The suit is no longer worn: its hotkey puts it on the new character.
        WearRedSuit()
        Assert.Equal({5, 0}, Part(other, 3))
    End Sub

    <Fact>
    Public Sub AnotherScriptsRequestShowsTheMenu()
        StartScript()
        Dim menus As New CustomIniFile(".\scripts\menus.ini")
        menus.WriteINI("menu", "display", "OtherScript")
        Host.RunFor(1100)
        Assert.Empty(Host.DrawnText)
        Assert.Equal("OtherScript", menus.settingsGetString("menu", "display", "", False))
        menus.WriteINI("menu", "display", THelper.getScriptname())
        Host.RunFor(1100)
        Assert.Contains("Close", MenuLines())
        Assert.Equal("", menus.settingsGetString("menu", "display", "?", False))
    End Sub
End Class

''' <summary>Driving the main menu and the suits as a player does.</summary>
Friend Module MenuDriving
    ''' <summary>This frame's drawn text, without the selection mark and the position.</summary>
    Function MenuLines() As List(Of String)
        Return Host.DrawnText.Select(Function(t) t.Substring(0, t.LastIndexOf(" @")).TrimStart(">"c, " "c)).ToList()
    End Function

    ''' <summary>Opens the main menu when it is closed, moves to the item whose caption starts so and selects it; typed answers the on-screen keyboard.</summary>
    Sub Choose(caption As String, Optional typed As String = Nothing)
        If Not MenuLines().Contains("The Flash") Then Host.PressKey(Keys.F5)
        Dim want As Integer = Host.DrawnText.FindIndex(Function(t) t.TrimStart(">"c, " "c).StartsWith(caption))
        Dim at As Integer = Host.DrawnText.FindIndex(Function(t) t.StartsWith("> "))
        For i As Integer = 1 To System.Math.Abs(want - at)
            Host.PressKey(If(want > at, Keys.Down, Keys.Up))
        Next
        If typed IsNot Nothing Then Host.KeyboardAnswers.Enqueue(typed)
        Host.PressKey(Keys.Return)
    End Sub

    Sub CtrlKey(key As Keys)
        Host.KeyDown(Keys.LControlKey)
        Host.PressKey(key)
        Host.KeyUp(Keys.LControlKey)
        Host.RunFrames(2)
    End Sub

    ''' <summary>The next start of the game in the same game folder.</summary>
    Function Restart() As TFlash
        Host.NewGame()
        Dim flash As TFlash = CType(Host.StartScripts(GetType(TFlash).Assembly)(0), TFlash)
        flash.loadScript()
        Host.RunFrame()
        Return flash
    End Function

    ''' <summary>Drawable and texture of a clothing component.</summary>
    Function Part(ped As Ped, id As Integer) As Integer()
        Return {Native.Function.Call(Of Integer)(Hash.GET_PED_DRAWABLE_VARIATION, ped, id), Native.Function.Call(Of Integer)(Hash.GET_PED_TEXTURE_VARIATION, ped, id)}
    End Function
End Module
