' Copies journal postings into cash books and deletes those copies again. CashBookFMS.OnAfter runs
' after a session position is posted. It reads the position's rows from tdBookingJournalPos. For
' each row whose account has a tdCashBooks entry, it either rejects the posting (FMSBookingMode 1)
' or writes a CashBookPos whose BookingPosID holds the position's PosID (mode 0).
' CashBookFMSUndo.OnBefore follows that same BookingPosID link to delete those cash book rows
' before the position is undone. Both handlers ignore positions from the FMS source, and both
' refuse to touch a period that CashBookFunctions reports as closed.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Accounting.Main

''' <summary>
''' Event handler whose only working member is OnAfter; OnBefore and OnInfo are empty.
''' </summary>
Public Class CashBookFMS
Implements dorrador.Sys.Main.ISysEvents2

  ''' <summary>
  ''' Expects oParam to be a DynamicObject with a "SessionPos" entry. It reports failure by setting
  ''' that object's "Exit" to -1, and sometimes "ErrText" or a message in oClientInfo.oErrors. It
  ''' never sets bError or sMsg.
  ''' </summary>
  Public Sub OnAfter(ByVal oClientInfo As ClientInfo, _
                     ByVal sPublisher As String, _
                     ByVal sEventName As String, _
                     ByVal sParams As String, _
                     ByVal oParam As Object, _
                     ByRef bError As Boolean, _
                     ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnAfter

    Dim oDyn As DynamicObject
    Dim oSessionPos As SessionPos
    Dim lAccountID As Integer, lBookingMode As Integer
    Dim oRsFMS As Recordset
    Dim oCashBookPos As CashBookPos
    Dim oCashBookPosDyn As DynamicObject
    Dim lCashBookID As Integer
    Dim sYourRefText As String, lYourRefAddressID As Integer

    oDyn = DirectCast(oParam, DynamicObject)

    oSessionPos = DirectCast(oDyn.oProp("SessionPos"), SessionPos)
    ' Positions whose source is FMS are left alone, so no cash book rows are created for them.
    If oSessionPos.oMember.lProp("SessionPosSource") = SessionPosSource.SessionPosSource_FMS Then Exit Sub

    ' Each journal row of the position is handled in turn. The first rejection or failed save ends
    ' the loop, and cash book rows already saved for earlier rows stay in place.
    oRsFMS = grsGetDBRecordset( _
                  oClientInfo, _
                  "*", _
                  "tdBookingJournalPos", _
                  "SessionPosID=" & oSessionPos.oMember.lProp("PosID"), , , _
                  DataSources.Productive _
                  )

    Do While Not oRsFMS.EOF
      ' -1 means no cash book rule applies. Only rows with AccountType 1 look up FMSBookingMode,
      ' and an account with no tdCashBooks row also yields the default -1, so such rows are
      ' skipped.
      lBookingMode = -1

      If oRsFMS("AccountType").lValue = 1 Then
        lAccountID = oRsFMS("AccountID").lValue
        lBookingMode = glGetDBValue(oClientInfo, "FMSBookingMode", "tdCashBooks", _
                                    "AccountID=" & lAccountID, -1, DataSources.Productive)
      End If

      ' Mode 1 rejects the whole posting and returns the translated message through "ErrText".
      If lBookingMode = 1 Then
        oDyn.Prop("Exit") = -1
        oDyn.Prop("ErrText") = gsTranslate(oClientInfo, "Das Konto kann nicht direkt bebucht werden, da es als Kassenbuch geführt wird.")
        Exit Sub
      End If

      ' lAccountID is valid here because mode 0 can only come from the AccountType 1 branch above.
      If lBookingMode = 0 Then
        lCashBookID = glGetDBValue(oClientInfo, "CashBookID", "tdCashBooks", _
                                    "AccountID=" & lAccountID, 0, DataSources.Productive)
        ' The closed check uses the journal row's own BookingPeriod. This error goes to oErrors
        ' rather than "ErrText".
        If CashBookFunctions.gbCashBookClosed(oClientInfo, _
                                              lCashBookID, _
                                              oRsFMS("BookingPeriod").lValue) Then

          oDyn.Prop("Exit") = -1

          oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Das Kassenbuch für diese Periode wurde bereits abgeschlossen"))
          Exit Sub
        End If

        ' bInit sets period, cash book, user, default booking date, zero amounts and the next
        ' PosNumber. The assignments below override the date and fill the remaining fields.
        oCashBookPos = New CashBookPos
        oCashBookPos.bInit( _
                          oClientInfo, _
                          lCashBookID, _
                          oRsFMS("BookingPeriod").lValue)
        oCashBookPosDyn = oCashBookPos.oMember

        oCashBookPosDyn.Prop("BookingDate") = oRsFMS("BookingDate").dtValue
        oCashBookPosDyn.Prop("BookingText") = oRsFMS("BookingText").sValue
        oCashBookPosDyn.Prop("TaxKey") = oRsFMS("TaxKey").lValue
        oCashBookPosDyn.Prop("TaxAmount") = oRsFMS("TaxAmount").cValue
        oCashBookPosDyn.Prop("TemplateID") = 0
        ' BookingPosID is the key CashBookFMSUndo searches on to find and delete this row later.
        oCashBookPosDyn.Prop("BookingPosID") = oSessionPos.oMember.lProp("PosID")
        ' Contra type 1 copies the contra account directly. For type 2 the customer's address is
        ' used, and for any other type the supplier's address. That address's Matchcode is
        ' appended to the text, and ContraAccountID becomes -1.
        If oRsFMS("ContraAccountType").lValue = 1 Then
          oCashBookPosDyn.Prop("ContraAccountID") = oRsFMS("ContraAccountID").lValue
        Else
          lYourRefAddressID = 0
          If oRsFMS("ContraAccountType").lValue = 2 Then
            lYourRefAddressID = glGetDBValue(oClientInfo, "AddressID", "tdCustomers", _
                                             "CustomerID=" & oRsFMS("ContraAccountID").lValue, _
                                             0, DataSources.Productive)

          Else
            lYourRefAddressID = glGetDBValue(oClientInfo, "AddressID", "tdSuppliers", _
                                             "SupplierID=" & oRsFMS("ContraAccountID").lValue, _
                                             0, DataSources.Productive)

          End If
          sYourRefText = gsGetDBValue(oClientInfo, _
                                                  "Matchcode", _
                                                  "tdAddresses", _
                                                   "AddressID=" & lYourRefAddressID, , _
                                                   DataSources.Productive)

          ' The text is cut to at most 29 + 1 + 20 = 50 characters. For example, a 40-character
          ' booking text keeps its first 29 characters, then a space, then the first 20 characters
          ' of the Matchcode.
          oCashBookPosDyn.Prop("BookingText") = _
            dorrador.Sys.Tools.StringFunctions.Left( _
               oCashBookPosDyn.sProp("BookingText"), 29) & " " & _
            dorrador.Sys.Tools.StringFunctions.Left(sYourRefText, 20)
          oCashBookPosDyn.Prop("ContraAccountID") = -1
        End If
        ' The first non-zero case wins. The stored amount is always the gross value made positive:
        ' debit 100 with tax 19 gives 119 and direction 1, while debit -100 with tax -19 gives 100
        ' + 19 = 119 and direction 0. Credit reverses the directions. If both amounts are 0,
        ' BookingAmount stays 0 from bInit and BookingDirection is never set.
        If oRsFMS("DebitAmount").cValue > 0 Then
          oCashBookPosDyn.Prop("BookingAmount") = oRsFMS("DebitAmount").cValue + oRsFMS("TaxAmount").cValue
          oCashBookPosDyn.Prop("BookingDirection") = 1

        ElseIf oRsFMS("DebitAmount").cValue < 0 Then
          oCashBookPosDyn.Prop("BookingAmount") = -oRsFMS("DebitAmount").cValue - oRsFMS("TaxAmount").cValue
          oCashBookPosDyn.Prop("BookingDirection") = 0

        ElseIf oRsFMS("CreditAmount").cValue > 0 Then
          oCashBookPosDyn.Prop("BookingAmount") = oRsFMS("CreditAmount").cValue + oRsFMS("TaxAmount").cValue
          oCashBookPosDyn.Prop("BookingDirection") = 0

        ElseIf oRsFMS("CreditAmount").cValue < 0 Then
          oCashBookPosDyn.Prop("BookingAmount") = -oRsFMS("CreditAmount").cValue - oRsFMS("TaxAmount").cValue
          oCashBookPosDyn.Prop("BookingDirection") = 1
        End If
        ' Only the local reference is dropped. The data stays in oCashBookPos.oMember, which bSave
        ' reads.
        oCashBookPosDyn = Nothing

        ' A failed save sets "Exit" without "ErrText". The messages from bValidate are in oErrors.
        If Not oCashBookPos.bSave(oClientInfo) Then

          oDyn.Prop("Exit") = -1
          Exit Sub
        End If
      End If

      oRsFMS.MoveNext()
    Loop

  End Sub

  ''' <summary>
  ''' No work is done before the posting; all cash book handling happens in OnAfter.
  ''' </summary>
  Public Sub OnBefore(ByVal oClientInfo As ClientInfo, _
                      ByVal sPublisher As String, _
                      ByVal sEventName As String, _
                      ByVal sParams As String, _
                      ByVal oParam As Object, _
                      ByRef bCancel As Boolean, _
                      ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnBefore
  End Sub

  Public Sub OnInfo(ByVal oClientInfo As ClientInfo, _
                    ByVal sPublisher As String, _
                    ByVal sEventName As String, _
                    ByVal sParams As String, _
                    ByVal oParam As Object, _
                    ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnInfo

  End Sub
End Class

''' <summary>
''' Undo counterpart; only OnBefore does work, so the cash book rows are gone before the position
''' itself is removed.
''' </summary>
Public Class CashBookFMSUndo
Implements dorrador.Sys.Main.ISysEvents2
  ''' <summary>
  ''' Uses the same oParam layout and "Exit" convention as CashBookFMS.OnAfter.
  ''' </summary>
  Public Sub OnBefore(ByVal oClientInfo As ClientInfo, _
                      ByVal sPublisher As String, _
                      ByVal sEventName As String, _
                      ByVal sParams As String, _
                      ByVal oParam As Object, _
                      ByRef bCancel As Boolean, _
                      ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnBefore

    Dim oDyn As DynamicObject
    Dim oSessionPos As SessionPos
    Dim oRs As Recordset

    oDyn = DirectCast(oParam, DynamicObject)

    oSessionPos = DirectCast(oDyn.oProp("SessionPos"), SessionPos)
    If oSessionPos.oMember.lProp("SessionPosSource") = SessionPosSource.SessionPosSource_FMS Then Exit Sub

    ' A position with PosID 0 was never saved, so no cash book row can carry it as BookingPosID.
    If oSessionPos.oMember.lProp("PosID") = 0 Then Exit Sub

    ' Only the columns needed for the closed check and the delete are fetched.
    oRs = grsGetDBRecordset(oClientInfo, _
                            "PosID,CashBookID,BookingPeriod", _
                            "tdCashBookPos", _
                            "BookingPosID=" & oSessionPos.oMember.lProp("PosID"), _
                            , _
                            , _
                            DataSources.Productive _
                            )

    Do While Not oRs.EOF
      ' Each row is checked just before it is deleted. When a closed period stops the loop, rows
      ' deleted earlier in the loop remain deleted.
      If CashBookFunctions.gbCashBookClosed(oClientInfo, oRs("CashBookID").lValue, _
                                            oRs("BookingPeriod").lValue) Then
        oDyn.Prop("Exit") = -1
        oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Das Kassenbuch für diese Periode wurde bereits abgeschlossen"))
        Exit Sub
      End If

      glDBDelete(oClientInfo, "tdCashBookPos", "PosID=" & oRs("PosID").lValue)
      oRs.MoveNext()
    Loop

  End Sub

  Public Sub OnAfter(ByVal oClientInfo As ClientInfo, _
                     ByVal sPublisher As String, _
                     ByVal sEventName As String, _
                     ByVal sParams As String, _
                     ByVal oParam As Object, _
                     ByRef bError As Boolean, _
                     ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnAfter

  End Sub

  Public Sub OnInfo(ByVal oClientInfo As ClientInfo, _
                    ByVal sPublisher As String, _
                    ByVal sEventName As String, _
                    ByVal sParams As String, _
                    ByVal oParam As Object, _
                    ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnInfo

  End Sub
End Class
