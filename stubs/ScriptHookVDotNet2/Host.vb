' Stands in for the game (ScriptHookVDotNet v2 API) so the script builds and runs here; no part of the script.
' Host is the game's side, for the host example and the tests: the world, the frames, the input and what the screen shows.
Imports System.Windows.Forms
Imports GTA.Math

Namespace GTA

    Public NotInheritable Class Host
        ' What the screen shows: all so far, or (DrawnText, DrawnLines, DrawnMarkers) the last frame's.
        Public Shared ReadOnly Property Notifications As New List(Of String)
        Public Shared ReadOnly Property Subtitles As New List(Of String)
        Public Shared ReadOnly Property DrawnText As New List(Of String)
        Public Shared Property DrawnLines As Integer
        Public Shared Property DrawnMarkers As Integer
        ''' <summary>Running looped particle effects: handle -> effect name.</summary>
        Public Shared ReadOnly Property ActiveLoopedEffects As New Dictionary(Of Integer, String)
        ''' <summary>Sounds playing under an id: id -> sound name.</summary>
        Public Shared ReadOnly Property PlayingSounds As New Dictionary(Of Integer, String)
        Public Shared ReadOnly Property ScreenEffects As New List(Of String)
        Public Shared ReadOnly Property KeyboardAnswers As New Queue(Of String)
        Public Shared Property UsingController As Boolean
        ''' <summary>Seconds every animation lasts at speed 1.</summary>
        Public Shared Property AnimationLength As Single = 1
        ''' <summary>Where the gameplay camera looks; zero = along the player's heading.</summary>
        Public Shared Property CameraDirection As Vector3
        Public Shared ReadOnly Property Player As Player

        Friend Shared ReadOnly Entities As New Dictionary(Of Integer, Entity)
        Friend Shared ReadOnly Walls As New List(Of Vector3())
        Friend Shared ReadOnly Loaded As New HashSet(Of String)
        Friend Shared ReadOnly EffectOwner As New Dictionary(Of Integer, Integer)
        Friend Shared ReadOnly HeldKeys As New HashSet(Of Keys)
        Friend Shared ReadOnly Held, JustPressed, Disabled, ReleaseNext As New HashSet(Of Integer)
        Friend Shared MouseX, MouseY As Single
        Friend Shared TextEntry As String = ""
        Friend Shared GameTime, DeathTime As Double
        Private Shared waterMin, waterMax As Vector2
        Private Shared waterHeight As Single
        Private Shared hasWater As Boolean
        Private Shared lastId As Integer
        Private Shared lastFrame As Date
        Private Shared ReadOnly scripts As New List(Of Script)
        Private Const InputEnter As Integer = 23

        Shared Sub New()
            NewGame()
        End Sub

        ''' <summary>A fresh world with only the player (at (0, 0, 1), health 200 of 200), time scale 1, empty records, nothing held.</summary>
        Public Shared Sub NewGame()
            Entities.Clear() : Walls.Clear() : Loaded.Clear() : EffectOwner.Clear() : scripts.Clear()
            HeldKeys.Clear() : Held.Clear() : JustPressed.Clear() : Disabled.Clear() : ReleaseNext.Clear()
            Notifications.Clear() : Subtitles.Clear() : DrawnText.Clear() : KeyboardAnswers.Clear()
            ActiveLoopedEffects.Clear() : PlayingSounds.Clear() : ScreenEffects.Clear()
            DrawnLines = 0 : DrawnMarkers = 0 : MouseX = 0 : MouseY = 0
            UsingController = False : AnimationLength = 1 : CameraDirection = Vector3.Zero
            hasWater = False : GameTime = 0 : DeathTime = -1 : lastFrame = Now
            Game.TimeScale = 1
            World.RenderingCamera = Nothing
            _Player = New Player(New Ped(New Model("player_zero"), New Vector3(0, 0, 1)))
        End Sub

        ''' <summary>As a character switch in the game: the player takes a new character where the old one stands; the old one stays as a ped.</summary>
        Public Shared Function SwitchCharacter(Optional modelName As String = "player_one") As Ped
            _Player = New Player(New Ped(New Model(modelName), Player.Character.Position)) With {.WantedLevel = Player.WantedLevel}
            Return Player.Character
        End Function

        Public Shared Function CreatePed(position As Vector3, Optional human As Boolean = True, Optional cop As Boolean = False) As Ped
            Return New Ped(New Model(If(cop, "s_m_y_cop_01", If(human, "a_m_y_genstreet_01", "a_c_deer"))), position)
        End Function

        Public Shared Function CreateVehicle(position As Vector3, Optional modelName As String = "sultan", Optional withDriver As Boolean = True) As Vehicle
            Dim v = New Vehicle(New Model(modelName), position)
            If withDriver Then CreatePed(position).EnterVehicle(v, VehicleSeat.Driver)
            Return v
        End Function

        ''' <summary>A box of map geometry (a wall) for raycasts and to stand on.</summary>
        Public Shared Sub AddWall(min As Vector3, max As Vector3)
            Walls.Add({min, max})
        End Sub

        Public Shared Sub SetWater(min As Vector2, max As Vector2, height As Single)
            waterMin = min : waterMax = max : waterHeight = height : hasWater = True
        End Sub

        ''' <summary>Creates every class of the assembly that inherits Script, as the game does when it loads a script.</summary>
        Public Shared Function StartScripts(asm As Reflection.Assembly) As List(Of Script)
            Dim started As New List(Of Script)
            For Each t In asm.GetTypes()
                If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(Script).IsAssignableFrom(t) Then started.Add(DirectCast(Activator.CreateInstance(t), Script))
            Next
            scripts.AddRange(started)
            Return started
        End Function

        ''' <summary>One frame, about 16 ms after the last: the world moves, each script gets Tick, then this frame's input edges end.</summary>
        Public Shared Sub RunFrame()
            NextFrame()
            Try
                For Each s In scripts.ToArray()
                    s.RaiseTick()
                Next
            Finally
                EndFrame()
            End Try
        End Sub

        Public Shared Sub RunFrames(n As Integer)
            For i = 1 To n
                RunFrame()
            Next
        End Sub

        Public Shared Sub RunFor(ms As Integer)
            Dim until = Now.AddMilliseconds(ms)
            Do
                RunFrame()
            Loop While Now < until
        End Sub

        ''' <summary>Script.Wait: frames pass for ms of real time (at least one) without Tick.</summary>
        Friend Shared Sub WaitFrames(ms As Integer)
            Dim until = Now.AddMilliseconds(ms)
            Do
                NextFrame()
                EndFrame()
            Loop While Now < until
        End Sub

        Private Shared Sub NextFrame()
            Dim pause = 16 - (Now - lastFrame).TotalMilliseconds
            If pause > 0 Then Threading.Thread.Sleep(CInt(pause))
            Dim dt = CSng(System.Math.Min(0.1, (Now - lastFrame).TotalSeconds)) * Game.TimeScale
            lastFrame = Now
            DrawnText.Clear() : DrawnLines = 0 : DrawnMarkers = 0
            GameTime += dt * 1000
            ' The game's own answer to INPUT_ENTER: the player gets out of a vehicle.
            If JustPressed.Contains(InputEnter) AndAlso Not IsDisabled(InputEnter) Then Player.Character.LeaveVehicle()
            For Each e In Entities.Values.ToArray()
                e.Step(dt)
            Next
            If Player.Character.IsDead AndAlso DeathTime < 0 Then DeathTime = GameTime
        End Sub

        Private Shared Sub EndFrame()
            JustPressed.Clear() : Disabled.Clear()
            MouseX = 0 : MouseY = 0
            For Each c In ReleaseNext
                Held.Remove(c)
            Next
            ReleaseNext.Clear()
        End Sub

        ''' <summary>Holds the key and raises KeyDown on each script.</summary>
        Public Shared Sub KeyDown(key As Keys)
            HeldKeys.Add(key)
            RaiseKey(True, key)
        End Sub

        Public Shared Sub KeyUp(key As Keys)
            HeldKeys.Remove(key)
            RaiseKey(False, key)
        End Sub

        ''' <summary>KeyDown, one frame, KeyUp.</summary>
        Public Shared Sub PressKey(key As Keys)
            KeyDown(key)
            RunFrame()
            KeyUp(key)
        End Sub

        Private Shared Sub RaiseKey(down As Boolean, key As Keys)
            Dim data = key
            If IsKeyHeld(Keys.ControlKey) Then data = data Or Keys.Control
            If IsKeyHeld(Keys.ShiftKey) Then data = data Or Keys.Shift
            If IsKeyHeld(Keys.Menu) Then data = data Or Keys.Alt
            For Each s In scripts.ToArray()
                s.RaiseKey(down, New KeyEventArgs(data))
            Next
        End Sub

        ''' <summary>As in Windows, either side of a modifier counts for ControlKey, ShiftKey and Menu.</summary>
        Friend Shared Function IsKeyHeld(key As Keys) As Boolean
            Select Case key
                Case Keys.ControlKey : Return HeldKeys.Overlaps({Keys.ControlKey, Keys.LControlKey, Keys.RControlKey})
                Case Keys.ShiftKey : Return HeldKeys.Overlaps({Keys.ShiftKey, Keys.LShiftKey, Keys.RShiftKey})
                Case Keys.Menu : Return HeldKeys.Overlaps({Keys.Menu, Keys.LMenu, Keys.RMenu})
            End Select
            Return HeldKeys.Contains(key)
        End Function

        ''' <summary>Holds a control (INPUT_* index): just pressed on the next frame.</summary>
        Public Shared Sub HoldControl(index As Integer)
            If Held.Add(index) Then JustPressed.Add(index)
        End Sub

        Public Shared Sub ReleaseControl(index As Integer)
            Held.Remove(index)
        End Sub

        ''' <summary>Just pressed on the next frame, held that one frame, released after it.</summary>
        Public Shared Sub PressControl(index As Integer)
            HoldControl(index)
            ReleaseNext.Add(index)
        End Sub

        ''' <summary>Mouse movement for the next frame (GET_DISABLED_CONTROL_NORMAL of LOOK_LR = 1 and LOOK_UD = 2).</summary>
        Public Shared Sub MoveMouse(dx As Single, dy As Single)
            MouseX = dx : MouseY = dy
        End Sub

        Friend Shared Function IsDisabled(control As Integer) As Boolean
            Return Disabled.Contains(control)
        End Function

        Friend Shared Function Register(e As Entity) As Integer
            Dim id = NewId()
            Entities(id) = e
            Return id
        End Function

        Friend Shared Function NewId() As Integer
            lastId += 1
            Return lastId
        End Function

        ''' <summary>Height of the map under (x, y) at or below z: the ground (0) or the top of a wall.</summary>
        Friend Shared Function GroundZ(x As Single, y As Single, z As Single) As Single
            Dim g = 0F
            For Each w In Walls
                If x >= w(0).X AndAlso x <= w(1).X AndAlso y >= w(0).Y AndAlso y <= w(1).Y AndAlso w(1).Z <= z Then g = System.Math.Max(g, w(1).Z)
            Next
            Return g
        End Function

        ''' <summary>Whether p, restHeight above its bottom, is inside a wall below the wall's top.</summary>
        Friend Shared Function InWall(p As Vector3, restHeight As Single) As Boolean
            For Each w In Walls
                If p.X > w(0).X AndAlso p.X < w(1).X AndAlso p.Y > w(0).Y AndAlso p.Y < w(1).Y AndAlso p.Z > w(0).Z AndAlso p.Z - restHeight < w(1).Z Then Return True
            Next
            Return False
        End Function

        Friend Shared Function WaterAt(p As Vector3, ByRef height As Single) As Boolean
            height = waterHeight
            Return hasWater AndAlso p.X >= waterMin.X AndAlso p.X <= waterMax.X AndAlso p.Y >= waterMin.Y AndAlso p.Y <= waterMax.Y
        End Function

        ''' <summary>The lowest Z an entity at p can have: rest height above the ground, or afloat at the water surface.</summary>
        Friend Shared Function RestZ(p As Vector3, restHeight As Single) As Single
            Dim z = GroundZ(p.X, p.Y, p.Z - restHeight + 0.5F) + restHeight
            Dim h As Single
            If WaterAt(p, h) AndAlso h > z Then z = h
            Return z
        End Function

        ''' <summary>GET_HASH_KEY: Jenkins one-at-a-time over the lower-cased text.</summary>
        Friend Shared Function Joaat(text As String) As UInteger
            Dim h As ULong = 0
            For Each c In If(text, "").ToLowerInvariant()
                h = (h + CULng(AscW(c))) And &HFFFFFFFFUL
                h = (h + (h << 10)) And &HFFFFFFFFUL
                h = h Xor (h >> 6)
            Next
            h = (h + (h << 3)) And &HFFFFFFFFUL
            h = h Xor (h >> 11)
            h = (h + (h << 15)) And &HFFFFFFFFUL
            Return CUInt(h)
        End Function

        Friend Shared Function ToInt(u As UInteger) As Integer
            Return BitConverter.ToInt32(BitConverter.GetBytes(u), 0)
        End Function
    End Class

End Namespace
