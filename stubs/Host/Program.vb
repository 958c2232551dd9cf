' The host example: stands in for the game (ScriptHookVDotNet v2) around the script; no part of the script.
' It sets up a small scene, starts the script's classes and turns typed commands into input, about 60 frames a second.
' Run it from the repository root: MONO_IOMAP=all mono stubs/Host/bin/Debug/net48/Host.exe
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math

Module Program
    Private controlEnum As Type ' the script's INPUT_* enum
    Private shownNotifications, shownSubtitles As Integer

    Sub Main()
        Host.NewGame()
        Host.CameraDirection = Vector3.WorldNorth ' the camera looks north, whatever the player's heading
        Host.CreatePed(New Vector3(3, 8, 1))
        Host.CreatePed(New Vector3(-4, 12, 1))
        Dim hostile = Host.CreatePed(New Vector3(0, 18, 1))
        hostile.Weapons.Give(WeaponHash.Pistol, 100, True, True)
        hostile.Task.FightAgainst(Game.Player.Character)
        Host.CreateVehicle(New Vector3(6, 25, 0.5F))
        World.CreateProp(New Model("prop_bin_01a"), New Vector3(-3, 5, 0), False, True)
        Host.AddWall(New Vector3(-20, 40, 0), New Vector3(20, 41, 10))
        Host.SetWater(New Vector2(-50, 60), New Vector2(50, 160), 2)
        Dim scriptAssembly = GetType(TFlash).Assembly
        controlEnum = scriptAssembly.GetTypes().FirstOrDefault(Function(t) t.IsEnum AndAlso t.Name = "controls")
        Host.StartScripts(scriptAssembly)
        Console.WriteLine("Commands: press|hold|release <Keys name or INPUT_*>, mouse <dx> <dy>, controller, keyboard, answer <text>, frames <n>, show, quit")
        RunFrames(30)
        Show()
        Do
            Console.Write("> ")
            Dim line = Console.ReadLine()
            If line Is Nothing Then Exit Do
            Dim words = line.Trim().Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Continue Do
            Dim command = words(0).ToLowerInvariant(), arg = If(words.Length > 1, words(1).Trim(), "")
            Try
                Select Case command
                    Case "press", "hold", "release" : Input(command, arg)
                    Case "mouse" : Dim d = arg.Split(" "c) : Host.MoveMouse(CSng(d(0)), CSng(d(1)))
                    Case "controller", "keyboard" : Host.UsingController = command = "controller"
                    Case "answer" : Host.KeyboardAnswers.Enqueue(arg)
                    Case "frames" : RunFrames(CInt(arg)) : Show() : Continue Do
                    Case "show" : Show() : Continue Do
                    Case "quit" : Exit Do
                    Case Else : Console.WriteLine("unknown command") : Continue Do
                End Select
                RunFrames(5)
                Show()
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>A control by its INPUT_* name (or INPUT_number), else a key by its Keys name.</summary>
    Private Sub Input(command As String, name As String)
        If name.StartsWith("INPUT_", StringComparison.OrdinalIgnoreCase) Then
            Dim index As Integer
            If Not Integer.TryParse(name.Substring(6), index) Then index = CInt([Enum].Parse(controlEnum, name, True))
            If command = "press" Then Host.PressControl(index) Else If command = "hold" Then Host.HoldControl(index) Else Host.ReleaseControl(index)
        Else
            Dim key = CType([Enum].Parse(GetType(Keys), name, True), Keys)
            If command = "press" Then Host.PressKey(key) Else If command = "hold" Then Host.KeyDown(key) Else Host.KeyUp(key)
        End If
    End Sub

    ''' <summary>Frames in real time; a script's error is shown, as the game logs it.</summary>
    Private Sub RunFrames(n As Integer)
        For i = 1 To n
            Try
                Host.RunFrame()
            Catch ex As Exception
                Console.WriteLine("script error: " & ex.GetBaseException().Message)
            End Try
        Next
    End Sub

    ''' <summary>The screen: new notifications and subtitles, the last frame's text, the player, the time scale.</summary>
    Private Sub Show()
        For i = shownNotifications To Host.Notifications.Count - 1
            Console.WriteLine("notification: " & Host.Notifications(i))
        Next
        For i = shownSubtitles To Host.Subtitles.Count - 1
            Console.WriteLine("subtitle: " & Host.Subtitles(i))
        Next
        shownNotifications = Host.Notifications.Count
        shownSubtitles = Host.Subtitles.Count
        For Each drawn In Host.DrawnText
            Console.WriteLine("text: " & drawn)
        Next
        Dim p = Game.Player.Character
        Console.WriteLine("player at {0}, speed {1:0.0}, health {2}/{3}; time scale {4:0.00}", p.Position, p.Velocity.Length(), p.Health, p.MaxHealth, Game.TimeScale)
    End Sub
End Module
