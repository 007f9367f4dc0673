' Moves files on a schedule each time the event host calls OnBefore. Each row of tdMoveFiles names
' a source folder, a target and an interval in minutes. OnBefore selects the rows that are due and
' hands each source and target to mbMoveFiles, which copies every file to the target and deletes
' the original. It then moves the row's next run time forward. OnInfo and OnAfter do nothing, and
' the publisher and event name are not checked, so any OnBefore call triggers a run.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.FileObjects

Public Class MoveFiles
    Implements Sys.Main.ISysEvents

#Region "ISysEvents"


    Public Sub OnInfo(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents.OnInfo


    End Sub

    Public Sub OnAfter(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents.OnAfter

    End Sub

    Public Sub OnBefore(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents.OnBefore
        Dim rsMoveFiles As Recordset = Nothing
        Dim sHashKey As String = ""

        Try
            ' A row is due when its next time has passed or was never set, so a new row runs on
            ' the first call.
            rsMoveFiles = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdMoveFiles", "MoveNextTime <= " & gsDateTime2Sql(DateTime.Now()) & " or MoveNextTime is null")
            Do While Not rsMoveFiles.EOF
                ' Held outside the loop so the catch can name the failing row. An exception ends
                ' the whole run and leaves the later rows for the next call.
                sHashKey = rsMoveFiles("MoveKey").sValue 'Fehler besser zuordnen zu können
                mbMoveFiles(oClientInfo, rsMoveFiles("MoveSource").sValue, rsMoveFiles("MoveTarget").sValue)
                ' The next time counts from now rather than from the previous schedule, and it is
                ' written whatever mbMoveFiles returned.
                DataMethods2.glDBUpdate(oClientInfo, "tdMoveFiles", "MoveNextTime=" & gsDateTime2Sql(DateTime.Now.AddMinutes(rsMoveFiles("MoveInterval").lValue)), "MoveKey=" & gsStr2Sql(sHashKey))
                rsMoveFiles.MoveNext()
            Loop
        Catch ex As Exception
            oClientInfo.LogSysEvent("unbekannter Fehler beim verschieben von Dateien. Schlüssel:" & sHashKey & vbCrLf & ex.Message)
        Finally
            If Not rsMoveFiles Is Nothing Then rsMoveFiles.Close()
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Returns True after moving every file. Returns False after logging any error, and also when
    ''' the source folder is missing.
    ''' </summary>
    Private Function mbMoveFiles(ByVal oClientInfo As ClientInfo, ByVal sMoveSource As String, ByVal sMoveTarget As String) As Boolean
        Dim oFolder As Folder
        Dim oFile As File

        Try
            ' A target starting with "." goes below the document path in a folder named from the
            ' encrypted database name; the dot itself is dropped.
            If StringFunctions.Left(sMoveTarget, 1) = "." Then
                sMoveTarget = oClientInfo.sDocPath & "\" & _
                    StringFunctions.gsEncryptString(oClientInfo.oClientProperties.sCurrentDatabase(False)) & StringFunctions.Mid(sMoveTarget, 2)
            End If

            oFolder = FileSystem.GetFolder(sMoveSource)

            If oFolder Is Nothing Then
                oClientInfo.LogSysEvent("Order nicht gefunden:" & sMoveSource)
                Exit Function
            End If

            For Each oFile In oFolder.Files
                ' File names are appended directly to source and target, so both must end with a
                ' path separator. Copying with overwrite and then deleting replaces any existing
                ' file at the target.
                FileSystem.CopyFile(sMoveSource & oFile.Name, sMoveTarget & oFile.Name, True)
                FileSystem.DeleteFile(sMoveSource & oFile.Name, True)
            Next

            mbMoveFiles = True
        Catch ex As Exception
            oClientInfo.LogSysEvent("unbekannter Fehler beim verschieben von Dateien:" & ex.Message)
            mbMoveFiles = False
        End Try
    End Function
End Class
