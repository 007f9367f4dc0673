' Hands records of tdTransferAccounting to an external accounting application through an
' AccInterface object that is created at run time, either one record at a time, as a filtered
' batch, or as an undo. moGetInterface picks the application for a division from
' tdTransferAccountingSettings, maps it to a component through tdTransferAccountingApps and
' creates the object. Each operation opens the interface, calls goInitTransfer, calls
' gbStartTransfer where a header is needed, does its work and ends with gCloseTransfer. Record
' status 1 marks a successful transfer and 2 a failed one; undo sets 0. Each attempt also writes a
' row in tdTransferAccountingBatchItems, and an undone row gets status 3. A system lock on
' "TransferAccounting" plus the TransferID covers the work on each record.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions

''' <summary>
''' All members are Shared and nothing is kept between calls, except state the caller passes back
''' in, such as the DynamicObject returned by goStartOpenItemsBatch.
''' </summary>
Public Class BatchTransfer

#Region " Übergabe einzelne Transaktion "

    ''' <summary>
    ''' When oInterface is Nothing, the method opens its own interface and session, writes its own
    ''' header and closes the session at the end. When a caller such as glTransferBatch supplies
    ''' them, they are reused and closing is left to that caller. Returns True only if the record
    ''' was not already transferred and gbProcessTransfer succeeded.
    ''' </summary>
    Public Shared Function gbTransferItem(ByVal oClientInfo As Sys.Data.ClientInfo, _
            ByVal lTransferID As Integer, _
            ByVal lTransferBatch As Integer, _
            Optional ByVal oInterface As AccInterface = Nothing, _
            Optional ByVal oTransfer As Object = Nothing, _
            Optional ByVal lTargetApp As Integer = 0) As Boolean

        ' Set only when this call opened the session, so ErrExit closes sessions it owns and never
        ' one a caller passed in.
        Dim bTransferStarted As Boolean
        Dim lBatchItemID As Integer
        Dim lDivisionNr As Integer
        Dim sSQL As String
        Dim oParams As DynamicObject
        Dim bResult As Boolean
        Dim sLockMessage As String = ""
        Dim sTransferInfo As String = ""

        bResult = True


        'Interface öffnen 
        If oInterface Is Nothing Then
            ' The division comes from the record itself. A missing row or a DivisionNr of 0 yields
            ' 0, which falls back to the client's current division.
            lDivisionNr = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdTransferAccounting", "TransferID=" & lTransferID, 0, DataSources.wfDBDataSource)
            If lDivisionNr = 0 Then
                lDivisionNr = oClientInfo.oClientProperties.lDivisionNr
            End If
            ' lTargetApp is passed ByRef. If it is 0, moGetInterface fills it from the division
            ' settings, so the batch item row and the after event later record the application
            ' that was actually used.
            oInterface = moGetInterface(oClientInfo, lDivisionNr, lTargetApp)
            If oInterface Is Nothing Then
                oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Interner Fehler bei Fibu-Übergabe: Applikation konnte nicht geöffnet werden"), "", wfEnumErrorTypes.wfErrorInternal)
                bResult = False
                ' Jumping here skips the status update and the batch item insert, so a failed
                ' setup leaves no row in tdTransferAccountingBatchItems.
                GoTo ErrExit
            End If

            'Übergabe-Startup
            oTransfer = oInterface.goInitTransfer(oClientInfo, lDivisionNr)
            If oTransfer Is Nothing Then
                bResult = False
                GoTo ErrExit
            End If
            bTransferStarted = True

            'Header schreiben und Übergabevariablen in Transferobjekt hinzufügen
            oParams = New DynamicObject
            oParams.Prop("TransferType") = 1
            ' The header is written with TransferType 1. The generic message is added only when
            ' the interface reported nothing itself, so a more specific error is kept.
            If oInterface.gbStartTransfer(oClientInfo, oTransfer, oParams, True) = False Then
                If oClientInfo.oErrors.lCount = 0 Then
                    oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Interner Fehler bei Fibu-Übergabe: Datenheader konnte nicht geschrieben werden"), "", wfEnumErrorTypes.wfErrorInternal)
                End If
                bResult = False
                GoTo ErrExit
            End If
        End If

        'Locken und Status einlesen 
        If Sys.Main.SysLocks.gbSetSysLock(oClientInfo, wfEnumSysLockTypes.wfSysLockRecord, "TransferAccounting", CStr(lTransferID), sLockMessage) = False Then
            ' The lock could not be taken. The lock service's message becomes the error, and
            ' ErrExit still runs the release.
            oClientInfo.oErrors.bAdd(0, sLockMessage, "", wfEnumErrorTypes.wfErrorInternal)
            bResult = False
            GoTo ErrExit
        End If
        ' A record already at status 1 is not processed again. The code still falls through, so a
        ' batch item with status 2 and this message is written, while the update at the
        ' TransferStatus<>1 filter leaves the record at 1.
        If 1 = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "TransferStatus", "tdTransferAccounting", "TransferID=" & lTransferID, 0, DataSources.wfDBDataSource) Then
            oClientInfo.oErrors.bAdd(0, Sys.Tools.StringFunctions.Replace(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Satz '$1' wurde breits übergeben"), "$1", CStr(lTransferID), True), "", wfEnumErrorTypes.wfErrorInternal)
            bResult = False
        End If

        'Übergabeverarbeitung
        If bResult = True Then
            ' Clearing the errors before processing means sErrText afterwards holds only what
            ' gbProcessTransfer reported. In a batch, this keeps an earlier item's messages out of
            ' this item's ErrorMessage.
            oClientInfo.oErrors.bClear()
            ' sTransferInfo is filled by the interface and stored as ExternalID in the batch item
            ' row.
            bResult = oInterface.gbProcessTransfer(oClientInfo, oTransfer, lTransferID, sTransferInfo)
        End If

        If bResult = True Then
            sSQL = "TransferStatus=1"
        Else
            sSQL = "TransferStatus=2"
        End If
        ' The TransferStatus<>1 condition keeps an earlier successful transfer from being
        ' downgraded to 2 by a failed repeat.
        Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdTransferAccounting", sSQL, "TransferID=" & lTransferID & " AND TransferStatus<>1")


        'Batch-Item eintragen
        lBatchItemID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdTransferAccountingBatchItems")
        ' One batch item row is written for each attempt, whether it succeeded or failed.
        ' TransferDate is the client's booking date, not the current time.
        sSQL = "INSERT INTO tdTransferAccountingBatchItems (" &
            "BatchItemID,BatchID,TransferID,TransferDate,TargetApp,TransferStatus,ErrorMessage,ExternalID" &
            ") VALUES (" _
            & lBatchItemID & "," _
            & lTransferBatch & "," _
            & lTransferID & "," _
            & Sys.Data.DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & "," _
            & lTargetApp & ","
        If bResult = True Then
            sSQL = sSQL & "1,NULL"
        Else
            ' Failure rows carry the error text cut to 255 characters; success rows get NULL as
            ' ErrorMessage.
            sSQL = sSQL & "2," & Sys.Data.DataTools.gsStr2Sql(Left(oClientInfo.oErrors.sErrText, 255))
        End If
        sSQL = sSQL & "," & Sys.Data.DataTools.gsStr2Sql(sTransferInfo) & ")"

        Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL)

        'SysEvent aufrufen 
        oParams = New DynamicObject()
        ' The after event fires for successful and failed attempts alike. It is skipped only when
        ' setup jumped to ErrExit.
        oParams.Prop("Result") = bResult
        oParams.Prop("TransferID") = lTransferID
        oParams.Prop("BatchID") = lTransferBatch
        oParams.Prop("BatchItemID") = lBatchItemID
        oParams.Prop("TargetApp") = lTargetApp
        Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "TransferAccounting", "TransferItem", "", oParams)


