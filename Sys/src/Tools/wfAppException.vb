Namespace Global.dorrador.Sys.Tools

    ''' <summary>An error of the program itself, raised with a message that names where it arose.</summary>
    Public Class wfAppException
        Inherits Exception

        Public Sub New(ByVal sMessage As String)
            MyBase.New(sMessage)
        End Sub
    End Class

End Namespace
