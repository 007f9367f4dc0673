Imports System.Net.Mail
Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Email

    ''' <summary>Body format of a mail (the code spells each kind in several ways).</summary>
    Public Enum wfEnumBodyFormat
        wfFormatUnknown = 0
        wfEMailSimpleBody = 0
        wfMailText = 0
        ''' <summary>
        ''' bSend compares against wfFormatHTML, so any of the three names worth 1 gives an HTML
        ''' body and every other value, including the default 0, gives plain text.
        ''' </summary>
        wfFormatHTML = 1
        wfEMailHTMLBody = 1
        wfMailHTML = 1
    End Enum

    ''' <summary>
    ''' Sends one mail through System.Net.Mail. Mails are dropped as .eml files into the pickup
    ''' directory: gsPickupDirectory, else the appSetting MailPickupDirectory (relative paths are
    ''' taken from the application folder).
    ''' </summary>
    Public Class EmailClient

        ''' <summary>
        ''' Shared by all instances; left empty, gsGetPickupDirectory falls back to the appSetting
        ''' and then to the folder "mail".
        ''' </summary>
        Public Shared gsPickupDirectory As String = ""

        Public lMailFormat As wfEnumBodyFormat = wfEnumBodyFormat.wfFormatUnknown
        Public sFrom As String = ""
        Public sTo As String = ""
        Public sCC As String = ""
        Public sBCC As String = ""
        Public sSubject As String = ""
        Public sBody As String = ""
        ''' <summary>
        ''' Each entry is {path, display name}; the files are only checked when bSend runs.
        ''' </summary>
        Private mcolAttachments As New List(Of String())

        Public Shared Function gsGetPickupDirectory() As String
            Dim sPath As String = gsPickupDirectory
            If sPath = "" Then sPath = Global.System.Configuration.ConfigurationManager.AppSettings("MailPickupDirectory")
            If String.IsNullOrEmpty(sPath) Then sPath = "mail"
            ' A relative path is resolved against the application base folder, so the default
            ' "mail" becomes the mail subfolder there.
            If Not IO.Path.IsPathRooted(sPath) Then sPath = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sPath))
            Return sPath
        End Function

        Public Function bAttachFile(ByVal sPath As String, ByVal sName As String) As Boolean
            mcolAttachments.Add(New String() {sPath, sName})
            Return True
        End Function

        Private Shared Sub mAddAddresses(ByVal colTarget As MailAddressCollection, ByVal sList As String)
            ' Semicolons and commas both separate addresses, so "one; two,three" adds three
            ' entries; a malformed address makes Add throw, which the Catch in bSend turns into
            ' False.
            For Each sAddress As String In (If(sList, "")).Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                If sAddress.Trim() <> "" Then colTarget.Add(sAddress.Trim())
            Next
        End Sub

        Public Function bSend(ByVal oClientInfo As ClientInfo) As Boolean
            Try
                Using oMessage As New MailMessage()
                    ' An empty or malformed sFrom throws here and ends in the Catch with False.
                    oMessage.From = New MailAddress(sFrom)
                    mAddAddresses(oMessage.To, sTo)
                    mAddAddresses(oMessage.CC, sCC)
                    mAddAddresses(oMessage.Bcc, sBCC)
                    ' With no receiver at all the mail is refused before any attachment is opened.
                    If oMessage.To.Count + oMessage.CC.Count + oMessage.Bcc.Count = 0 Then
                        oClientInfo.LogSysEvent("EmailClient.bSend: no receiver")
                        Return False
                    End If
                    oMessage.Subject = If(sSubject, "")
                    oMessage.Body = If(sBody, "")
                    oMessage.IsBodyHtml = (lMailFormat = wfEnumBodyFormat.wfFormatHTML)
                    oMessage.BodyEncoding = Global.System.Text.Encoding.UTF8
                    oMessage.SubjectEncoding = Global.System.Text.Encoding.UTF8
                    For Each aFile As String() In mcolAttachments
                        Dim sFile As String = Sys.FileObjects.FileSystem.gsLocalPath(aFile(0))
                        ' One missing attachment aborts the whole mail; nothing is written to the
                        ' pickup folder.
                        If Not IO.File.Exists(sFile) Then
                            oClientInfo.LogSysEvent("EmailClient.bSend: attachment not found " & aFile(0))
                            Return False
                        End If
                        Dim oAttachment As New Attachment(sFile)
                        If aFile(1) <> "" Then oAttachment.Name = aFile(1)
                        oMessage.Attachments.Add(oAttachment)
                    Next
                    Dim sDirectory As String = gsGetPickupDirectory()
                    ' CreateDirectory does nothing when the folder exists, so only the first mail
                    ' creates it.
                    IO.Directory.CreateDirectory(sDirectory)
                    Dim oSmtp As New SmtpClient()
                    ' SpecifiedPickupDirectory makes Send write the message as an .eml file into
                    ' the folder instead of connecting to a server, so True means the file was
                    ' written, not that the mail was delivered.
                    oSmtp.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                    oSmtp.PickupDirectoryLocation = sDirectory
                    oSmtp.Send(oMessage)
                End Using
                Return True
            Catch ex As Exception
                oClientInfo.LogSysEvent("EmailClient.bSend: " & ex.Message)
                Return False
            End Try
        End Function

    End Class

End Namespace
