' Stands in for the game (ScriptHookVDotNet v2 API) so the script builds and runs here; no part of the script.

Namespace GTA.Native

    ''' <summary>Calls a native: the stand-in answers from its world the natives the script needs (Natives.vb).</summary>
    Public NotInheritable Class [Function]
        Public Shared Sub [Call](hash As Hash, ParamArray arguments As InputArgument())
            Natives.Invoke(hash, arguments)
        End Sub

        Public Shared Function [Call](Of T)(hash As Hash, ParamArray arguments As InputArgument()) As T
            Return Natives.Cast(Of T)(Natives.Invoke(hash, arguments))
        End Function
    End Class

    ''' <summary>A native's argument; entities and players pass their Handle.</summary>
    Public Class InputArgument
        Friend ReadOnly Value As Object

        Friend Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(v As Boolean) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Integer) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Single) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Double) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As String) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Entity) As InputArgument
            Return New InputArgument(If(v Is Nothing, 0, v.Handle))
        End Operator
        Public Shared Widening Operator CType(v As Player) As InputArgument
            Return New InputArgument(If(v Is Nothing, 0, v.Handle))
        End Operator
        Public Shared Widening Operator CType(v As WeaponHash) As InputArgument
            Return New InputArgument(CUInt(v))
        End Operator
    End Class

    ''' <summary>A native's out-parameter (a pointer in the game).</summary>
    Public Class OutputArgument
        Inherits InputArgument
        Friend Result As Object

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Public Function GetResult(Of T)() As T
            Return Natives.Cast(Of T)(Result)
        End Function
    End Class

End Namespace
