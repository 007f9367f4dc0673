''' <summary>
''' Speichert einen Parameter im ASPCMS
''' </summary>
Public Class ASPCMSParameter

    'Key
    Public sKey As String
    'mehrere Werte Liste durch $;$ getrennt 
    Public sValue As String

    ''' <summary>
    ''' gibt den ersten Wert zurück
    ''' </summary>
    Public ReadOnly Property sFirstValue() As String
        Get

            ' Values are separated by "$;$". For example, "$;$a$;$b" yields "a" because empty
            ' parts are skipped.
            Dim vSplit() As String = Sys.Tools.StringFunctions.Split(sValue, "$;$")

            For n As Integer = 0 To Sys.Tools.BasicFunctions.UBound(vSplit)
                If Not String.IsNullOrEmpty(vSplit(n)) Then
                    Return CStr(vSplit(n))
                End If
            Next

            ' Also returned when every part is empty.
            Return String.Empty

        End Get
    End Property

    ''' <summary>
    ''' pruefen ob alle Werte denselben Inhalt haben
    ''' </summary>
    Public ReadOnly Property bValuesEqual() As Boolean
        Get

            Dim vSplit() As String = _
               Sys.Tools.StringFunctions.Split(sValue, "$;$")

            For n As Integer = 0 To Sys.Tools.BasicFunctions.UBound(vSplit)
                ' Every part is compared with the first, so a single value is always equal to
                ' itself.
                If vSplit(0) <> vSplit(n) Then
                    Return False
                End If
            Next

            Return True

        End Get
    End Property

    ''' <summary>
    ''' gibt die Anzahl der Werte zurück
    ''' </summary>
    Public ReadOnly Property lCount() As Integer
        Get

            Dim vSplit() As String = Sys.Tools.StringFunctions.Split(sValue, "$;$")
            ' The count includes empty parts. For example, "a$;$$;$b" gives 3.
            Return Sys.Tools.BasicFunctions.UBound(vSplit) + 1

        End Get
    End Property

    ''' <summary>
    ''' Gibt einen bestimmten Wert zurück
    ''' </summary>
    Public ReadOnly Property sValueItem(ByVal l As Integer, Optional ByVal sDefault As String = "") As String
        Get

            Dim vSplit() As String = Sys.Tools.StringFunctions.Split(sValue, "$;$")
            Try
                ' An index that is negative or past the last value returns sDefault instead of
                ' throwing.
                Return vSplit(l)
            Catch
                Return sDefault
            End Try

        End Get
    End Property

End Class