ErrExit:
        ' Cleanup order: close the owned session, then release the record lock. The release also
        ' runs on paths where the lock was never set.
        If bTransferStarted = True Then
            oInterface.gCloseTransfer(oClientInfo, oTransfer)
        End If
        Sys.Main.SysLocks.gReleaseSysLock(oClientInfo, "TransferAccounting", CStr(lTransferID))

        Return bResult

    End Function

#End Region

#Region " Methoden für offene Posten (Projektion) mit XML-Struktur "

    ''' <summary>
    ''' Opens a session for the client's current division, asks the interface for one customer's
    ''' open items as XML and closes the session. No gbStartTransfer header is written. Returns ""
    ''' with an entry in oErrors when the interface or session cannot be opened.
    ''' </summary>
    Public Shared Function gsXmlGetCustomerOpenItems(ByVal oClientInfo As Sys.Data.ClientInfo, _
            ByVal lCustomerID As Integer) As String

        Dim sXML As String = ""
        Dim oInterface As AccInterface
        Dim lTargetApp As Integer

        Dim oTransfer As Object

        ' lTargetApp starts at 0, so moGetInterface resolves the application from the division
        ' settings.
        oInterface = moGetInterface(oClientInfo, oClientInfo.oClientProperties.lDivisionNr, lTargetApp)
        If oInterface Is Nothing Then
            oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Auslesen der offenen Posten: Applikation konnte nicht geöffnet werden"), "", wfEnumErrorTypes.wfErrorInternal)
            GoTo ErrExit
        End If

        oTransfer = oInterface.goInitTransfer(oClientInfo, oClientInfo.oClientProperties.lDivisionNr)
        If oTransfer Is Nothing Then
            oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Auslesen der offenen Posten: Transfer konnte nicht gestartet werden"), "", wfEnumErrorTypes.wfErrorInternal)
            GoTo ErrExit
        End If
        sXML = oInterface.gsXmlGetOpenItemsCust(oClientInfo, oTransfer, lCustomerID)

        ' Reached only on the success path; the failure paths above have no session open that
        ' would need closing.
        oInterface.gCloseTransfer(oClientInfo, oTransfer)

ErrExit:
        Return sXML
    End Function

#End Region

#Region " Methoden für offene Posten (Projektion) als Einzeltransfer  "

    ''' <summary>
    ''' Opens an interface and a session once and returns them under "Interface" and "Transfer". A
    ''' caller can then make many gsXmlGetCustomerOpenItemsBatch calls and ends with
    ''' gbCloseOpenItemsBatch. Returns Nothing if either step fails.
    ''' </summary>
    Public Shared Function goStartOpenItemsBatch(ByVal oClientInfo As Sys.Data.ClientInfo) As DynamicObject
        Dim oParams As New DynamicObject

        Dim oInterface As AccInterface
        Dim lTargetApp As Integer

        Dim oTransfer As Object

        ' Stays the result on every jump to ErrExit, so the caller tests for Nothing.
        goStartOpenItemsBatch = Nothing

        oInterface = moGetInterface(oClientInfo, oClientInfo.oClientProperties.lDivisionNr, lTargetApp)
        If oInterface Is Nothing Then
            oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Auslesen der offenen Posten: Applikation konnte nicht geöffnet werden"), "", wfEnumErrorTypes.wfErrorInternal)
            GoTo ErrExit
        End If

        oTransfer = oInterface.goInitTransfer(oClientInfo, oClientInfo.oClientProperties.lDivisionNr)
        If oTransfer Is Nothing Then
            oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Auslesen der offenen Posten: Transfer konnte nicht gestartet werden"), "", wfEnumErrorTypes.wfErrorInternal)
            GoTo ErrExit
        End If

        ' The keys "Interface" and "Transfer" must match the ones read back by the Batch query and
        ' close methods.
        oParams.Prop("Interface") = oInterface
        oParams.Prop("Transfer") = oTransfer

        goStartOpenItemsBatch = oParams

