Namespace Global.dorrador.Sys.Tools

    ''' <summary>Trace output of the framework (Debug.Print as the code writes it); goes to the trace listeners.</summary>
    Public Class Debug
        Public Shared Sub Print(ByVal sText As String)
            Global.System.Diagnostics.Debug.WriteLine(sText)
        End Sub
    End Class

End Namespace
