Imports System.Text

Namespace Global.dorrador.Sys.Tools

    ''' <summary>A growing text buffer (appends without copying the whole string each time).</summary>
    Public Class FastString
        ''' <summary>
        ''' Keeps the text between calls; bClear sets Length to 0 instead of making a new builder,
        ''' so the buffer is reused.
        ''' </summary>
        Private moBuilder As New StringBuilder

        Public Function bAppend(ByVal vntText As Object) As Boolean
            ' gsCStr turns any value into text before it is appended, so numbers and other values
            ' can be passed directly.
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

        ''' <summary>Replaces a text in the string built so far.</summary>
        Public Function bReplace(ByVal sFind As String, ByVal sReplacement As String) As Boolean
            ' StringBuilder.Replace throws on an empty search text, so that case returns False; a
            ' null replacement deletes each match.
            If String.IsNullOrEmpty(sFind) Then Return False
            moBuilder.Replace(sFind, If(sReplacement, ""))
            Return True
        End Function

    End Class

End Namespace
