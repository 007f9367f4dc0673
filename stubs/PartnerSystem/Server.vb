' Stand-in replacing the SaaS partner system (hosting/lead partner) that the business links
' (dorrador.Sys.Main.BusinessLinks.gbSendPartnerMethod) of 007 call. An HTTP server on 127.0.0.1:
' POST /?Method=<name> with the XML as body; it answers from its own store (a data folder):
' CheckUserName, CreateUser, TransferUserData, UpdateHosting, TransferLeads, TransferContracts,
' TransferProspects.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Class Server

    Private ReadOnly msDataFolder As String
    Private moListener As HttpListener
    Private ReadOnly moLock As New Object

    Public Sub New(ByVal sDataFolder As String)
        msDataFolder = sDataFolder
        Directory.CreateDirectory(msDataFolder)
    End Sub

    ''' <summary>Starts listening (port 0 = a free port) and returns the port.</summary>
    Public Function Start(ByVal lPort As Integer) As Integer
        If lPort = 0 Then
            Dim oProbe As New TcpListener(IPAddress.Loopback, 0)
            oProbe.Start()
            lPort = CType(oProbe.LocalEndpoint, IPEndPoint).Port
            oProbe.Stop()
        End If
        moListener = New HttpListener()
        moListener.Prefixes.Add("http://127.0.0.1:" & lPort & "/")
        moListener.Start()
        Dim oThread As New Thread(AddressOf mListen)
        oThread.IsBackground = True
        oThread.Start()
        Return lPort
    End Function

    Public Sub [Stop]()
        If moListener IsNot Nothing Then moListener.Stop()
    End Sub

    Private Sub mListen()
        Do While moListener.IsListening
            Dim oContext As HttpListenerContext
            Try
                oContext = moListener.GetContext()
            Catch
                Exit Do
            End Try
            Dim lStatus As Integer = 200
            Dim sAnswer As String
            Try
                Dim sBody As String
                Using oReader As New StreamReader(oContext.Request.InputStream, Encoding.UTF8)
                    sBody = oReader.ReadToEnd()
                End Using
                SyncLock moLock
                    sAnswer = sCall(oContext.Request.QueryString("Method"), sBody)
                End SyncLock
            Catch ex As Exception
                lStatus = 500
                sAnswer = ex.Message
            End Try
            Dim aBytes As Byte() = Encoding.UTF8.GetBytes(sAnswer)
            oContext.Response.StatusCode = lStatus
            oContext.Response.ContentType = "text/plain; charset=utf-8"
            oContext.Response.ContentLength64 = aBytes.Length
            oContext.Response.OutputStream.Write(aBytes, 0, aBytes.Length)
            oContext.Response.Close()
        Loop
    End Sub

    ''' <summary>Runs one partner method on the store and returns its answer.</summary>
    Public Function sCall(ByVal sMethod As String, ByVal sXml As String) As String
        Select Case sMethod
            Case "CheckUserName"
                Return If(bUserExists(sGetNodeText(sXml, "UserName")), "EXISTS", "OK")
            Case "CreateUser"
                Dim sUserName As String = sGetNodeText(sXml, "UserName")
                If sUserName = "" Then Throw New ArgumentException("CreateUser: no UserName")
                ' a taken name gets the next free number appended
                Dim sLogin As String = sUserName
                Dim lNr As Integer = 1
                Do While bUserExists(sLogin)
                    sLogin = sUserName & CStr(lNr)
                    lNr += 1
                Loop
                File.AppendAllText(Path.Combine(msDataFolder, "users.txt"), sLogin & vbLf)
                mStore(sMethod, sXml)
                Return sLogin
            Case "TransferUserData", "UpdateHosting", "TransferLeads", "TransferContracts", "TransferProspects"
                mStore(sMethod, sXml)
                Return "OK"
            Case Else
                Throw New ArgumentException("Unknown method: " & sMethod)
        End Select
    End Function

    Public Function bUserExists(ByVal sUserName As String) As Boolean
        Dim sFile As String = Path.Combine(msDataFolder, "users.txt")
        If sUserName = "" OrElse Not File.Exists(sFile) Then Return False
        For Each sLine As String In File.ReadAllLines(sFile)
            If String.Equals(sLine.Trim(), sUserName, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>The documents a method has received so far, oldest first.</summary>
    Public Function colReceived(ByVal sMethod As String) As List(Of String)
        Dim colResult As New List(Of String)
        Dim sFolder As String = Path.Combine(msDataFolder, sMethod)
        If Directory.Exists(sFolder) Then
            Dim aFiles As String() = Directory.GetFiles(sFolder, "*.xml")
            Array.Sort(aFiles)
            For Each sFile As String In aFiles
                colResult.Add(File.ReadAllText(sFile))
            Next
        End If
        Return colResult
    End Function

    Private Sub mStore(ByVal sMethod As String, ByVal sXml As String)
        Dim sFolder As String = Path.Combine(msDataFolder, sMethod)
        Directory.CreateDirectory(sFolder)
        Dim lNr As Integer = Directory.GetFiles(sFolder, "*.xml").Length + 1
        File.WriteAllText(Path.Combine(sFolder, lNr.ToString("000000") & ".xml"), sXml)
    End Sub

    ''' <summary>Text of the first element of that name anywhere in the XML ("" if none).</summary>
    Private Shared Function sGetNodeText(ByVal sXml As String, ByVal sName As String) As String
        Dim oDoc As New XmlDocument()
        oDoc.LoadXml("<Root>" & sXml & "</Root>")
        Dim oNode As XmlNode = oDoc.SelectSingleNode("//" & sName)
        If oNode Is Nothing Then Return ""
        Return oNode.InnerText.Trim()
    End Function

End Class
