Imports System.Globalization

Namespace Global.dorrador.Sys.Data

    ''' <summary>
    ''' One logged-in client: who it is (oClientProperties), its messages (oErrors), its session values
    ''' (oSessionCache, client values), its database connections (oDataConn) and the paths of the application.
    ''' Made by ClientInfoMethods.goCreateClientInfo / Sys.Main.Tools.goLoginUser, registered by ClientLogin.gbInitLogin.
    ''' </summary>
    <Serializable>
    Public Class ClientInfo
        Public oClientProperties As New ClientProperties
        Public oErrors As New ClientErrors
        Public oSessionCache As New SessionCache
        <NonSerialized> Public oDataConn As New DataConn
        ''' <summary>Key of this client's row in tsClients.</summary>
        Public sClientID As String = ""
        Public sAppName As String = ""
        ''' <summary>Physical root folder of the web application.</summary>
        Public sAppPath As String = ""
        ''' <summary>Physical folder served as /CustomUpload (documents and logos, one subfolder per database).</summary>
        Public sDocPath As String = ""
        ''' <summary>URL root of the web pages (no trailing slash).</summary>
        Public sWebPageRoot As String = ""
        ''' <summary>Values kept for this client by ClientValues.</summary>
        Friend oClientValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Writes a line to the application's event log (user, database and text).</summary>
        Public Sub LogSysEvent(ByVal sMessage As String, Optional ByVal lEventType As Integer = 0)
            Tools.BasicFunctions.LogSysEvent(oClientProperties.sCurrentUser & "@" & oClientProperties.sCurrentDatabase(False) & ": " & sMessage, If(sAppName = "", "dorrador", sAppName), lEventType)
        End Sub

        ''' <summary>The client as XML (the form stored in tsClients.ClientInfo).</summary>
        Public Function gsToXml() As String
            Dim oXml As New Global.System.Text.StringBuilder("<ClientInfo>")
            mAppend(oXml, "ClientID", sClientID)
            mAppend(oXml, "AppName", sAppName)
            mAppend(oXml, "CurrentUser", oClientProperties.sCurrentUser)
            mAppend(oXml, "CurrentDatabase", oClientProperties.sCurrentDatabase(False))
            mAppend(oXml, "CurrentLanguage", oClientProperties.sCurrentLanguage)
            mAppend(oXml, "DivisionNr", CStr(oClientProperties.lDivisionNr))
            mAppend(oXml, "CurrentPeriod", CStr(oClientProperties.lCurrentPeriod))
            mAppend(oXml, "BookingDate", oClientProperties.dtBookingDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
            oXml.Append("</ClientInfo>")
            Return oXml.ToString()
        End Function

        ''' <summary>One value of a client XML written by gsToXml ("" if absent).</summary>
        Public Shared Function gsGetXmlValue(ByVal sXml As String, ByVal sName As String) As String
            Dim oDoc As New Global.System.Xml.XmlDocument
            If sXml Is Nothing OrElse sXml.Trim() = "" Then Return ""
            Try
                oDoc.LoadXml(sXml)
            Catch ex As Global.System.Xml.XmlException
                Return ""
            End Try
            Dim oNode As Global.System.Xml.XmlNode = oDoc.DocumentElement.SelectSingleNode(sName)
            Return If(oNode Is Nothing, "", oNode.InnerText)
        End Function

        Private Shared Sub mAppend(ByVal oXml As Global.System.Text.StringBuilder, ByVal sName As String, ByVal sValue As String)
            oXml.Append("<" & sName & ">" & Global.System.Security.SecurityElement.Escape(If(sValue, "")) & "</" & sName & ">")
        End Sub
    End Class

    ''' <summary>The properties of the logged-in client.</summary>
    <Serializable>
    Public Class ClientProperties
        ''' <summary>Initials of the user (tsUsers.UserInitials): key of the per-user rows, CreationUser.</summary>
        Public sCurrentUser As String = ""
        ''' <summary>Login name of the user (tsUsers.UserName).</summary>
        Public sCurrentUserName As String = ""
        Public sCurrentLanguage As String = "D"
        Public lDivisionNr As Integer
        Public lCurrentPeriod As Integer
        Public dtBookingDate As Date = Date.Today
        Friend msCurrentDatabase As String = ""

        ''' <summary>
        ''' The customer database of the client. False (default): its name, as used in SQL (db..table);
        ''' True: the folder name of the database under the document path (/CustomUpload/&lt;folder&gt;).
        ''' </summary>
        Public Property sCurrentDatabase(Optional ByVal bFolderName As Boolean = False) As String
            Get
                If bFolderName Then Return Tools.StringFunctions.gsEncryptString(msCurrentDatabase)
                Return msCurrentDatabase
            End Get
            Set(ByVal value As String)
                msCurrentDatabase = If(value, "")
            End Set
        End Property
    End Class

    ''' <summary>The messages collected for a client during a call (errors and information).</summary>
    <Serializable>
    Public Class ClientErrors
        Implements IEnumerable

        <Serializable>
        Public Class ClientError
            Public lNumber As Integer
            Public sDescription As String
            Public sSource As String
            Public nType As PublicEnums.wfEnumErrorTypes
            Public lInfo As Integer
        End Class

        Private mcolErrors As New List(Of ClientError)

        Public Function bAdd(ByVal sDescription As String) As Boolean
            Return bAdd(0, sDescription)
        End Function

        Public Function bAdd(ByVal lNumber As Integer, ByVal sDescription As String, Optional ByVal sSource As String = "", Optional ByVal nType As PublicEnums.wfEnumErrorTypes = PublicEnums.wfEnumErrorTypes.wfError, Optional ByVal lInfo As Integer = 0) As Boolean
            mcolErrors.Add(New ClientError With {.lNumber = lNumber, .sDescription = If(sDescription, ""), .sSource = If(sSource, ""), .nType = nType, .lInfo = lInfo})
            Return True
        End Function

        Public Function bAddErrObj(ByVal oException As Exception) As Boolean
            Return bAdd(0, oException.Message, oException.Source)
        End Function

        Public Function bClear() As Boolean
            mcolErrors.Clear()
            Return True
        End Function

        Public ReadOnly Property lCount As Integer
            Get
                Return mcolErrors.Count
            End Get
        End Property

        ''' <summary>All messages, one a line.</summary>
        Public ReadOnly Property sErrText As String
            Get
                Return String.Join(vbCrLf, mcolErrors.ConvertAll(Function(o) o.sDescription))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal lIndex As Integer) As ClientError
            Get
                Return mcolErrors(lIndex)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mcolErrors.GetEnumerator()
        End Function
    End Class

    ''' <summary>Values a client keeps for its session, addressed by section, key and name.</summary>
    <Serializable>
    Public Class SessionCache
        Private moValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Private Shared Function msKey(ByVal sSection As String, ByVal sKey As String, ByVal sName As String) As String
            Return sSection & ChrW(1) & sKey & ChrW(1) & sName
        End Function

        Public Function gbSetValue(ByVal sSection As String, ByVal sKey As String, ByVal sName As String, ByVal vntValue As Object) As Boolean
            moValues(msKey(sSection, sKey, sName)) = vntValue
            Return True
        End Function

        Public Function gbExistsValue(ByVal sSection As String, ByVal sKey As String, ByVal sName As String) As Boolean
            Return moValues.ContainsKey(msKey(sSection, sKey, sName))
        End Function

        Public Function gbClearValue(ByVal sSection As String, ByVal sKey As String, ByVal sName As String) As Boolean
            Return moValues.Remove(msKey(sSection, sKey, sName))
        End Function

        Public Function gvntGetValue(ByVal sSection As String, ByVal sKey As String, ByVal sName As String, Optional ByVal vntDefault As Object = Nothing) As Object
            Dim vntValue As Object = Nothing
            If moValues.TryGetValue(msKey(sSection, sKey, sName), vntValue) Then Return vntValue
            Return vntDefault
        End Function

        Public Function glGetValue(ByVal sSection As String, ByVal sKey As String, ByVal sName As String, Optional ByVal lDefault As Integer = 0) As Integer
            Return Tools.DataTypeFunctions.glCInt(gvntGetValue(sSection, sKey, sName, lDefault))
        End Function

        Public Function glGetValue(Of T)(ByVal sSection As String, ByVal sKey As String, ByVal sName As String, ByVal vntDefault As T) As T
            Dim vntValue As Object = gvntGetValue(sSection, sKey, sName, vntDefault)
            Return CType(Convert.ChangeType(vntValue, GetType(T), CultureInfo.InvariantCulture), T)
        End Function

        Public Function gsGetValue(ByVal sSection As String, ByVal sKey As String, ByVal sName As String, Optional ByVal sDefault As String = "") As String
            Return Tools.DataTypeFunctions.gsCStr(gvntGetValue(sSection, sKey, sName, sDefault))
        End Function
    End Class

End Namespace