ErrExit:

    End Function

    ''' <summary>
    ''' Reuses the session held in oParams and leaves it open. Returns "" when oParams is Nothing.
    ''' </summary>
    Public Shared Function gsXmlGetCustomerOpenItemsBatch(ByVal oClientInfo As Sys.Data.ClientInfo, _
            ByVal oParams As DynamicObject, _
            ByVal lCustomerID As Integer) As String

        Dim oInterface As AccInterface
        Dim oTransfer As Object
        Dim sXML As String

        If oParams Is Nothing Then
            Return ""
        End If

        ' DirectCast expects the AccInterface stored by goStartOpenItemsBatch under this key.
        oInterface = DirectCast(oParams.vntProp("Interface", Nothing), AccInterface)
        oTransfer = oParams.vntProp("Transfer", Nothing)

        sXML = oInterface.gsXmlGetOpenItemsCust(oClientInfo, oTransfer, lCustomerID)

        Return sXML

    End Function

    Public Shared Function gbCloseOpenItemsBatch(ByVal oClientInfo As Sys.Data.ClientInfo, _
            ByVal oParams As DynamicObject) As Boolean

        Dim oInterface As AccInterface
        Dim oTransfer As Object

        If oParams Is Nothing Then
            Return False
        End If

        ' Reads the same pair stored by goStartOpenItemsBatch; after gCloseTransfer the stored
        ' transfer is closed.
        oInterface = DirectCast(oParams.vntProp("Interface", Nothing), AccInterface)
        oTransfer = oParams.vntProp("Transfer", Nothing)

        ' Returns True whenever oParams is not Nothing; the outcome of gCloseTransfer is not
        ' checked.
        oInterface.gCloseTransfer(oClientInfo, oTransfer)

        Return True
    End Function

#End Region

#Region " Übergabe eines Batches "

    ''' <summary>
    ''' Selects every record of the division not yet at status 1 that matches the filters, in
    ''' TransferID order. It writes a batch header, opens one session with the date range and
    ''' BatchID, then runs gbTransferItem for each record with the shared interface. Returns the new
    ''' BatchID, or 0 when nothing matches or setup fails.
    ''' </summary>
    Public Shared Function glTransferBatch(ByVal oClientInfo As Sys.Data.ClientInfo, _
            ByVal lItemType As Integer, _
            ByVal dtDateFrom As Date, _
            ByVal dtDateTo As Date, _
            ByVal lDivisionNr As Integer, _
            ByVal sBatchDesc As String) As Integer

        Dim lBatchID As Integer
        Dim sWhere As String
        Dim lTargetApp As Integer
        Dim sSQL As String
        Dim oParams As DynamicObject

        Dim rs As Sys.Data.Recordset
        Dim oInterface As AccInterface
        Dim oTransfer As Object

        ' A division of 0 means the client's current one; the DivisionNr filter is always applied.
        If lDivisionNr = 0 Then
            lDivisionNr = oClientInfo.oClientProperties.lDivisionNr
        End If

        'Records für Transfer ermitteln und Abbruch wenn nichts vorhanden
        sWhere = "TransferStatus<>1"
        ' The third argument is the condition for adding the term: ItemType is added only for a
        ' nonzero lItemType, and each date bound only when gbDate holds for that date. With
        ' lItemType 0, records of every type are selected.
        sWhere = Sys.Data.DataTools.gsClauseAnd(sWhere, "ItemType=" & lItemType, (lItemType <> 0))
        sWhere = Sys.Data.DataTools.gsClauseAnd(sWhere, "DivisionNr=" & lDivisionNr)
        sWhere = Sys.Data.DataTools.gsClauseAnd(sWhere, "LogDate>=" & Sys.Data.DataTools.gsDate2Sql(dtDateFrom), gbDate(dtDateFrom))
        sWhere = Sys.Data.DataTools.gsClauseAnd(sWhere, "LogDate<=" & Sys.Data.DataTools.gsDate2Sql(dtDateTo), gbDate(dtDateTo))

        ' Only TransferID is needed, since gbTransferItem reads everything else for each record.
        rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "TransferID", "tdTransferAccounting", sWhere, "", "TransferID")
        ' An empty selection is reported as a system info message; no batch header is written and
        ' 0 is returned.
        If rs.EOF = True Then
            rs.Close()
            oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Keine offenen Übergabesätze vorhanden!"), "", wfEnumErrorTypes.wfSysInfo)
            GoTo ErrExit
        End If

        'Interface öffnen 
        oInterface = moGetInterface(oClientInfo, lDivisionNr, lTargetApp)
        ' The application is resolved once and passed to every item, so all items of one batch go
        ' to the same target application.
        If oInterface Is Nothing Then
            rs.Close()
            GoTo ErrExit
        End If

        'Übergabe-Startup
        oTransfer = oInterface.goInitTransfer(oClientInfo, lDivisionNr)
        If oTransfer Is Nothing Then
            rs.Close()
            GoTo ErrExit
        End If

        'Batch-Header schreiben 
        lBatchID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdTransferAccountingBatches")
        ' The batch row is inserted before gbStartTransfer so that its BatchID can travel in the
        ' header parameters.
        sSQL = "INSERT INTO tdTransferAccountingBatches(" _
            & "BatchID,UserID,BatchDesc,BatchDate,DivisionNr) " _
            & " VALUES (" _
            & lBatchID & "," _
            & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," _
            & Sys.Data.DataTools.gsStr2Sql(sBatchDesc) & "," _
            & Sys.Data.DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & "," _
            & lDivisionNr _
            & ")"
        Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL)

        'Übergabe-Header schreiben und Übergabevariablen in Transferobjekt hinzufügen
        oParams = New DynamicObject
        ' Besides TransferType 1, the batch header carries DateFrom, DateTo and BatchID for the
        ' interface.
        oParams.Prop("TransferType") = 1
        oParams.Prop("DateFrom") = dtDateFrom
        oParams.Prop("DateTo") = dtDateTo
        oParams.Prop("BatchID") = lBatchID
        ' ErrExit does no cleanup in this method, so the recordset and session are closed here
        ' before jumping.
        If oInterface.gbStartTransfer(oClientInfo, oTransfer, oParams, True) = False Then
            If oClientInfo.oErrors.lCount = 0 Then
                oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Interner Fehler bei Fibu-Übergabe: Datenheader konnte nicht geschrieben werden"), "", wfEnumErrorTypes.wfErrorInternal)
            End If
            rs.Close()
            oInterface.gCloseTransfer(oClientInfo, oTransfer)
            GoTo ErrExit
        End If

        'Durchlaufen Records und einzeln übergeben 
        Do While rs.EOF = False
            ' The result of gbTransferItem is ignored. A failed item shows up only as status 2 and
            ' a batch item row with its error, and the loop carries on with the next record.
            gbTransferItem(oClientInfo, rs.Fields("TransferID").lValue, lBatchID, oInterface, oTransfer, lTargetApp)
            rs.MoveNext()
        Loop
        'Quellrecordset schliessen
        rs.Close()

        ' The shared session is closed once after the loop, because gbTransferItem did not open it
        ' and so does not close it.
        oInterface.gCloseTransfer(oClientInfo, oTransfer)

        glTransferBatch = lBatchID

ErrExit:
    End Function

#End Region

#Region " Rückgängig machen Transfer "


    ''' <summary>
    ''' Undoes one record by counting its batch items with status 1. With none, the record is only
    ''' reset to 0 and True is returned. With more than one, an error is added. With exactly one,
    ''' that item's application is asked to undo it. Error paths leave the default False.
    ''' </summary>
    Public Shared Function gbUndoTransferItem(ByVal oClientInfo As Sys.Data.ClientInfo, _
        ByVal lTransferID As Integer, _
        Optional ByVal oInterface As AccInterface = Nothing, _
        Optional ByVal oTransfer As Object = Nothing) As Boolean

        Dim lTargetApp As Integer
        Dim lBatchItemID As Integer
        Dim bResult As Boolean
        Dim sCountWhere As String
        Dim lItemCount As Integer
        Dim bTransferStarted As Boolean
        Dim rs As Sys.Data.Recordset
        Dim lDivisionNr As Integer
        Dim sLockMessage As String = ""

        'Lock
        If Sys.Main.SysLocks.gbSetSysLock(oClientInfo, wfEnumSysLockTypes.wfSysLockRecord, "TransferAccounting", CStr(lTransferID), sLockMessage) = False Then
            ' If the lock fails the method returns False at once; there is nothing to release.
            oClientInfo.oErrors.bAdd(0, sLockMessage, "", wfEnumErrorTypes.wfErrorInternal)
            GoTo ErrExit
        End If

        'Anzahl Totalübergabe-Sätze
        sCountWhere = "TransferID=" & lTransferID & " AND TransferStatus=1"
        ' Batch items are counted instead of reading the record status, because one record can
        ' have successful items for several target applications.
        lItemCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdTransferAccountingBatchItems", sCountWhere, "*", DataSources.wfDBDataSource)

        ' Example: a record that only failed (status 2) has no items at status 1, so it is simply
        ' set to 0 with no call to any application.
        If lItemCount = 0 Then
            'Keine Übergabe erfolgt, Löschen durchführbar
            Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdTransferAccounting", "TransferStatus=0", "TransferID=" & lTransferID)
            ' Each branch releases the lock itself, since ErrExit here performs no cleanup.
            Sys.Main.SysLocks.gReleaseSysLock(oClientInfo, "TransferAccounting", CStr(lTransferID))
            gbUndoTransferItem = True
            GoTo ErrExit
        ElseIf lItemCount > 1 Then
            'mehrere Übergabe-Sätze vorhanden (an mehrere Anwendungen übergeben) => Fehler
            oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Löschen: Diese Buchung wurde an mehrere Anwendungen übergeben"), "", wfEnumErrorTypes.wfErrorInternal)
            Sys.Main.SysLocks.gReleaseSysLock(oClientInfo, "TransferAccounting", CStr(lTransferID))
            GoTo ErrExit
        Else
            'Übergabe-Satz vorhanden (eine Applikation)

            'Batch-Item ID und Targetapp ermitteln
            rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "BatchItemID,TargetApp", "tdTransferAccountingBatchItems", sCountWhere)
            ' sCountWhere matches exactly one row here, the item that was transferred
            ' successfully.
            lBatchItemID = rs.Fields("BatchItemID").lValue
            lTargetApp = rs.Fields("Targetapp").lValue
            rs.Close()

            'Interface öffnen 
            If oInterface Is Nothing Then
                ' The same filter is applied to tdTransferAccounting, so DivisionNr is found only
                ' while the record itself is at status 1; otherwise 0 is used.
                lDivisionNr = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdTransferAccounting", sCountWhere, 0, DataSources.wfDBDataSource)
                ' lTargetApp is nonzero here, taken from the batch item, so moGetInterface skips
                ' the settings lookup. It opens the application that received the item, even if
                ' the division is now configured for another.
                oInterface = moGetInterface(oClientInfo, lDivisionNr, lTargetApp)
                If oInterface Is Nothing Then
                    Sys.Main.SysLocks.gReleaseSysLock(oClientInfo, "TransferAccounting", CStr(lTransferID))
                    oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Löschen: Applikation konnte nicht geöffnet werden"), "", wfEnumErrorTypes.wfErrorInternal)
                    GoTo ErrExit
                End If

                'Übergabe-Startup
                oTransfer = oInterface.goInitTransfer(oClientInfo, lDivisionNr)
                If oTransfer Is Nothing Then
                    Sys.Main.SysLocks.gReleaseSysLock(oClientInfo, "TransferAccounting", CStr(lTransferID))
                    GoTo ErrExit
                End If
                bTransferStarted = True
            End If

            ' The undo is keyed on the BatchItemID that the interface was given when the item was
            ' transferred.
            bResult = oInterface.gbUndoProcess(oClientInfo, oTransfer, lBatchItemID)
            If bResult = True Then
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdTransferAccounting", "TransferStatus=0", "TransferID=" & lTransferID)
                ' Status 3 keeps the history row but removes it from the status 1 count that later
                ' undos rely on.
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdTransferAccountingBatchItems", "TransferStatus=3", "BatchItemID=" & lBatchItemID)
            End If

            ' Only a session opened by this call is closed; a caller's shared session stays open.
            If bTransferStarted = True Then
                oInterface.gCloseTransfer(oClientInfo, oTransfer)
            End If
            Sys.Main.SysLocks.gReleaseSysLock(oClientInfo, "TransferAccounting", CStr(lTransferID))
            gbUndoTransferItem = bResult
        End If

