Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Xunit

''' <summary>The rules under the menu jobs: the INI file, the menu, the suits and the typed colours.</summary>
Public Class MenuRuleTests

    ''' <summary>
    ''' The file sits in a fresh folder that does not exist yet. The first read therefore shows that
    ''' a missing file yields the default, and that with False as the last argument nothing is
    ''' created.
    ''' </summary>
    <Fact>
    Public Sub IniGivesDefaultsForWhatIsMissingAndWritesTheKeyIntoItsSectionKeepingTheRest()
        Dim name As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "s.ini")
        Dim ini As New CustomIniFile(name)
        Assert.Equal(7, ini.settingsGetInt32("k", "s", 7, False))
        Assert.False(File.Exists(name))
        Directory.CreateDirectory(Path.GetDirectoryName(name))
        ' One file covers each case: a leading comment line, a blank line between sections, and
        ' "0,2". That value is not an integer, so the Int32 read falls back to 5, while the Double
        ' read parses it as 0.2.
        File.WriteAllText(name, "; note" & vbLf & "[one]" & vbLf & "a=1" & vbLf & vbLf & "[two]" & vbLf & "a=2" & vbLf & "f=0,2" & vbLf)
        ' A key that is absent from an existing section also returns the default.
        Assert.Equal("d", ini.settingsGetString("k", "one", "d", False))
        Assert.Equal(5, ini.settingsGetInt32("f", "two", 5, False))
        Assert.Equal(0.2, ini.settingsGetDouble("f", "two", 1, False))
        ini.WriteINI("a", "one", "9")
        ini.WriteINI("b", "one", "3")
        ini.WriteINIBool("c", "three", True)
        Assert.True(ini.settingsGetBool("z", "two", True, True))
        ' a=1 is replaced in place and b lands after the last key of [one], ahead of the blank
        ' line. z closes [two] because settingsGetBool got True and wrote it back, and [three] is
        ' appended after a blank line. The comment and the original blank line survive.
        Assert.Equal("; note|[one]|a=9|b=3||[two]|a=2|f=0,2|z=True||[three]|c=True", String.Join("|", File.ReadAllLines(name)))
    End Sub

    <Fact>
    Public Sub MenuMovesWithinItsItemsAndSelectsOnlyWhileOpen()
        Dim menu As New TMenu("t", Keys.F5)
        menu.addItem("a", "A", "")
        menu.addItem("b", "B", "")
        menu.addItem("close", "Close", "")
        ' While the menu is closed, navigation and Enter are ignored and report none.
        Assert.Equal(TMenu.menuResult.none, menu.keyDown(Keys.Down))
        Assert.Equal(TMenu.menuResult.none, menu.keyDown(Keys.Enter))
        Assert.Equal(0, menu.index)
        menu.keyDown(Keys.F5)
        menu.keyDown(Keys.Up)
        Assert.Equal(0, menu.index)
        ' Up at the first item stays at 0, and four Downs over three items stop at index 2, so the
        ' index clamps rather than wraps.
        For i As Integer = 1 To 4
            menu.keyDown(Keys.Down)
        Next
        Assert.Equal(TMenu.menuResult.selectItem, menu.keyDown(Keys.Enter))
        Assert.Equal("close", menu.selectedItem().name)
        Assert.False(menu.bMenuOn)
        ' Choosing the item named close shuts the menu. Reopening keeps index 2, so one Up lands
        ' on b, and choosing b leaves the menu open.
        menu.keyDown(Keys.F5)
        menu.keyDown(Keys.Up)
        Assert.Equal(TMenu.menuResult.selectItem, menu.keyDown(Keys.Enter))
        Assert.Equal("b", menu.selectedItem().name)
        Assert.True(menu.bMenuOn)
    End Sub

    ''' <summary>Nothing: the on-screen keyboard is cancelled.</summary>
    <Theory>
    <InlineData("-5", 0)>
    <InlineData("abc", 100)>
    <InlineData("", 100)>
    <InlineData(Nothing, 100)>
    Public Sub TypedColourIsClampedAndAnythingButANumberKeepsIt(typed As String, saved As Integer)
        ' A negative entry is clamped to 0, while text, an empty entry and a cancelled keyboard
        ' keep 100. The menu line and the fxColor_g setting both show the result.
        StartScript()
        Choose("Ray color green", typed)
        Assert.Contains("Ray color green: " & saved, MenuLines())
        Assert.Contains("fxColor_g=" & saved, Settings())
        Choose("Ray color preset: Flash")
    End Sub

    <Fact>
    Public Sub SuitsAreFoundByHotkeyAndTheOutfitComesBackAfterASwapAndRemoval()
        ' Suits are read from the shipped folder with no script started. D5 and D6 map to the red
        ' and yellow suits, and D7 maps to none.
        Dim suits As New TSuitClass(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Folder))
        Dim red As TSuitClass.TSuit = suits.getSuitForHotkey(Keys.D5)
        Dim yellow As TSuitClass.TSuit = suits.getSuitForHotkey(Keys.D6)
        Assert.Equal({"Red suit", "Yellow suit"}, {red.name, yellow.name})
        Assert.Null(suits.getSuitForHotkey(Keys.D7))
        Host.NewGame()
        Dim ped As Ped = Host.CreatePed(Vector3.Zero)
        ' Component 3 is set to drawable 2, texture 1 before any suit. The check at 84 then shows
        ' this outfit comes back once the yellow suit, equipped after the red one was removed, is
        ' removed too.
        Native.Function.Call(Hash.SET_PED_COMPONENT_VARIATION, ped, 3, 2, 1, 0)
        red.equip(ped, False, True, True)
        red.removeSuitParts(True, False)
        yellow.equip(ped, False, False, True)
        ' Both suits use drawable 5 for component 3 and differ only in texture: yellow reads 5,1
        ' and red 5,0.
        Assert.Equal({5, 1}, Part(ped, 3))
        yellow.removeSuitParts(True, True)
        Assert.Equal({2, 1}, Part(ped, 3))
        Assert.Null(yellow.user)
        ' On death the parts stay on; only the user is dropped.
        red.equip(ped, False, True, True)
        red.removeSuitParts(False, False)
        Assert.Equal({5, 0}, Part(ped, 3))
        Assert.Null(red.user)
    End Sub
End Class
