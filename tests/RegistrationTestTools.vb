Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports dorrador.Sys.Data

' Shared helpers of the tests of part 007: the partner system stand-in, the mail pickup folder,
' the web folder as application path and posted forms for the page handlers.
Public Module RegistrationTestTools

    ''' <summary>
    ''' Shared by every caller of goPartner; set once under moLock and never cleared, so all tests
    ''' in the process use the same partner server and the same folder.
    ''' </summary>
    Private moPartner As PartnerSystem.Server
    Private msPartnerFolder As String
    ''' <summary>
    ''' Guards the lazy start in goPartner when tests call it at the same time.
    ''' </summary>
    Private ReadOnly moLock As New Object

    ''' <summary>The partner system stand-in (started once); tsBusinessLinks of partner 1 points at it.</summary>
    Public Function goPartner(ByVal oClientInfo As ClientInfo) As PartnerSystem.Server
        ' The check and the start both sit inside the lock, so only one server is created and the
        ' partner URL is written only once, even when two tests ask at the same moment.
        SyncLock moLock
            If moPartner Is Nothing Then
                ' A GUID in "N" format (32 hex digits, no dashes) gives each process its own
                ' folder, so runs do not share partner files.
                msPartnerFolder = Path.Combine(Path.GetTempPath(), "p006_partner_" & Guid.NewGuid().ToString("N"))
                moPartner = New PartnerSystem.Server(msPartnerFolder)
                ' The port that Start returns is the one written into the URL below, so the stored
                ' URL follows whatever port the server took for the argument 0.
                Dim lPort As Integer = moPartner.Start(0)
                ' Runs only on the first call, with the ClientInfo of that first caller, so
                ' partner 1 keeps the URL of the one server started in this process.
                DataParams.glParamExecute(oClientInfo, "UPDATE tsBusinessLinks SET PartnerURL=@p0 WHERE PartnerID=1", PublicEnums.wfEnumDataSources.wfSysData, "http://127.0.0.1:" & lPort & "/")
            End If
            Return moPartner
        End SyncLock
    End Function

    ''' <summary>An empty mail pickup folder for the next mails.</summary>
    Public Function gsNewMailFolder() As String
        ' A new folder on each call means a test counts only the mails sent after it asked for the
        ' folder, not those of earlier tests.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "p006_mail_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        ' A single shared setting: the last call decides where every later mail from EmailClient
        ' lands, so it must run before the code that sends.
        dorrador.Sys.Email.EmailClient.gsPickupDirectory = sFolder
        Return sFolder
    End Function

    ''' <summary>The mails dropped into the folder (decoded headers and bodies as the .eml files hold them).</summary>
    Public Function gasMails(ByVal sFolder As String) As String()
        ' Reads only .eml files, in the order GetFiles returns them without sorting; an empty
        ' folder gives an empty array.
        Return Directory.GetFiles(sFolder, "*.eml").Select(Function(sFile) gsDecodeMail(File.ReadAllText(sFile))).ToArray()
    End Function

    ''' <summary>
    ''' Returns the raw mail text with the decoded text of each base64-looking block appended, so a
    ''' Contains check finds a word in either form. Quoted-printable parts stay as they are in the
    ''' file.
    ''' </summary>
    Private Function gsDecodeMail(ByVal sMail As String) As String
        ' bodies travel base64 or quoted-printable; decode the base64 blocks to compare text
        Dim oResult As New Text.StringBuilder(sMail)
        ' Multiline pattern: a run of one or more whole lines, each of 40 or more base64
        ' characters and ending in a line break. Header lines hold colons or spaces and do not
        ' match. The line breaks are removed before decoding.
        For Each oMatch As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(sMail, "(?m)^([A-Za-z0-9+/=]{40,}\r?\n)+")
            ' A block that is not valid base64 makes FromBase64String throw; the block is skipped
            ' and the raw text stays unchanged.
            Try
                oResult.Append(Text.Encoding.UTF8.GetString(Convert.FromBase64String(oMatch.Value.Replace(vbCr, "").Replace(vbLf, ""))))
            Catch
            End Try
        Next
        Return oResult.ToString()
    End Function

    ''' <summary>The web application's folder (Web/ of the repository).</summary>
    Public Function gsWebFolder() As String
        ' GetFullPath resolves the four ".." parts, so the result is the Web folder four levels
        ' above the test run's base directory.
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "Web"))
    End Function

    ''' <summary>A client of the administrator (the partner stand-in runs).</summary>
    Public Function goClient(ByVal oCore As CoreFixture) As ClientInfo
        ' Calling goPartner here makes sure the tsBusinessLinks URL is set before a test runs any
        ' page code that contacts the partner.
        Dim oClientInfo As ClientInfo = oCore.goNewClientInfo()
        goPartner(oClientInfo)
        Return oClientInfo
    End Function

    ''' <summary>Runs a page handler with a posted form (or a GET with the query when sForm is Nothing); returns the HTML.</summary>
    Public Function gsRunPage(ByVal oHandler As IHttpHandler, ByVal sPath As String, ByVal sQuery As String, ByVal sForm As String, Optional ByVal oSession As SessionState.HttpSessionStateContainer = Nothing) As String
        ' The handler writes through the context into PostWorkerRequest, which appends the
        ' response bytes to oWriter. Flush pushes the buffered response into the worker request
        ' before the writer is read.
        Dim oWriter As New StringWriter
        Dim oContext As New HttpContext(New PostWorkerRequest(sPath, sQuery, sForm, oWriter))
        ' Attaching the caller's container lets the handler read and write the same session the
        ' caller keeps, so several calls can share one login. Without it, the context has no
        ' session state.
        If oSession IsNot Nothing Then SessionState.SessionStateUtility.AddHttpSessionStateToContext(oContext, oSession)
        oHandler.ProcessRequest(oContext)
        oContext.Response.Flush()
        Return oWriter.ToString()
    End Function

    ''' <summary>A request of the page handlers outside a web server: GET, or POST of a url-encoded form.</summary>
    Private Class PostWorkerRequest
        Inherits HttpWorkerRequest

        Private ReadOnly msPath As String
        Private ReadOnly msQuery As String
        Private ReadOnly mabBody As Byte()
        Private ReadOnly moWriter As TextWriter

        ''' <summary>
        ''' A form of Nothing leaves mabBody Nothing, which makes the request a GET with no content
        ''' headers. An empty string makes a POST with an empty body. A query of Nothing becomes "".
        ''' </summary>
        Public Sub New(ByVal sPath As String, ByVal sQuery As String, ByVal sForm As String, ByVal oWriter As TextWriter)
            msPath = sPath
            msQuery = If(sQuery, "")
            If sForm IsNot Nothing Then mabBody = Text.Encoding.UTF8.GetBytes(sForm)
            moWriter = oWriter
        End Sub

        Public Overrides Function GetUriPath() As String
            Return msPath
        End Function
        Public Overrides Function GetQueryString() As String
            Return msQuery
        End Function
        Public Overrides Function GetRawUrl() As String
            ' Path "/a.aspx" with query "x=1" gives "/a.aspx?x=1"; an empty query gives the path
            ' alone.
            Return msPath & If(msQuery <> "", "?" & msQuery, "")
        End Function
        Public Overrides Function GetHttpVerbName() As String
            Return If(mabBody Is Nothing, "GET", "POST")
        End Function
        Public Overrides Function GetHttpVersion() As String
            Return "HTTP/1.1"
        End Function
        Public Overrides Function GetRemoteAddress() As String
            Return "127.0.0.1"
        End Function
        Public Overrides Function GetRemotePort() As Integer
            Return 40000
        End Function
        Public Overrides Function GetLocalAddress() As String
            Return "127.0.0.1"
        End Function
        Public Overrides Function GetLocalPort() As Integer
            Return 80
        End Function
        Public Overrides Function GetServerName() As String
            Return "127.0.0.1"
        End Function
        Public Overrides Function GetAppPath() As String
            Return "/"
        End Function
        Public Overrides Function GetAppPathTranslated() As String
            ' The physical application path ends in a directory separator.
            Return gsWebFolder() & Path.DirectorySeparatorChar
        End Function
        Public Overrides Function GetFilePath() As String
            Return msPath
        End Function
        Public Overrides Function GetFilePathTranslated() As String
            ' "/ie50/x.aspx" becomes the Web folder plus "ie50/x.aspx". The leading "/" is trimmed
            ' because Path.Combine returns a rooted second argument on its own and drops the
            ' first.
            Return Path.Combine(gsWebFolder(), msPath.TrimStart("/"c))
        End Function
        ''' <summary>
        ''' Only a POST answers headers: the content type and length let ASP.NET parse the form from
        ''' the preloaded body. A GET reports no headers at all.
        ''' </summary>
        Public Overrides Function GetKnownRequestHeader(ByVal lIndex As Integer) As String
            If mabBody Is Nothing Then Return Nothing
            If lIndex = HeaderContentType Then Return "application/x-www-form-urlencoded"
            If lIndex = HeaderContentLength Then Return CStr(mabBody.Length)
            Return Nothing
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return mabBody
        End Function
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            ' The whole body is handed over through GetPreloadedEntityBody, so nothing is read
            ' from a stream.
            Return True
        End Function
        ''' <summary>
        ''' Status and headers are discarded; the caller receives only the body text.
        ''' </summary>
        Public Overrides Sub SendStatus(ByVal lStatusCode As Integer, ByVal sStatusDescription As String)
        End Sub
        Public Overrides Sub SendKnownResponseHeader(ByVal lIndex As Integer, ByVal sValue As String)
        End Sub
        Public Overrides Sub SendUnknownResponseHeader(ByVal sName As String, ByVal sValue As String)
        End Sub
        Public Overrides Sub SendResponseFromMemory(ByVal abData() As Byte, ByVal lLength As Integer)
            ' Each chunk is decoded as UTF-8 and appended to the caller's writer.
            moWriter.Write(Text.Encoding.UTF8.GetString(abData, 0, lLength))
        End Sub
        ''' <summary>
        ''' File responses write nothing to the writer.
        ''' </summary>
        Public Overrides Sub SendResponseFromFile(ByVal sFilename As String, ByVal lOffset As Long, ByVal lLength As Long)
        End Sub
        Public Overrides Sub SendResponseFromFile(ByVal hHandle As IntPtr, ByVal lOffset As Long, ByVal lLength As Long)
        End Sub
        Public Overrides Sub FlushResponse(ByVal bFinalFlush As Boolean)
        End Sub
        Public Overrides Sub EndOfRequest()
        End Sub
    End Class

End Module
