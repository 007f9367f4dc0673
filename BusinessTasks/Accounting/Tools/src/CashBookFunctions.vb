' Computes cash book balances per period and handles closing and reopening a period. The end
' balance of a period is the stored CashBookBalance of its active tdCashBookClose row if one
' exists. Otherwise it is the start balance plus the signed sum of that period's tdCashBookPos
' rows, and the start balance is the end balance of the previous period. The two balance functions
' call each other, walking back through open periods until they meet a closed one or a period
' whose previous-period lookup returns itself. Closing inserts an active close row (IsClosed=-1),
' and reopening sets it to 0, which every closed check here filters out.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Public Class CashBookFunctions
  Shared Function gcGetCashBookStartBalance(ByVal oClientInfo As ClientInfo, _
                                            ByVal lCashBookID As Integer, _
                                            ByVal lPeriod As Integer) As Decimal
    Dim lPrevPeriod As Integer, dtPrevPeriod As Date
    Dim cStartBalance As Decimal

    ' The previous period is found by taking the date gdtPeriod2Date returns for lPeriod with
    ' True, stepping back one day, and mapping that date to a period.
    dtPrevPeriod = Period.gdtPeriod2Date(oClientInfo, lPeriod, True).AddDays(-1)
    lPrevPeriod = Period.glDate2Period(oClientInfo, dtPrevPeriod)
    ' When stepping back lands in the same period there is nothing earlier, so the start is 0.
    ' This also ends the recursion.
    If lPrevPeriod = lPeriod Then Return 0
    cStartBalance = CashBookFunctions.gcGetCashBookEndBalance(oClientInfo, lCashBookID, lPrevPeriod)

    Return cStartBalance
  End Function
  Shared Function gcGetCashBookEndBalance(ByVal oClientInfo As ClientInfo, _
                                           ByVal lCashBookID As Integer, _
                                           ByVal lPeriod As Integer) As Decimal
    Dim lCloseID As Integer
    Dim oRs As Recordset
    Dim sSQL As String
    Dim cEndBalance As Decimal

    ' A closed period's stored balance is returned as is, without summing its positions again.
    lCloseID = CashBookFunctions.glCashBookClosed(oClientInfo, lCashBookID, lPeriod)
    If lCloseID <> 0 Then
      cEndBalance = gcGetDBValue(oClientInfo, "CashBookBalance", "tdCashBookClose", "CloseID=" & _
                                 lCloseID, 0)
      Return cEndBalance
    End If

    cEndBalance = CashBookFunctions.gcGetCashBookStartBalance(oClientInfo, _
                                                              lCashBookID, _
                                                              lPeriod)

    ' BookingDirection * 2 - 1 turns direction 1 into +1 and direction 0 into -1. For example, a
    ' previous end of 500 with rows of 119 (direction 1) and 30 (direction 0) gives 500 + 119 - 30
    ' = 589.
    sSQL = "CashBookID=" & lCashBookID & " AND BookingPeriod=" & lPeriod
    oRs = grsGetDBRecordset(oClientInfo, _
                            "SUM(BookingAmount * ((BookingDirection * 2)-1) )", _
                            "tdCashBookPos", _
                             sSQL)
    If Not oRs.EOF Then cEndBalance = cEndBalance + oRs(0).cValue
    oRs.Close()
    Return cEndBalance
  End Function
  Shared Function gbCloseCashBook(ByVal oClientInfo As ClientInfo, _
                                 ByVal lCashBookID As Integer, _
                                 ByVal lPeriod As Integer) As Boolean
    Dim lCloseID As Integer, sSQL As String
    Dim cBalance As Decimal

    If CashBookFunctions.gbCashBookClosed(oClientInfo, _
                                          lCashBookID, _
                                          lPeriod) Then
      oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Das Kassenbuch ist bereits abgeschlossen."))
      Return False
    End If

    ' Rows with BookingPosID 0 or NULL were not created from a journal posting, and any such row
    ' blocks closing.
    sSQL = "CashBookID=" & lCashBookID & " AND BookingPeriod=" & lPeriod & _
      " AND (BookingPosID=0 OR BookingPosID IS NULL)"
    If gbDBExists(oClientInfo, "PosID", "tdCashBookPos", sSQL) Then
      oClientInfo.oErrors.bAdd( _
        gsTranslate( _
                    oClientInfo, _
                    "Das Kassenbuch wurde noch nicht vollständig verbucht" & _
                     " und kann daher nicht abgeschlossen werden."))
      Return False
    End If

    lCloseID = glGetNextRecordID(oClientInfo, "tdCashBookClose")
    ' The balance must be computed before the insert. Afterwards gcGetCashBookEndBalance would
    ' find the new close row and read its stored balance instead of summing.
    cBalance = CashBookFunctions.gcGetCashBookEndBalance(oClientInfo, lCashBookID, lPeriod)
    ' Str writes the decimal with a period separator regardless of culture. IsClosed -1 marks the
    ' row as the active close.
    sSQL = "INSERT INTO tdCashBookClose(CloseID,CashBookID,Period,CashBookBalance,CloseDate," & _
            "UserName,IsClosed)VALUES(" & lCloseID & ", " & _
             lCashBookID & ", " & lPeriod & ", " & Str(cBalance) & ", " & _
             gsDateTime2Sql(Date.Now) & ", " & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & ",-1)"

    glDBExecute(oClientInfo, sSQL)
    Return True
  End Function
  ''' <summary>
  ''' Reopening is refused while the accounting period itself is closed or locked.
  ''' </summary>
  Shared Function gbReOpenCashBook(ByVal oClientInfo As ClientInfo, _
                                 ByVal lCashBookID As Integer, _
                                 ByVal lPeriod As Integer) As Boolean
    Dim lCloseID As Integer, sSQL As String

    If Period.gbPeriodClosed(oClientInfo, lPeriod) Then
      oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Die Periode ist bereits abgeschlossen"))
      Return False
    End If

    If Period.gbPeriodLocked(oClientInfo, lPeriod) Then
      oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Die Periode ist gesperrt"))
      Return False
    End If


    lCloseID = glGetDBValue(oClientInfo, "CloseID", "tdCashBookClose", _
                                         "CashBookID=" & lCashBookID & _
                                         " AND Period=" & lPeriod & " AND IsClosed=-1", 0)

    If lCloseID = 0 Then
      oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Dieses Kassenbuch war für diese Periode nicht abgeschlossen"))
      Return False
    End If

    ' The close row is kept and only marked reopened with user and date, so closing again inserts
    ' a new row with a freshly computed balance.
    sSQL = "UserNameReOpen=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
           ",IsClosed=0" & _
           ",ReOpenDate=" & gsDateTime2Sql(Date.Now)

    glDBUpdate(oClientInfo, "tdCashBookClose", sSQL, "CloseID=" & lCloseID)
    Return True

  End Function
  ''' <summary>
  ''' True when an active close row exists for the cash book and period.
  ''' </summary>
  Shared Function gbCashBookClosed(ByVal oClientInfo As ClientInfo, _
                                   ByVal lCashBookID As Integer, _
                                   ByVal lPeriod As Integer) As Boolean

    If CashBookFunctions.glCashBookClosed(oClientInfo, lCashBookID, lPeriod) = 0 Then _
      Return False

    Return True

  End Function
  ''' <summary>
  ''' Returns the CloseID of the active close row. Callers treat 0 as "not closed".
  ''' </summary>
  Shared Function glCashBookClosed(ByVal oClientInfo As ClientInfo, _
                                   ByVal lCashBookID As Integer, _
                                   ByVal lPeriod As Integer) As Integer

    glCashBookClosed = glGetDBValue(oClientInfo, _
                                  "CloseID", _
                                  "tdCashBookClose", _
                                   "CashBookID=" & lCashBookID & _
                                   " AND Period=" & lPeriod & _
                                   " AND IsClosed=-1")

  End Function
End Class
