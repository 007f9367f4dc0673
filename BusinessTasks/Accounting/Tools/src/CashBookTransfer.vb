' Transfers the not yet booked positions of one cash book and one booking period into an
' accounting booking session, as a server process that runs in stages. bOpenServerProcess checks
' the "CashBookID;BookingPeriod" parameters and the period, finds or creates the transfer session,
' and stores its ID plus two zeroed counters as client values. bGetItemList returns the IDs of
' unlinked positions, bOpenBatch copies the stored session ID into the batch parameters, and
' bProcessItem saves one session position per item and raises the success or error counter.
' bCloseServerProcess turns both counters into a translated summary. Because of these client
' values, bOpenServerProcess must succeed for the client before bOpenBatch can run.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.Enumerations
Imports dorrador.BusinessTasks.Accounting.Main
Imports dorrador.BusinessTasks.Accounting.Main.CashBooks
Imports dorrador.BusinessTasks.Accounting.Main.Enumerations

Public Class CashBookTransfer
  Implements Sys.Main.IServerProcess

	''' <summary>
	''' Runs its checks in a fixed order before anything is written: parameter count, period locked,
	''' period closed, journal configured. The first failure adds a translated error and returns
	''' False, so no session is created and no client values are set.
	''' </summary>
	Function bOpenServerProcess(ByVal oClientInfo As ClientInfo, _
															ByVal sParams As String) as Boolean Implements Sys.Main.IServerProcess.bOpenServerProcess

		'Übergabe Parameter
		'CashBookID;BookingPeriod
		Dim oParams() As String = StringFunctions.Split(sParams, ";")

		' UBound below 1 means fewer than two fields, so "5" fails and "5;3" passes; any fields
		' after the second are ignored.
		If UBound(oParams) < 1 Then
			oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler bei der Parameterübergabe."))
			Return False
		End If

		dim lBookingPeriod as Integer = glCInt(oParams(1))

		If Sys.Main.Period.gbPeriodLocked(oClientInfo, lBookingPeriod) Then
			oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Buchungsperiode ist gesperrt."))
			Return False
		End If

		If  Sys.Main.Period.gbPeriodClosed(oClientInfo, lBookingPeriod) Then
			oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Buchungsperiode ist bereits abgeschlossen."))
			Return False
		End If

		' A value of 0 means the general property is not set, which stops the transfer.
		dim lBookingJournalID as Integer = GeneralProperties.glGetGeneralProperty( _
																				oClientInfo, _
																				"BookingJournalIDCashBooks")

		If lBookingJournalID = 0 Then
			oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte konfigurieren Sie das Buchungsjournal für die Übergabe."))
			Return False
		End If 

		dim lCashBookID as Integer = glCInt(oParams(0))

		' The division comes from the cash book record and is used both in the session lookup and
		' on a new session, so both always match.
		dim lDivisionNr as Integer = Data.DataMethods.glGetDBValue(oClientInfo, _
																															 "DivisionNr", _
																															 "tdCashBooks", _
																															 "CashBookID=" & lCashBookID)
																										
		'Sitzung vorhanden?
		dim sCriteria as String = "SessionType=" & wfEnumAccountingSessionTypes.wfCashBookTransfer & _
															"  AND DivisionNr=" & lDivisionNr & _
															" AND BookingJournalID=" & lBookingJournalID & _
															" AND BookingPeriod=" & lBookingPeriod & _ 
															" AND ReferenceID=" & lCashBookID

		' A result of 0 means no matching session, so a new one is created. A match means a
		' repeated run for the same cash book, period, journal and division adds its positions to
		' the existing session.
		dim lSessionID as Integer = Data.DataMethods.glGetDBValue(oClientInfo, _
																															"SessionID", _
																															"tdBookingSessions", _
																															sCriteria)

		'Wenn Nicht, Sitzung anlegen
		If lSessionID = 0 Then
			
			' The caption is built from the translated word, the cash book description and the
			' period caption.
			dim sCaption as String = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kassenbuch") & _
															 " " & _
															 Sys.Main.Entities.gsGetEntityDesc(oClientInfo,"CashBooks", lCashBookID) & _
															 " " & _
														 	 Sys.Main.Period.gsGetPeriodCaption(oClientInfo, lBookingPeriod)


			' Only the first 50 characters are kept; a 62 character caption loses its last 12.
			sCaption = StringFunctions.Left(sCaption, 50)

			'Wenn Nicht, Sitzung anlegen
			Dim oSession as BusinessTasks.Accounting.Main.Session = 	SessionMethods.goCreateNewSession(oClientInfo, sCaption, wfEnumSessionModes.wfAccountingTransferSession)

			' SessionType, DivisionNr, BookingJournalID, ReferenceID and BookingPeriod are fields
			' the lookup above filters on. Without them a later run would not find this session.
			oSession.oMember.Prop("SessionType").Value = wfEnumAccountingSessionTypes.wfCashBookTransfer
			oSession.oMember.Prop("DivisionNr").Value = lDivisionNr
			oSession.oMember.Prop("BookingJournalID").Value = lBookingJournalID
			oSession.oMember.Prop("ReferenceID").Value = lCashBookID
			oSession.oMember.Prop("BookingPeriod").Value = lBookingPeriod

			' If the insert fails, the method returns before the client values are set, so
			' bOpenBatch later finds no session ID.
			If Not oSession.bInsert(oClientInfo) Then
				oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Erstellen der Buchungssitzung für die Übergabe."))
				Return False
			End If

			' SessionID is read only after bInsert has succeeded.
			lSessionID = oSession.oMember.lProp("SessionID")
		End If

		' The counters are reset on every open, so the closing summary counts only this run.
		ClientValues.gbSetClientValue(oClientInfo, "CashBookTransfer_SessionID", lSessionID)
		ClientValues.gbSetClientValue(oClientInfo, "CashBookTransfer_BookingOK", 0)
		ClientValues.gbSetClientValue(oClientInfo, "CashBookTransfer_BookingErr", 0)

		
		Return True

	End Function

	''' <summary>
	''' Uses the same parameter check as bOpenServerProcess and builds a semicolon separated list of
	''' the positions still to transfer. With no matching rows it returns an empty string and still
	''' returns True.
	''' </summary>
	Public Function bGetItemList(ByVal oClientInfo As Sys.Data.ClientInfo, _
															 ByVal sParams As String, _
															 ByRef sItemList As String) As Boolean Implements Sys.Main.IServerProcess.bGetItemList

		dim bFirstInserted as Boolean = False
		dim oFsItemList as New Sys.Tools.FastString
	 
		dim sParamsArr() as String = StringFunctions.Split(sParams, ";")

		If UBound(sParamsArr) < 1 Then
			oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler bei der Parameterübergabe"))
			Return False
		End If

		dim lCashBookID as Integer =  glCInt(sParamsArr(0))
		dim lBookingPeriod as Integer  = glCInt(sParamsArr(1))
		' A BookingPosID of 0 or NULL marks a position not yet linked to a booking. bProcessItem
		' sets it only on success, so a rerun picks up failed positions again and skips
		' transferred ones.
		dim sCriteria as String = "CashBookID=" & lCashBookID & _
															" AND BookingPeriod=" & lBookingPeriod & _
															" AND (BookingPosID=0 OR BookingPosID IS NULL)"

		' Items are processed in booking date order, then by position number, with PosID deciding
		' ties.
		dim sOrder as String = "BookingDate,PosNumber,PosID"
															
		Dim rs as FastRecordset = Sys.Data.DataMethods.gfrsGetFastRecordset( oClientInfo, _
																								"PosID", _
																								"tdCashBookPos", _
																								sCriteria, _
																								"", _
																								sOrder)

		
		Do Until rs.EOF
								
			' The flag adds the separator before each ID except the first; IDs 4, 9 and 12 give
			' "4;9;12".
			If bFirstInserted Then
				oFSItemList.bAppend(";")
			Else
				bFirstInserted = True 
			End If
				
			oFsItemList.bAppend(rs(0).lValue)
			rs.MoveNext()

		Loop

		sItemList = oFSItemList.sString

		Return True


	End Function

	Public Function bOpenBatch(ByVal oClientInfo As ClientInfo, _
														 ByVal sParams As String, _
														 ByVal oParams As Sys.Tools.DynamicObject) As Boolean Implements Sys.Main.IServerProcess.bOpenBatch
														 
														
		' A 0 here means bOpenServerProcess did not run or did not succeed for this client.
		dim lSessionID as Integer = Data.ClientValues.glGetClientValue(oClientInfo, "CashBookTransfer_SessionID")

		If lSessionID = 0 Then
			oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Auslesen der Sitzungsnummer"))
			Return False
		End If
		oParams.Prop("SessionID").Value = lSessionID

		
		Return True

	End Function


	''' <summary>
	''' Loads the cash book position, its cash book and its template, and stops with False if any of
	''' them is missing. It then builds, fills and saves one session position. A failed save is
	''' recorded and counted but still returns True.
	''' </summary>
	Public Function bProcessItem(ByVal oClientInfo As Sys.Data.ClientInfo, _
																ByVal sParams As String, _
																ByVal oParams As Sys.Tools.DynamicObject, _
																ByVal sItemID As String) As Boolean Implements Sys.Main.IServerProcess.bProcessItem



      Dim rsCashBookPos As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset( _
                                                oClientInfo, _
                                                "*", _
                                                "tdCashBookPos", _
                                                "PosID=" & glCInt(sItemID))

      If rsCashBookPos.EOF Then
        oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Buchungsposition."))
        Return False
      End If

      Dim rsCashBook As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset( _
                                                oClientInfo, _
                                                "*", _
                                                "tdCashBooks", _
                                                "CashBookID=" & rsCashBookPos("CashBookID").lValue)


      If rsCashBook.EOF Then
        oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Kassendaten."))
        Return False
      End If

      Dim rsTemplate As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset( _
                                                oClientInfo, _
                                                "*", _
                                                "tdCashBookTemplates", _
                                                "TemplateID=" & rsCashBookPos("TemplateID").lValue)
      If rsTemplate.EOF Then
        oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Schablone."))
        Return False
      End If

      Dim oPos As New BusinessTasks.Accounting.Main.SessionPos
			
      ' Session values are set up before the individual fields, so the assignments below take
      ' precedence over anything this call filled in.
      oPos.bInitSessionValues(oClientInfo, oParams.lProp("SessionID"))

			oPos.oMember.Prop("SessionID").Value = oParams.lProp("SessionID")
			oPos.oMember.Prop("DivisionNr").Value = rsCashBook("DivisionNr").lValue

      ' The document number joins the cash book prefix, the period and the position number; prefix
      ' "KB", period 3 and position "17" give "KB3_17".
      oPos.oMember.Prop("DocumentNumber").Value = rsCashBook("BookingPrefix").sValue & rsCashBookPos("BookingPeriod").lValue & "_" & rsCashBookPos("PosNumber").sValue
      oPos.oMember.Prop("DocumentNumber2").Value = rsCashBookPos("DocumentNumber").sValue
			oPos.oMember.Prop("BookingDate").Value = rsCashBookPos("BookingDate").dtValue
			oPos.oMember.Prop("BookingPeriod").Value = rsCashBookPos("BookingPeriod").lValue
      oPos.oMember.Prop("UserName").Value = rsCashBookPos("UserName").sValue

      ' When gbDate rejects the document date, the booking date is used instead.
      If gbDate(rsCashBookPos("DocumentDate").dtValue) Then
        oPos.oMember.Prop("DocumentDate").Value = rsCashBookPos("DocumentDate").dtValue
      Else
        oPos.oMember.Prop("DocumentDate").Value = rsCashBookPos("BookingDate").dtValue
      End If

			oPos.oMember.Prop("CreditAccountType").Value = wfEnumAccountTypes.wfGLAccount
			oPos.oMember.Prop("DebitAccountType").Value = wfEnumAccountTypes.wfGLAccount

      ' With direction 1 the cash book account is debited and the contra account credited. Any
      ' other value swaps the two accounts.
      If rsCashBookPos("BookingDirection").lValue = 1 Then
				'Kassenausgabe
				oPos.oMember.Prop("DebitAccount").Value = rsCashBook("AccountID").lValue
				oPos.oMember.Prop("CreditAccount").Value = rsCashBookPos("ContraAccountID").lValue
      Else
				'Kasseneinnahmen
        oPos.oMember.Prop("DebitAccount").Value = rsCashBookPos("ContraAccountID").lValue
        oPos.oMember.Prop("CreditAccount").Value = rsCashBook("AccountID").lValue
      End If

      oPos.oMember.Prop("CurrUnit").Value = rsCashBook("CurrUnit").sValue
      ' The rate is looked up for the booking date in the cash book's currency.
      oPos.oMember.Prop("CurrRate").Value = Currencies.gdCurrRate(oClientInfo, rsCashBookPos("BookingDate").dtValue, rsCashBook("CurrUnit").sValue)
      oPos.oMember.Prop("BookingAmount").Value = rsCashBookPos("BookingAmount").cValue
      oPos.oMember.Prop("TaxAmount").Value = rsCashBookPos("TaxAmount").cValue
      oPos.oMember.Prop("TaxKey").Value = rsCashBookPos("TaxKey").lValue

      ' A cost accounting line is added only when the template names a cost center or a cost
      ' objective.
      If (rsTemplate("CostCenter").lValue <> 0) Or (rsTemplate("CostObjective").lValue <> 0) Then

        'Kostensatzposition erzeugen
        Dim oCA As New BusinessTasks.Accounting.Main.SessionPosCostAcc
        oCA.bInitCreation(oClientInfo, oPos)

        oCA.oMember.Prop("CostCenter").Value = rsTemplate("CostCenter").lValue
        oCA.oMember.Prop("CostObjective").Value = rsTemplate("CostObjective").lValue
        ' Direction 0 puts the net amount on the debit side, and any other value puts it on the
        ' credit side; a booking of 119 with tax 19 gives 100.
        If rsCashBookPos("BookingDirection").lValue = 0 Then
          oCA.oMember.Prop("CreditAmount").Value = 0
          oCA.oMember.Prop("DebitAmount").Value = rsCashBookPos("BookingAmount").cValue - rsCashBookPos("TaxAmount").cValue
        Else
          oCA.oMember.Prop("DebitAmount").Value = 0
          oCA.oMember.Prop("CreditAmount").Value = rsCashBookPos("BookingAmount").cValue - rsCashBookPos("TaxAmount").cValue
        End If

        'Kostenstellenposition hinzufügen
        oPos.oCostAccs.bAdd(oCA)

      End If

			'BookingTemplateID
      Dim lBookingTemplateID As Integer = rsTemplate("BookingTemplateID").lValue

      ' A template ID of 0 derives the booking template from the accounts; otherwise the stored
      ' booking template is applied.
      If lBookingTemplateID = 0 Then
        If Not oPos.bInitTemplateValuesFromAccounts(oClientInfo) Then
          oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Buchungsschablone."))
          Return False
        End If
      Else
        If Not oPos.bInitTemplateValues(oClientInfo, lBookingTemplateID) Then
          oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen der Buchungsschablone."))
          Return False
        End If
      End If

			' Text and source are set after the template step, so these values override anything
			' the template set.
			oPos.oMember.Prop("BookingText").Value = rsCashBookPos("BookingText").sValue
			oPos.oMember.Prop("SessionPosSource").Value = wfEnumSessionPosSsource.wfCashBookTransfer

      Dim ok as Boolean = oPos.bSave(oClientInfo, true, true)

      If Not ok Then
        ' On failure the position's state text is stored as the cash book position's error text.
        ' The saved session position is deleted and the error counter goes up, while BookingPosID
        ' stays empty so a later run retries it.
        Data.DataMethods2.gbUpdateMemo(oClientInfo, "tdCashBookPos", "ErrorText", oPos.oMember.sProp("PosStateText"), "PosID=" & rsCashBookPos("PosID").lValue)
        'Position wieder löschen
        SessionPos.bDelete(oClientInfo, oPos.oMember.lProp("PosID"))
        Dim lCnt as Integer = Data.ClientValues.glGetClientValue(oClientInfo, "CashBookTransfer_BookingErr")
        Data.ClientValues.gbSetClientValue(oClientInfo, "CashBookTransfer_BookingErr", lCnt + 1)
      Else
        ' On success the cash book position is linked to the new session position and its old
        ' error text is cleared, which drops it from later item lists.
        Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdCashBookPos", _
                                         "BookingPosID=" & oPos.oMember.lProp("PosID") & ",ErrorText=NULL", _
                                         "PosID=" & rsCashBookPos("PosID").lValue)
        Dim lCnt as Integer = Data.ClientValues.glGetClientValue(oClientInfo, "CashBookTransfer_BookingOK")
        Data.ClientValues.gbSetClientValue(oClientInfo, "CashBookTransfer_BookingOK", lCnt + 1)
      End If

      return True

  End Function

	''' <summary>
	''' Builds the summary from the two counters whether or not bCancel is set, and stores it under
	''' its own client value key.
	''' </summary>
	Function bCloseServerProcess(ByVal oClientInfo As ClientInfo, _
																 ByVal sParams As String, _
																 ByVal bCancel As Boolean) as Boolean _
																 Implements Sys.Main.IServerProcess.bCloseServerProcess

		dim lBatchOK as Integer = Data.ClientValues.glGetClientValue(oClientInfo, "CashBookTransfer_BookingOK")
		dim lBatchERR as Integer = Data.ClientValues.glGetClientValue(oClientInfo, "CashBookTransfer_BookingErr")
		dim sInfo as String

    sInfo = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Das Kassenbuch wurde übergeben") _
						& Sys.Tools.StringFunctions.vbCrLf _
						& Sys.Main.Dictionary.gsTranslate(oClientInfo, "$1 Buchungen übertragen") _
						& Sys.Tools.StringFunctions.vbCrLf _
						& Sys.Main.Dictionary.gsTranslate(oClientInfo, "$2 Buchungen fehlerhaft")
    ' The placeholders are replaced after translation, so translated texts must keep "$1" and "$2"
    ' for the counts to appear.
    sInfo = Sys.Tools.StringFunctions.Replace(sInfo, "$1", lBatchOK, True)
		sInfo = Sys.Tools.StringFunctions.Replace(sInfo, "$2", lBatchERR, True)

		Data.ClientValues.gbSetClientValue(oClientInfo, "CashBookTransferInfo", sInfo)

		Return True

	End Function

	''' <summary>
	''' Does nothing at batch end and always returns True.
	''' </summary>
	Function bCloseBatch(ByVal oClientInfo As ClientInfo, _
										 ByVal sParams As String, _
										 ByVal oParams As Sys.Tools.DynamicObject) As Boolean Implements Sys.Main.IServerProcess.bCloseBatch

		Return True

	End Function


End Class
