' Stand-in replacing SQL Server for this program: command line entry (SqlServer.exe <port> <datafolder>).
Imports System.Threading

Public Module Program

    Public Function Main(ByVal sArgs() As String) As Integer
        If sArgs.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServer.exe <port> <datafolder>")
            Return 2
        End If
        Dim oServer As New Server(sArgs(1))
        Dim lPort As Integer = oServer.Start(CInt(sArgs(0)))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & lPort & ", data in " & sArgs(1))
        ' runs until the process is killed
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

End Module
