' Stands in for the game (ScriptHookVDotNet v2 API) so the script builds and runs here; no part of the script.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA.Math

Namespace GTA

    Public MustInherit Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler

        ''' <summary>Yields to the game: frames pass for ms of real time (Wait(0) = one frame) without raising Tick.</summary>
        Public Shared Sub Wait(ms As Integer)
            Host.WaitFrames(ms)
        End Sub

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseKey(down As Boolean, e As KeyEventArgs)
            If down Then RaiseEvent KeyDown(Me, e) Else RaiseEvent KeyUp(Me, e)
        End Sub
    End Class

    Public NotInheritable Class Game
        Public Shared Property TimeScale As Single = 1

        Public Shared ReadOnly Property Player As Player
            Get
                Return Host.Player
            End Get
        End Property

        Public Shared Function IsKeyPressed(key As Keys) As Boolean
            Return Host.IsKeyHeld(key)
        End Function

        ''' <summary>The on-screen keyboard: the next answer the host queued, or Nothing (cancelled) when none is queued.</summary>
        Public Shared Function GetUserInput(defaultText As String, maxLength As Integer) As String
            If Host.KeyboardAnswers.Count = 0 Then Return Nothing
            Dim answer = Host.KeyboardAnswers.Dequeue()
            Return If(answer.Length > maxLength, answer.Substring(0, maxLength), answer)
        End Function
    End Class

    Public NotInheritable Class UI
        ''' <summary>
        ''' The blinking argument is ignored in this stub; in the game it makes the notification
        ''' blink.
        ''' </summary>
        Public Shared Sub Notify(message As String, Optional blinking As Boolean = False)
            Host.Notifications.Add(message)
        End Sub

        ''' <summary>
        ''' The duration is ignored here; the game keeps the subtitle on screen for that many
        ''' milliseconds.
        ''' </summary>
        Public Shared Sub ShowSubtitle(message As String, Optional duration As Integer = 2500)
            Host.Subtitles.Add(message)
        End Sub
    End Class

    ''' <summary>The gameplay camera: 4 m behind and 1.5 m above the player, looking along Host.CameraDirection, or the player's heading when that is zero.</summary>
    Public NotInheritable Class GameplayCamera
        ''' <summary>
        ''' A fixed 50 in this stub, where the game reports the gameplay camera's current field of
        ''' view.
        ''' </summary>
        Public Shared ReadOnly Property FieldOfView As Single = 50
        ''' <summary>
        ''' Always False here, unlike the game, which reports whether the player is looking behind.
        ''' </summary>
        Public Shared ReadOnly Property IsLookingBehind As Boolean = False

        Public Shared ReadOnly Property Direction As Vector3
            Get
                If Host.CameraDirection <> Vector3.Zero Then Return Vector3.Normalize(Host.CameraDirection)
                Return Geo.RotationToDirection(New Vector3(0, 0, Game.Player.Character.Heading))
            End Get
        End Property

        Public Shared ReadOnly Property Position As Vector3
            Get
                Return Game.Player.Character.Position - Direction * 4 + Vector3.WorldUp * 1.5F
            End Get
        End Property

        Public Shared ReadOnly Property Rotation As Vector3
            Get
                Return Geo.DirectionToRotation(Direction)
            End Get
        End Property

        ''' <summary>
        ''' Does nothing in this stub; in the game it shakes the gameplay camera with the given type
        ''' and amplitude.
        ''' </summary>
        Public Shared Sub Shake(shakeType As CameraShake, amplitude As Single)
        End Sub

        ''' <summary>
        ''' Does nothing here; in the game it ends any shake started on the gameplay camera.
        ''' </summary>
        Public Shared Sub StopShaking()
        End Sub
    End Class

    ''' <summary>A scripted camera; nothing is rendered, World.RenderingCamera only records which one is on.</summary>
    Public NotInheritable Class Camera
        Public Property Rotation As Vector3
        Public Property FieldOfView As Single
        Private _position As Vector3
        Private attachedTo As Entity
        Private attachOffset As Vector3

        Friend Sub New(position As Vector3, rotation As Vector3, fov As Single)
            _position = position
            Me.Rotation = rotation
            FieldOfView = fov
        End Sub

        Public Property Position As Vector3
            Get
                If Entity.Exists(attachedTo) Then Return attachedTo.GetOffsetInWorldCoords(attachOffset)
                Return _position
            End Get
            Set(value As Vector3)
                _position = value
                attachedTo = Nothing
            End Set
        End Property

        Public Property Direction As Vector3
            Get
                Return Geo.RotationToDirection(Rotation)
            End Get
            Set(value As Vector3)
                Rotation = Geo.DirectionToRotation(value)
            End Set
        End Property

        Public Sub AttachTo(entity As Entity, offset As Vector3)
            attachedTo = entity
            attachOffset = offset
        End Sub

        Public Sub StopPointing()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub; in the game it destroys the scripted camera.
        ''' </summary>
        Public Sub Destroy()
        End Sub

        Public Shared Operator =(a As Camera, b As Camera) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As Camera, b As Camera) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Structure RaycastResult
        Public ReadOnly Property DitHitAnything As Boolean
        Public ReadOnly Property HitEntity As Entity
        Public ReadOnly Property HitCoords As Vector3
        Public ReadOnly Property SurfaceNormal As Vector3

        Friend Sub New(coords As Vector3, normal As Vector3, entity As Entity)
            DitHitAnything = True
            HitCoords = coords
            SurfaceNormal = normal
            HitEntity = entity
        End Sub

        Public ReadOnly Property DitHitEntity As Boolean
            Get
                Return HitEntity IsNot Nothing
            End Get
        End Property
    End Structure

    Public NotInheritable Class World
        Public Shared Property RenderingCamera As Camera

        Public Shared Function CreateCamera(position As Vector3, rotation As Vector3, fieldOfView As Single) As Camera
            Return New Camera(position, rotation, fieldOfView)
        End Function

        ''' <summary>As in the game, a model that is not valid (hash 0) gives Nothing.</summary>
        Public Shared Function CreateProp(model As Model, position As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Prop
            If model.Hash = 0 Then Return Nothing
            If placeOnGround Then position.Z = Host.RestZ(position, 0)
            Return New Prop(model, position)
        End Function

        Public Shared Function GetNearbyPeds(position As Vector3, radius As Single) As Ped()
            Return Nearby(Of Ped)(position, radius)
        End Function

        Public Shared Function GetNearbyVehicles(position As Vector3, radius As Single) As Vehicle()
            Return Nearby(Of Vehicle)(position, radius)
        End Function

        Public Shared Function GetNearbyProps(position As Vector3, radius As Single) As Prop()
            Return Nearby(Of Prop)(position, radius)
        End Function

        Private Shared Function Nearby(Of T As Entity)(position As Vector3, radius As Single) As T()
            Return Host.Entities.Values.OfType(Of T)().Where(Function(e) e.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        Public Shared Function Raycast(source As Vector3, target As Vector3, options As IntersectOptions, Optional ignoreEntity As Entity = Nothing) As RaycastResult
            Return Geo.Cast(source, target, 0, options, ignoreEntity)
        End Function

        Public Shared Function RaycastCapsule(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions, Optional ignoreEntity As Entity = Nothing) As RaycastResult
            Return Geo.Cast(source, target, radius, options, ignoreEntity)
        End Function

        ''' <summary>
        ''' Draws nothing in this stub; in the game it lights the area around the position for the
        ''' current frame.
        ''' </summary>
        Public Shared Sub DrawLightWithRange(position As Vector3, color As Color, range As Single, intensity As Single)
        End Sub

        ''' <summary>
        ''' Only counts the call, which tests read back as Host.DrawnMarkers; in the game it draws
        ''' the marker for the current frame.
        ''' </summary>
        Public Shared Sub DrawMarker(type As MarkerType, pos As Vector3, dir As Vector3, rot As Vector3, scale As Vector3, color As Color)
            Host.DrawnMarkers += 1
        End Sub
    End Class

    ''' <summary>Rotations (degrees, GTA order) and the shape tests: map = ground z 0 and the host's walls, entities = spheres.</summary>
    Friend Module Geo
        Private Const Rad As Double = System.Math.PI / 180

        Function RotationToDirection(rot As Vector3) As Vector3
            Dim z = rot.Z * Rad, x = rot.X * Rad
            Return New Vector3(CSng(-System.Math.Sin(z) * System.Math.Cos(x)), CSng(System.Math.Cos(z) * System.Math.Cos(x)), CSng(System.Math.Sin(x)))
        End Function

        Function DirectionToRotation(dir As Vector3) As Vector3
            Dim d = Vector3.Normalize(dir)
            Return New Vector3(CSng(System.Math.Asin(d.Z) / Rad), 0, CSng(System.Math.Atan2(-d.X, d.Y) / Rad))
        End Function

        ''' <summary>Turns v by rot: roll about Y, then pitch about X, then yaw about Z (inverse: the reverse).</summary>
        Function Rotate(v As Vector3, rot As Vector3, Optional inverse As Boolean = False) As Vector3
            Dim s = If(inverse, -Rad, Rad)
            Dim p = rot.X * s, r = rot.Y * s, y = rot.Z * s
            If inverse Then Return Turn(Turn(Turn(v, y, 2), p, 0), r, 1)
            Return Turn(Turn(Turn(v, r, 1), p, 0), y, 2)
        End Function

        Private Function Turn(v As Vector3, a As Double, axis As Integer) As Vector3
            Dim c = CSng(System.Math.Cos(a)), s = CSng(System.Math.Sin(a))
            Select Case axis
                Case 0 : Return New Vector3(v.X, v.Y * c - v.Z * s, v.Y * s + v.Z * c)
                Case 1 : Return New Vector3(v.X * c + v.Z * s, v.Y, -v.X * s + v.Z * c)
                Case Else : Return New Vector3(v.X * c - v.Y * s, v.X * s + v.Y * c, v.Z)
            End Select
        End Function

        ''' <summary>The nearest hit along a to b of a sphere of radius r (0 = a ray). Flags: 1 map, 2 vehicles, 4|8 peds, 16 props.</summary>
        Function Cast(a As Vector3, b As Vector3, r As Single, options As IntersectOptions, ignore As Entity) As RaycastResult
            Dim d = b - a, flags = CInt(options)
            Dim best As Single = 2, normal As Vector3, hit As Entity = Nothing
            If (flags And 1) <> 0 Then
                If a.Z >= r AndAlso b.Z < r Then best = (a.Z - r) / (a.Z - b.Z) : normal = Vector3.WorldUp
                Dim grow = New Vector3(r, r, r)
                For Each w In Host.Walls
                    Dim t As Single, n As Vector3
                    If HitBox(a, d, w(0) - grow, w(1) + grow, t, n) AndAlso t < best Then best = t : normal = n
                Next
            End If
            For Each e In Host.Entities.Values
                Dim kind = If(TypeOf e Is Ped, 12, If(TypeOf e Is Vehicle, 2, 16))
                If e Is ignore OrElse Not e.HasCollision OrElse (flags And kind) = 0 Then Continue For
                Dim t = HitSphere(a, d, e.Position, e.Radius + r)
                If t < best Then best = t : hit = e : normal = Vector3.Normalize(a + d * t - e.Position)
            Next
            If best > 1 Then Return New RaycastResult()
            Return New RaycastResult(a + d * best - normal * r, normal, hit)
        End Function

        Private Function HitSphere(a As Vector3, d As Vector3, center As Vector3, radius As Single) As Single
            Dim dd = Vector3.Dot(d, d)
            Dim t0 = If(dd = 0, 0, System.Math.Max(0, System.Math.Min(1, Vector3.Dot(center - a, d) / dd)))
            Dim dist = (a + d * t0 - center).Length()
            If dist > radius Then Return 2
            If dd = 0 Then Return 0
            Return CSng(System.Math.Max(0, t0 - System.Math.Sqrt(radius * radius - dist * dist) / System.Math.Sqrt(dd)))
        End Function

        ''' <summary>Segment a + d*t (t in 0..1) against a box, by slabs; t and n are the entry point and face.</summary>
        Private Function HitBox(a As Vector3, d As Vector3, mn As Vector3, mx As Vector3, ByRef t As Single, ByRef n As Vector3) As Boolean
            Dim o = {a.X, a.Y, a.Z}, v = {d.X, d.Y, d.Z}, lo = {mn.X, mn.Y, mn.Z}, hi = {mx.X, mx.Y, mx.Z}
            Dim tMin = 0F, tMax = 1F
            n = Vector3.Zero
            For i = 0 To 2
                If System.Math.Abs(v(i)) < 0.000001F Then
                    If o(i) < lo(i) OrElse o(i) > hi(i) Then Return False
                    Continue For
                End If
                Dim t1 = (lo(i) - o(i)) / v(i), t2 = (hi(i) - o(i)) / v(i), face = -1.0F
                If t1 > t2 Then
                    Dim x = t1 : t1 = t2 : t2 = x : face = 1
                End If
                If t1 > tMin Then
                    tMin = t1
                    Dim f = {0F, 0F, 0F}
                    f(i) = face
                    n = New Vector3(f(0), f(1), f(2))
                End If
                tMax = System.Math.Min(tMax, t2)
                If tMin > tMax Then Return False
            Next
            t = tMin
            Return True
        End Function
    End Module

End Namespace