ErrExit:

    End Function

    ''' <summary>
    ''' sTransferIDs is separated by semicolons. If all transferred items among them share one
    ''' application and one division, one session is opened and shared; otherwise each
    ''' gbUndoTransferItem opens its own. Returns True only if every ID was undone.
    ''' </summary>
    Public Shared Function gbUndoTransferItems(ByVal oClientInfo As Sys.Data.ClientInfo, _
        ByVal sTransferIDs As String) As Boolean

        Dim sTransfers() As String
        Dim bResult As Boolean
        Dim sCountWhere As String
        Dim lTargetAppCount As Integer
        Dim lDivisionCount As Integer
        Dim lDivisionNr As Integer
        Dim lTargetApp As Integer
        Dim oInterface As AccInterface = Nothing
        Dim oTransfer As Object = Nothing
        Dim i As Integer
        Dim sIDList As String = ""
        Dim sID As String

        'Anzahl Totalübergabe-Sätze
        For Each sID In Split(sTransferIDs, ";")
            If sIDList <> "" Then sIDList = sIDList & ","
            ' Each part goes through Val and CLng before entering the IN list, so a non-numeric
            ' part becomes 0. For example, "12;abc;7" gives "12,0,7".
            sIDList = sIDList & CStr(CLng(Val(sID)))
        Next
        sCountWhere = "TransferStatus=1 AND TransferID IN(" & sIDList & ")"
        ' Counts distinct values rather than rows, to find out whether a single shared session can
        ' serve all IDs.
        lTargetAppCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdTransferAccountingBatchItems", sCountWhere, "DISTINCT TargetApp", DataSources.wfDBDataSource)
        lDivisionCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdTransferAccounting", sCountWhere, "DISTINCT DivisionNr", DataSources.wfDBDataSource)

        ' If either count is not 1 (for example 0 when nothing is transferred, or 2 applications),
        ' oInterface stays Nothing and every item opens its own session.
        If (lTargetAppCount = 1) And (lDivisionCount = 1) Then
            'Einheitliche Ziel-App und Betriebsstätte
            lTargetApp = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "TargetApp", "tdTransferAccountingBatchItems", sCountWhere, 0, DataSources.wfDBDataSource)
            ' A failure to open the shared interface or session jumps to ErrExit, so no ID is
            ' undone and False is returned.
            lDivisionNr = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdTransferAccounting", sCountWhere, 0, DataSources.wfDBDataSource)
            oInterface = moGetInterface(oClientInfo, lDivisionNr, lTargetApp)
            If oInterface Is Nothing Then
                oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Löschen: Applikation konnte nicht geöffnet werden"), "", wfEnumErrorTypes.wfErrorInternal)
                GoTo ErrExit
            End If

            'Übergabe-Startup
            oTransfer = oInterface.goInitTransfer(oClientInfo, lDivisionNr)
            If oTransfer Is Nothing Then
                GoTo ErrExit
            End If

        End If


        'einzeln rückgängig machen
        bResult = True
        sTransfers = Split(sTransferIDs, ";")
        For i = 0 To UBound(sTransfers)
            ' And, unlike AndAlso, evaluates both sides, so every ID is attempted even after an
            ' earlier failure, and any single failure makes the total False.
            bResult = gbUndoTransferItem(oClientInfo, CInt(Val(sTransfers(i))), oInterface, oTransfer) And bResult
        Next i

        'Transfer ggf. abschliessen
        If Not (oTransfer Is Nothing) Then
            ' A non-Nothing oTransfer exists only when the shared session was opened above.
            oInterface.gCloseTransfer(oClientInfo, oTransfer)
        End If

        'Rückgabe
        gbUndoTransferItems = bResult

ErrExit:

    End Function

#End Region

#Region " Interface-Verwaltung "

    Public Shared Function goGetInterface(ByVal oClientInfo As Sys.Data.ClientInfo, _
            Optional ByVal lDivisionNr As Integer = -1) As AccInterface

        Return goGetInterface(oClientInfo, lDivisionNr, 0)

    End Function

    Public Shared Function goGetInterface(ByVal oClientInfo As Sys.Data.ClientInfo, _
            ByVal lDivisionNr As Integer, _
            ByVal lTargetApp As Integer) As AccInterface

        Dim oInterface As AccInterface

        ' -1 stands for the client's current division; a target application of 0 is resolved from
        ' the division settings.
        If lDivisionNr = -1 Then
            lDivisionNr = oClientInfo.oClientProperties.lDivisionNr
        End If

        ' lTargetApp is ByVal here, so the application resolved inside moGetInterface is not
        ' returned to the caller.
        oInterface = moGetInterface(oClientInfo, lDivisionNr, lTargetApp)
        Return oInterface
    End Function

    Public Shared Function gbCheckTransferItemType(ByVal oClientInfo As Sys.Data.ClientInfo, _
            ByVal lItemType As Integer) As Boolean

        Dim oInterface As AccInterface
        Dim lTargetApp As Integer
        Dim sResultTypes As String = ""


        ' Uses the client's current division; if no interface can be opened, the default False is
        ' returned.
        oInterface = moGetInterface(oClientInfo, oClientInfo.oClientProperties.lDivisionNr, lTargetApp)
        If oInterface Is Nothing Then
            oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Interner Fehler beim Prüfen: Applikation konnte nicht geöffnet werden"), "", wfEnumErrorTypes.wfErrorInternal)
            GoTo ErrExit
        End If

        ' The interface returns its supported item types as a list separated by semicolons in
        ' sResultTypes.
        oInterface.gbCheckTransferTypes(oClientInfo, sResultTypes)
        ' Wrapping both sides in semicolons forces whole-entry matches. For example, sResultTypes
        ' "1;13" and type 3 search ";3;" in ";1;13;" and find nothing.
        If InStr(1, ";" & sResultTypes & ";", ";" & lItemType & ";") > 0 Then
            gbCheckTransferItemType = True
        End If

ErrExit:

    End Function

#End Region

#Region " interne Routinen "

    ''' <summary>
    ''' Resolves the application, looks up its component name, builds the class name and creates the
    ''' object. Every failure adds an error and returns Nothing. lTargetApp is ByRef: a 0 is
    ''' replaced by the configured value and callers see it, while a nonzero value is used as given.
    ''' </summary>
    Friend Shared Function moGetInterface(ByVal oClientInfo As Sys.Data.ClientInfo,
        ByVal lDivisionNr As Integer,
        ByRef lTargetApp As Integer) As AccInterface

        Dim oResult As AccInterface = Nothing
        Dim oInterface As AccInterface = Nothing
        Dim sAppName As String
        Dim strClass As String

        'TargetApp ermitteln  
        If lTargetApp = 0 Then
            ' The 'Application' setting of the division holds the application id; 0 means none is
            ' configured.
            lTargetApp = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='Application' AND DivisionNr=" & lDivisionNr, 0, DataSources.wfDBDataSource)
            If lTargetApp = 0 Then
                oClientInfo.oErrors.bAdd(0, Sys.Tools.StringFunctions.Replace(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Keine Fibu-Applikation für Betriebsstätte $1 konfiguriert"), "$1", CStr(lDivisionNr), True), "", wfEnumErrorTypes.wfErrorInternal)
                GoTo ErrExit
            End If
        End If

        'Applikationsnamen (=Programm-ID der Applikation) suchen
        sAppName = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "AppComponent", "tdTransferAccountingApps", "AppID=" & lTargetApp, "", DataSources.wfDBDataSource)
        If sAppName = "" Then
            oClientInfo.oErrors.bAdd(0, Sys.Tools.StringFunctions.Replace(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Fibu-Applikation '$1' ist nicht registriert"), "$1", CStr(lTargetApp), True), "", wfEnumErrorTypes.wfErrorInternal)
            GoTo ErrExit
        End If

        'Zu startende Klasse erstellen
        strClass = "dorrador.BusinessTasks.OpenItems.TransferAccounting." & sAppName & ".AccInterface"
        ' Example: an AppComponent of X gives class
        ' dorrador.BusinessTasks.OpenItems.TransferAccounting.X.AccInterface, created from
        ' component wfTransferAccountingX. The class name is built before sAppName is overwritten.
        sAppName = "wfTransferAccounting" & sAppName

        ' Any exception from loading or from the cast is swallowed and leaves oInterface as
        ' Nothing, which is reported below with the component name.
        Try
            oInterface = DirectCast(Sys.Tools.BasicFunctions.CreateObject(sAppName, strClass), AccInterface)
        Catch
        End Try

        If oInterface Is Nothing Then
            oClientInfo.oErrors.bAdd(0, Sys.Tools.StringFunctions.Replace(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Interner Fehler bei Fibu-Übergabe: Schnittstelle '$1' konnte nicht geöffnet werden"), "$1", sAppName, True), "", wfEnumErrorTypes.wfErrorInternal)
            GoTo ErrExit
        End If

        oResult = oInterface

ErrExit:
        Return oResult

    End Function

    Friend Shared Function moGetInterface2(ByVal oClientInfo As Sys.Data.ClientInfo,
        ByVal lDivisionNr As Integer,
        ByRef lTargetApp As Integer) As AccInterface2

        Dim oResult As AccInterface2
        Dim oInterface As AccInterface2 = Nothing
        Dim sAppName As String
        Dim strClass As String

        ' Same resolution as moGetInterface, but the result must implement AccInterface2. A
        ' component whose class does not makes DirectCast throw, which ends in the "not supported"
        ' message.
        oResult = Nothing

        'TargetApp ermitteln 
        lTargetApp = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='Application' AND DivisionNr=" & lDivisionNr, 0, DataSources.wfDBDataSource)
        ' Unlike moGetInterface, the incoming lTargetApp is always overwritten from the division
        ' settings.
        If lTargetApp = 0 Then
            oClientInfo.oErrors.bAdd(0, Sys.Tools.StringFunctions.Replace(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Keine Fibu-Applikation für Betriebsstätte $1 konfiguriert"), "$1", CStr(lDivisionNr), True), "", wfEnumErrorTypes.wfErrorInternal)
            GoTo ErrExit
        End If

        'Applikationsnamen (=Programm-ID der Applikation) suchen
        sAppName = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "AppComponent", "tdTransferAccountingApps", "AppID=" & lTargetApp, "", DataSources.wfDBDataSource)
        If sAppName = "" Then
            oClientInfo.oErrors.bAdd(0, Sys.Tools.StringFunctions.Replace(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Fibu-Applikation '$1' ist nicht registriert"), "$1", CStr(lTargetApp), True), "", wfEnumErrorTypes.wfErrorInternal)
            GoTo ErrExit
        End If

        'Zu startende Klasse erstellen 
        strClass = "dorrador.BusinessTasks.OpenItems.TransferAccounting." & sAppName & ".AccInterface"
        sAppName = "wfTransferAccounting" & sAppName


        ' The created object is cast to AccInterface2, so a class that implements only
        ' AccInterface is reported as not supporting this method.
        Try
            oInterface = DirectCast(Sys.Tools.BasicFunctions.CreateObject(sAppName, strClass), AccInterface2)
        Catch
        End Try

        If oInterface Is Nothing Then
            oClientInfo.oErrors.bAdd(0, Sys.Tools.StringFunctions.Replace(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Diese Methode wird von der Schnittstelle '$1' nicht unterstützt"), "$1", sAppName, True), "", wfEnumErrorTypes.wfErrorInternal)
            GoTo ErrExit
        End If

        oResult = oInterface

ErrExit:
        Return oResult

    End Function

#End Region

End Class
