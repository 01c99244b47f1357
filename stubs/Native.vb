' Part of the stand-in of the game's scripting host (not the real host): native calls by hash.

Namespace GTA.Native

    Partial Public Class InputArgument
        Friend Value As Object
        Public Sub New(value As Object)
            Me.Value = value
        End Sub
        Public Shared Widening Operator CType(v As Entity) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Ped) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Vehicle) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Player) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Integer) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Single) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As Double) As InputArgument
            Return New InputArgument(CSng(v))
        End Operator
        Public Shared Widening Operator CType(v As Boolean) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As String) As InputArgument
            Return New InputArgument(v)
        End Operator
        Public Shared Widening Operator CType(v As OutputArgument) As InputArgument
            Return New InputArgument(v)
        End Operator
    End Class

    Partial Public Class OutputArgument
        Friend Value As Object
        Public Function GetResult(Of T)() As T
            Return SHVDN.Host.ConvertResult(Of T)(Value)
        End Function
    End Class

    Partial Public Class [Function]
        Public Shared Sub [Call](hash As Hash, ParamArray arguments As InputArgument())
            ' Unlike the real host, which runs the native inside the game, this stub hands the
            ' call to the host's CallNative, which records it and answers only the hashes it
            ' lists; any other hash gives Nothing.
            SHVDN.Host.CallNative(hash, arguments)
        End Sub
        Public Shared Function [Call](Of T)(hash As Hash, ParamArray arguments As InputArgument()) As T
            Return SHVDN.Host.ConvertResult(Of T)(SHVDN.Host.CallNative(hash, arguments))
        End Function
    End Class

End Namespace

Namespace GTA.Native.PInvoke
    ' Imported by the project's code; the stand-in needs nothing in it.
    Partial Public Module NativeMemoryStandIn
    End Module
End Namespace
