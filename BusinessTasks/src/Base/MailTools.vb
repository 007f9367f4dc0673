Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Base.MailTools

    ''' <summary>
    ''' Mails of the program: a saved mail waits in tdMails (state e.g. "Offen" = open) until it is sent,
    ''' and is entered in the contact journal of its addresses (tdSalesContacts).
    ''' </summary>
    Public Class MailTools

        ''' <summary>
        ''' Saves a mail. sTo holds recipients separated by ";", each "address$,$AddressID" (the AddressID
        ''' part may be missing or 0). lSaveMailID names a saved mail to overwrite (0 = a new one); on
        ''' return lMailID and lSaveMailID hold the mail's ID. One journal entry (type sContactTypeID, text
        ''' sContactDesc, subject sContactSubject) is written per recipient with an address.
        ''' sDocumentIDs lists attached tdDocuments IDs (";"-separated).
        ''' </summary>
        Public Shared Function gbSaveMail(ByVal oClientInfo As ClientInfo, ByRef lMailID As Integer, ByRef lSaveMailID As Integer,
                                          ByVal sFrom As String, ByVal sTo As String, ByVal sCC As String, ByVal sBCC As String,
                                          ByVal sSubject As String, ByVal sBody As String, ByVal lPriority As Integer, ByVal bHTML As Boolean,
                                          ByVal sContactDesc As String, ByVal sContactTypeID As String, ByVal sContactSubject As String,
                                          ByVal sMailState As String, Optional ByVal sDocumentIDs As String = "") As Boolean
            Dim colAddresses As New List(Of String)
            Dim colAddressIDs As New List(Of Integer)
            Const lDS As Integer = PublicEnums.wfEnumDataSources.wfDataSourceDefault

            For Each sRecipient As String In Split(If(sTo, ""), ";")
                Dim asParts As String() = Split(sRecipient, "$,$")
                If asParts(0).Trim() <> "" Then colAddresses.Add(asParts(0).Trim())
                If asParts.Length > 1 AndAlso DataTypeFunctions.glCInt(asParts(1)) > 0 Then colAddressIDs.Add(DataTypeFunctions.glCInt(asParts(1)))
            Next
            If colAddresses.Count = 0 Then Return False

            If lSaveMailID > 0 Then
                DataParams.glParamExecute(oClientInfo, "DELETE FROM tdMails WHERE MailID=@p0", lDS, lSaveMailID)
                lMailID = lSaveMailID
            Else
                lMailID = RecordID.glGetNextRecordID(oClientInfo, "tdMails")
            End If
            DataParams.glParamExecute(oClientInfo, "INSERT INTO tdMails (MailID, MailFrom, MailTo, MailCC, MailBCC, Subject, Body, Priority, IsHTML, MailState, DocumentIDs, AddressID, UserName, CreationDate) " &
                                      "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13)", lDS,
                                      lMailID, sFrom, String.Join(";", colAddresses), sCC, sBCC, sSubject, sBody, lPriority, If(bHTML, -1, 0), sMailState,
                                      sDocumentIDs, If(colAddressIDs.Count > 0, colAddressIDs(0), 0), oClientInfo.oClientProperties.sCurrentUser, Date.Now)
            lSaveMailID = lMailID

            For Each lAddressID As Integer In colAddressIDs
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdSalesContacts (ContactID, AddressID, TypeID, ContactDesc, Subject, MailID, UserName, ContactDate) " &
                                          "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", lDS,
                                          RecordID.glGetNextRecordID(oClientInfo, "tdSalesContacts"), lAddressID, DataTypeFunctions.glCInt(sContactTypeID),
                                          sContactDesc, sContactSubject, lMailID, oClientInfo.oClientProperties.sCurrentUser, Date.Now)
            Next
            Return True
        End Function

    End Class

End Namespace
