Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the script the way the game does, in a fresh game folder holding a copy of the
''' repository's scripts folder, and begins behind the activation check by calling the loading
''' step that md() runs after it.
''' </summary>
Public Module TestGame
    Public Const Folder As String = "scripts/The Flash Files/"

    Public Function StartScript(Optional loadBehindCheck As Boolean = True) As TFlash
        Dim shipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Folder)
        Dim game As String = Path.Combine(Path.GetTempPath(), "tflash-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(game, Folder))
        For Each f As String In Directory.GetFiles(shipped)
            File.Copy(f, Path.Combine(game, Folder, Path.GetFileName(f)))
        Next
        Environment.CurrentDirectory = game
        Host.NewGame()
        Host.CameraDirection = Vector3.WorldNorth
        Dim flash As TFlash = CType(Host.StartScripts(GetType(TFlash).Assembly)(0), TFlash)
        If loadBehindCheck Then flash.loadScript()
        Host.RunFrame()
        Return flash
    End Function

    Public Function Settings() As String
        Return File.ReadAllText(Folder & "TFlash.ini")
    End Function

    ''' <summary>Ctrl + the red suit's hotkey.</summary>
    Public Sub WearRedSuit()
        Host.KeyDown(Keys.LControlKey)
        Host.PressKey(Keys.D5)
        Host.KeyUp(Keys.LControlKey)
        Host.RunFrames(2)
    End Sub
End Module
