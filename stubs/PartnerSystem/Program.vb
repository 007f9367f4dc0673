' Stand-in replacing the SaaS partner system: command line entry (PartnerSystem.exe <port> <datafolder>).
Imports System.Threading

Public Module Program

    Public Function Main(ByVal sArgs() As String) As Integer
        If sArgs.Length < 2 Then
            Console.Error.WriteLine("usage: PartnerSystem.exe <port> <datafolder>")
            Return 2
        End If
        Dim oServer As New Server(sArgs(1))
        Dim lPort As Integer = oServer.Start(CInt(sArgs(0)))
        Console.WriteLine("Partner system stand-in listening on 127.0.0.1:" & lPort & ", data in " & sArgs(1))
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

End Module
