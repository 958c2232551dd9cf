' Stands in for the game (ScriptHookVDotNet v2 API) so the script builds and runs here; no part of the script.
' GTA axes: X right/east, Y forward/north, Z up.
Namespace GTA.Math

    Public Structure Vector3
        Public X, Y, Z As Single
        Private Shared ReadOnly Rnd As New System.Random()

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3 = New Vector3(0, 0, 0)
        Public Shared ReadOnly Property WorldUp As Vector3 = New Vector3(0, 0, 1)
        Public Shared ReadOnly Property WorldDown As Vector3 = New Vector3(0, 0, -1)
        Public Shared ReadOnly Property WorldNorth As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property RelativeRight As Vector3 = New Vector3(1, 0, 0)
        Public Shared ReadOnly Property RelativeLeft As Vector3 = New Vector3(-1, 0, 0)
        Public Shared ReadOnly Property RelativeFront As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property RelativeBack As Vector3 = New Vector3(0, -1, 0)
        Public Shared ReadOnly Property RelativeTop As Vector3 = New Vector3(0, 0, 1)

        Public Function Length() As Single
            Return CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public ReadOnly Property Normalized As Vector3
            Get
                Return Normalize(Me)
            End Get
        End Property

        Public Shared Function Normalize(v As Vector3) As Vector3
            Dim l = v.Length()
            Return If(l = 0, Zero, v / l)
        End Function

        Public Function DistanceTo(v As Vector3) As Single
            Return (v - Me).Length()
        End Function

        ''' <summary>A random point at this distance around the vector, in the XY plane (as the game does).</summary>
        Public Function Around(distance As Single) As Vector3
            Dim a = Rnd.NextDouble() * 2 * System.Math.PI
            Return Me + New Vector3(CSng(System.Math.Cos(a)), CSng(System.Math.Sin(a)), 0) * distance
        End Function

        Public Shared Function Dot(a As Vector3, b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator
        Public Shared Operator /(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X / s, a.Y / s, a.Z / s)
        End Operator
        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator

        ''' <summary>
        ''' Formats as (x, y, z) with two decimals, unlike the library's Vector3.ToString, which
        ''' writes X:, Y: and Z: labels before each value.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("({0:0.00}, {1:0.00}, {2:0.00})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector2
        Public X, Y As Single

        Public Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub

        Public Function Length() As Single
            Return CSng(System.Math.Sqrt(X * X + Y * Y))
        End Function
    End Structure

End Namespace
