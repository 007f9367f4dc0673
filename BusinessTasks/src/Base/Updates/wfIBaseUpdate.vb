Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate

    ''' <summary>
    ''' A save handler of an edit form. The edit-form save (ie50/system/editsave.aspx) runs every
    ''' class registered for the form in tsEditFormUpdates, in order, through this interface.
    ''' </summary>
    Public Interface IBaseUpdate
        Function gbBaseUpdate(ByVal oClientInfo As ClientInfo, ByVal oUpdate As BaseUpdateInfo) As Boolean
    End Interface

    ''' <summary>
    ''' What the edit form posted: the record ID (empty for a new record), the new and the
    ''' original values as XML, the application path and the edit form's name. A handler that
    ''' inserts hands the new ID back in sNewRecordID; bReload asks the form to load again.
    ''' </summary>
    Public Class BaseUpdateInfo
        Public Property sRecordID As String = ""
        Public Property sNewRecordID As String = ""
        Public Property sXmlNewValues As String = ""
        Public Property sXmlOrigValues As String = ""
        Public Property sAppPath As String = ""
        Public Property sEditName As String = ""
        Public Property bReload As Boolean
    End Class

    Public Class BaseUpdateData
        ''' <summary>
        ''' Builds the message shown when a table could not be saved: the translated lead text,
        ''' the table and the detail that the table definition functions gave.
        ''' </summary>
        Public Shared Function gsGetUpdateErrorMessage(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sMsg As String) As String
            Dim sResult As String = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten") & " (" & sTable & ")"
            If sMsg <> "" Then sResult &= ": " & sMsg
            Return sResult
        End Function
    End Class

End Namespace
