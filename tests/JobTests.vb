Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Xunit

''' <summary>One test a job of the script, driven as the game drives it: Tick, keys, controls.</summary>
Public Class JobTests

    ''' <summary>
    ''' When the script reports that the mod is not activated, it must stay idle: neither Ctrl+D5
    ''' nor F5 draws any text, and no TFlash.ini is written.
    ''' </summary>
    <Fact>
    Public Sub ActivationRefusedLeavesTheScriptIdle()
        StartScript(loadBehindCheck:=False)
        Host.RunFrames(3)
        Assert.Contains(Host.Notifications, Function(n) n.Contains("mod is not activated"))
        Host.KeyDown(Keys.LControlKey)
        Host.PressKey(Keys.D5)
        Host.KeyUp(Keys.LControlKey)
        Host.PressKey(Keys.F5)
        Assert.Empty(Host.DrawnText)
        Assert.False(IO.File.Exists(Folder & "TFlash.ini"))
    End Sub

    ''' <summary>
    ''' A single D2 press must show the Tornado subtitle and also save attackMode=2 to the settings.
    ''' </summary>
    <Fact>
    Public Sub AttackModeHotkeySavesAndShowsTheMode()
        StartScript()
        WearRedSuit()
        Host.PressKey(Keys.D2)
        Assert.Contains("Attack mode: Tornado", Host.Subtitles)
        Assert.Contains("attackMode=2", Settings())
    End Sub
End Class
