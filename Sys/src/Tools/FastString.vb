Imports System.Text

Namespace Global.dorrador.Sys.Tools

    ''' <summary>A growing text buffer (appends without copying the whole string each time).</summary>
    Public Class FastString
        Private moBuilder As New StringBuilder

        Public Function bAppend(ByVal vntText As Object) As Boolean
            moBuilder.Append(DataTypeFunctions.gsCStr(vntText))
            Return True
        End Function

        Public Function bClear() As Boolean
            moBuilder.Length = 0
            Return True
        End Function

        Public ReadOnly Property sString As String
            Get
                Return moBuilder.ToString()
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return moBuilder.ToString()
        End Function
    End Class

End Namespace
