' Manages each user's working set of time pre-confirmations for production orders. Create calls
' first clear the user's earlier working rows for the order, then walk its position tree
' depth-first and add one row to tsTempPPSPreConfirmTimes for each time record of each qualifying
' position. gbSaveTimes later copies these rows into tdPPSPreConfirmTimes, and gbDeleteTimes
' removes the copied rows. Every query filters on the current user: UserInitials in the temp table
' and PreConfirmUser in the permanent one. Failures add a translated message to oErrors and return
' False or 0 instead of throwing.
Option Strict On
Option Explicit On

Imports dorrador.Sys
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSEnums

''' <summary>
''' Holds only shared functions and no fields, so calls share nothing except the database rows they
''' read and write.
''' </summary>
Public Class PPSOrderPreConfirmFunctions


#Region "Anlage der Zeitbuchungen als Vorabmeldung"

  ''' <summary>
  ''' Rebuilds the user's working rows for an order. With lPPSOrderPosID = 0 the whole order is
  ''' loaded and all of its positions are walked; otherwise only the given position and its
  ''' subpositions are walked. The first failure returns False, and rows inserted before it stay in
  ''' place.
  ''' </summary>
  Public Shared Function gbCreatePPSOrderPreConfirmEntries(oclientinfo As Sys.Data.ClientInfo, lPPSOrderID As Integer, _
                                                lPPSOrderPosID As Integer) As Boolean
    Dim bClearSubOrders As Boolean
    Dim oOrder As PPSOrder
    Dim oPos As PPSOrderPos

    Try
      oOrder = New PPSOrder
      oPos = New PPSOrderPos

      ' Clearing comes before building, so calling this again replaces the earlier working rows
      ' instead of adding duplicates.
      If Not gbClearPPSOrderConfirmEntries(oclientinfo, lPPSOrderID, bClearSubOrders) Then
        Return False
      End If

      If lPPSOrderPosID = 0 Then
        If Not oOrder.bLoad(oclientinfo, lPPSOrderID, False, True) Then
          Return False
        End If

        ' Passing Nothing as the position makes mbCreateTimeEntries skip its own time loop and go
        ' straight to the order's positions.
        If Not mbCreateTimeEntries(oclientinfo, lPPSOrderID, Nothing, oOrder.oPositions) Then
          Return False
        End If
      Else
        If Not oPos.bLoad(oclientinfo, lPPSOrderPosID, True) Then
          Return False
        End If

        ' Here the loaded position adds its own times first, and then its subpositions add theirs.
        If Not mbCreateTimeEntries(oclientinfo, lPPSOrderID, oPos, oPos.oPositions) Then
          Return False
        End If
      End If

      Return True

    Catch ex As Exception
      oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bei dem Erzeugen der Vorabmeldungen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Overload that also clears the working rows of the orders whose MainPPSOrderID points to this
  ''' order.
  ''' </summary>
  Public Shared Function gbClearPPSOrderConfirmEntries(oclientinfo As Sys.Data.ClientInfo, lPPSOrderID As Integer) As Boolean
    Return gbClearPPSOrderConfirmEntries(oclientinfo, lPPSOrderID, True)
  End Function


  ''' <summary>
  ''' Deletes the user's working rows for this order and, when bClearSubOrders is set, for each
  ''' order whose MainPPSOrderID equals lPPSOrderID. Only that one level is queried, so sub-orders
  ''' of sub-orders are not reached. The first failed delete stops the loop and returns False.
  ''' </summary>
  Public Shared Function gbClearPPSOrderConfirmEntries(oclientinfo As Sys.Data.ClientInfo, lPPSOrderID As Integer, bClearSubOrders As Boolean) As Boolean

    Dim rs As Sys.Data.Recordset

    Try
      If Not mbDeleteTimeEntries(oclientinfo, lPPSOrderID) Then
        Return False
      End If

      If bClearSubOrders Then
        rs = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "PPSOrderID", "tdPPSOrders", "MainPPSOrderID=" & lPPSOrderID)
        Do While Not rs.EOF
          If Not mbDeleteTimeEntries(oclientinfo, rs("PPSOrderID").lValue) Then
            Return False
          End If
          rs.MoveNext()
        Loop
      End If


      Return True

    Catch ex As Exception
      oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bei dem Löschen der Vorabmeldungen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Rebuilds working rows for one given position and its subtree through
  ''' mbCreateChangeTimeEntries, which takes times only from work-process positions. Unlike
  ''' gbCreatePPSOrderPreConfirmEntries, it never clears the rows of sub-orders.
  ''' </summary>
  Public Shared Function gbCreateChangeConfirmEntries(oclientinfo As Sys.Data.ClientInfo, lPPSOrderID As Integer, _
                                                lPPSOrderPosID As Integer) As Boolean
    Dim oOrder As PPSOrder
    Dim oSubPos As PPSOrderPos
    Dim oPos As PPSOrderPos

    Try
      oOrder = New PPSOrder
      oPos = New PPSOrderPos
      oSubPos = New PPSOrderPos

      ' Deletes all of the user's working rows for the order, not only those of this position, so
      ' rows built earlier for other positions are dropped too.
      If Not mbDeleteTimeEntries(oclientinfo, lPPSOrderID) Then
        Return False
      End If

      If Not oPos.bLoad(oclientinfo, lPPSOrderPosID, True) Then
        Return False
      End If

      If Not mbCreateChangeTimeEntries(oclientinfo, lPPSOrderID, oPos, oPos.oPositions) Then
        Return False
      End If

      Return True

    Catch ex As Exception
      oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bei dem Erzeugen der Vorabmeldungen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Commits the user's working rows through gbSaveTimes. The working rows remain after the copy;
  ''' only the clear and delete functions of this class remove them.
  ''' </summary>
  Public Shared Function gbSubmitPPSOrderConfirmEntries(oclientinfo As Sys.Data.ClientInfo, lPPSOrderID As Integer, _
                                                lPPSOrderPosID As Integer) As Boolean
    Try
      If Not gbSaveTimes(oclientinfo, lPPSOrderID, lPPSOrderPosID) Then
        Return False
      End If

      Return True

    Catch ex As Exception
      oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bei dem Speichern der Vorabmeldungen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Thin wrapper over gbDeleteTimes that turns an unexpected exception into a translated error and
  ''' False.
  ''' </summary>
  Public Shared Function gbDeletePPSOrderConfirmEntries(oclientinfo As Sys.Data.ClientInfo, lPPSOrderID As Integer, _
                                                lPPSOrderPosID As Integer) As Boolean
    Try
      If Not gbDeleteTimes(oclientinfo, lPPSOrderID, lPPSOrderPosID) Then
        Return False
      End If

      Return True

    Catch ex As Exception
      oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bei dem Löschen der Vorabmeldungen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Inserts one working row and returns its new TempPPSPreConfirmTimeID, or 0 on any failure, so
  ''' callers test the result for 0. The order, position and time type IDs must be non-zero; the
  ''' resource and time-record IDs may be 0.
  ''' </summary>
  Public Shared Function glAddNewTimeEntry(oClientInfo As Sys.Data.ClientInfo, lPPSOrderID As Integer, lPPSOrderPosID As Integer, _
                                           lPPSOrderPosTimeID As Integer, lResourceID As Integer, lTimeTypeID As Integer, _
                                           cTimeValue As Decimal, sTimeUnit As String, cBaseTimeValue As Decimal) As Integer
    Dim lID As Integer
    Dim sSQL As String

    Try
      If lPPSOrderID = 0 Then
        oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Zeiterfassungsposition wurde kein Produktionsauftrag übergeben."))
        Return 0
      End If

      If lPPSOrderPosID = 0 Then
        oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Zeiterfassungsposition wurde keine Auftragsposition übergeben."))
        Return 0
      End If

      If lTimeTypeID = 0 Then
        oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Zeiterfassungsposition wurde kein Zeittyp übergeben."))
        Return 0
      End If

      lID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tsTempPPSPreConfirmTimes")

      ' Placeholders are filled by text replacement. "$1$" does not occur inside "$10$" or "$11$",
      ' because there the digit 1 is followed by another digit rather than a dollar sign. String
      ' values go through gsStr2Sql, and decimals go through Str.
      sSQL = "INSERT tsTempPPSPreConfirmTimes(UserInitials,TempPPSPreConfirmTimeID,PPSOrderID,PPSOrderPosID,PPSOrderPosTimeID,ResourceID,TimeTypeID,TimeValue,TimeUnit,BaseTimeValue,BaseTimeUnit) VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$)"
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$1$", Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), True)
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$2$", lID, True)
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$3$", lPPSOrderID, True)
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$4$", lPPSOrderPosID, True)
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$5$", lPPSOrderPosTimeID, True)
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$6$", lResourceID, True)
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$7$", lTimeTypeID, True)
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$8$", Sys.Tools.DataTypeFunctions.Str(cTimeValue), True)
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$9$", Sys.Data.DataTools.gsStr2Sql(sTimeUnit), True)
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$10$", Sys.Tools.DataTypeFunctions.Str(cBaseTimeValue), True)
      ' BaseTimeUnit is the literal 's' for every row, while TimeUnit takes the unit passed by the
      ' caller.
      sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$11$", "'s'", True)

      Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL)

      Return lID

    Catch ex As Exception
      oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Vorabmeldungen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Deletes one working row by ID. Because of the user filter, a row with that ID that belongs to
  ''' another user is left untouched. Returns True even when no row matched.
  ''' </summary>
  Public Shared Function gbDeleteTimeEntry(oClientInfo As Sys.Data.ClientInfo, lTempPPSPreConfirmTimeID As Integer) As Boolean
    Try
      Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsTempPPSPreConfirmTimes", "UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " and TempPPSPreConfirmTimeID=" & lTempPPSPreConfirmTimeID)
      Return True

    Catch ex As Exception
      oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bei dem Löschen einer alten Vorabmeldung ist ein unbekannter Fehler aufgeteten:") & ex.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Copies the user's working rows for the order, or for one position when lPPSOrderPosID is not
  ''' 0, into tdPPSPreConfirmTimes. Each copied row gets a new ID, the current user and the current
  ''' time. Rows copied before an exception stay in the target table.
  ''' </summary>
  Public Shared Function gbSaveTimes(oclientinfo As Sys.Data.ClientInfo, lPPSOrderID As Integer, lPPSOrderPosID As Integer) As Boolean
    Dim lID As Integer
    Dim oRecord As Sys.Tools.DynamicObject
    Dim rsTemp As Sys.Data.Recordset
    Dim rsTarget As Sys.Data.Recordset
    Dim sWhere As String
    Dim sFields As String = ""
    Dim sValues As String = ""
    Dim sSQL As String

    Try
      sWhere = "PPSOrderID=" & lPPSOrderID
      If lPPSOrderPosID <> 0 Then sWhere = sWhere & " and PPSOrderPosID=" & lPPSOrderPosID
      sWhere = sWhere & " and UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser)

      ' The condition 1=2 matches no rows, so this recordset only provides the target table's
      ' columns to gbBuildInsertExpression.
      rsTarget = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSPreConfirmTimes", "1=2")
      rsTemp = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "*", "tsTempPPSPreConfirmTimes", sWhere)

      Do While Not rsTemp.EOF
        ' Rows whose BaseTimeValue is 0 are skipped and never reach the permanent table.
        If rsTemp("BaseTimeValue").cValue <> 0 Then
          sFields = ""
          sValues = ""

          lID = Sys.Data.RecordID.glGetNextRecordID(oclientinfo, "tdPPSPreConfirmTimes")

          oRecord = New Sys.Tools.DynamicObject
          ' The record takes the fields of the current working row, and the three lines below add
          ' the columns that exist only in the permanent table.
          Sys.Data.DynamicObjectTools.gbInit(oRecord, rsTemp)

          oRecord.Prop("PPSOrderPosTimePreConfirmID") = lID
          oRecord.Prop("PreConfirmUser") = oclientinfo.oClientProperties.sCurrentUser
          oRecord.Prop("PreConfirmDate") = DateTime.Now

          Sys.Data.DynamicObjectTools.gbBuildInsertExpression(oclientinfo, oRecord, rsTarget, "", sFields, sValues)

          sSQL = "INSERT tdPPSPreConfirmTimes(" & sFields & ") VALUES(" & sValues & ")"
          Sys.Data.DataMethods2.glDBExecute(oclientinfo, sSQL)
        End If

        rsTemp.MoveNext()
      Loop

      Return True

    Catch ex As Exception
      oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bei dem Speichern der Vorabmeldungen (Zeiten) ist ein unbekannter Fehler aufgeteten:") & ex.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Deletes the current user's permanent rows of one order. A position ID of 0 deletes every
  ''' position of the order.
  ''' </summary>
  Public Shared Function gbDeleteTimes(oclientinfo As Sys.Data.ClientInfo, lPPSOrderID As Integer, lPPSOrderPosID As Integer) As Boolean
    Dim sWhere As String

    Try
      sWhere = "PPSOrderID=" & lPPSOrderID
      If lPPSOrderPosID <> 0 Then sWhere = sWhere & " and PPSOrderPosID=" & lPPSOrderPosID
      ' The permanent table is filtered on PreConfirmUser, the column that gbSaveTimes fills with
      ' the current user; the temp table uses UserInitials instead.
      sWhere = sWhere & " and PreConfirmUser=" & Sys.Data.DataTools.gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser)

      Sys.Data.DataMethods2.glDBDelete(oclientinfo, "tdPPSPreConfirmTimes", sWhere)
      Return True

    Catch ex As Exception
      oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bei dem Löschen der Vorabmeldungen (Zeiten) ist ein unbekannter Fehler aufgeteten:") & ex.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Removes all of the user's working rows for one order, whatever their position. It returns True
  ''' even when nothing matched.
  ''' </summary>
  Private Shared Function mbDeleteTimeEntries(oclientinfo As Sys.Data.ClientInfo, lPPSOrderID As Integer) As Boolean
    Try
      Sys.Data.DataMethods2.glDBDelete(oclientinfo, "tsTempPPSPreConfirmTimes", "UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & lPPSOrderID)
      Return True

    Catch ex As Exception
      oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bei dem Löschen der alten Vorabmeldungen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Recursive depth-first walk. When oPos is given and bShowConfirm returns False, the position
  ''' and its whole subtree are skipped. Otherwise the position's times are loaded, one working row
  ''' is added per time, and then each child is walked with its own positions. Any failure ends the
  ''' whole walk with False.
  ''' </summary>
  Private Shared Function mbCreateTimeEntries(oClientInfo As Sys.Data.ClientInfo, lPPSOrderID As Integer, _
                                              oPos As PPSOrderPos, oPositions As PPSOrderPositions) As Boolean
    Dim cBaseTimeValue As Decimal
    Dim cTimeValue As Decimal
    Dim lID As Integer
    Dim oSubPos As PPSOrderPos
    Dim oTime As PPSOrderPosTime

    Try
      If oPos IsNot Nothing Then
        ' Returning True here also skips every subposition, because the recursion below is never
        ' reached.
        If Not oPos.bShowConfirm(oClientInfo) Then
          Return True
        End If

        If Not oPos.bLoadTimes(oClientInfo) Then
          Return False
        End If

        For Each oTime In oPos.oTimes
          ' The position ID is read from the position that owns the time, not passed down from the
          ' caller, so rows from deeper levels carry their own position's ID.
          lID = glAddNewTimeEntry(oClientInfo, lPPSOrderID, oPos.oMember.lProp("PPSOrderPosID", 0), _
                                  oTime.oMember.lProp("PPSOrderPosTimeID", 0), oTime.oMember.lProp("ResourceID", 0), _
                                  oTime.oMember.lProp("TimeTypeID", 0), cTimeValue, oTime.oMember.sProp("TimeUnit", ""), cBaseTimeValue)
          If lID = 0 Then
            Return False
          End If
        Next
      End If

      For Each oSubPos In oPositions
        If Not mbCreateTimeEntries(oClientInfo, lPPSOrderID, oSubPos, oSubPos.oPositions) Then
          Return False
        End If
      Next

      Return True

    Catch ex As Exception
      oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bei dem Erzeugen der Vorabmeldungen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Same depth-first walk as mbCreateTimeEntries, with three differences: oPos must not be
  ''' Nothing, bShowConfirm is not consulted, and rows are added only for work-process positions.
  ''' </summary>
  Private Shared Function mbCreateChangeTimeEntries(oClientInfo As Sys.Data.ClientInfo, lPPSOrderID As Integer, _
                                                    oPos As PPSOrderPos, oPositions As PPSOrderPositions) As Boolean
    Dim cBaseTimeValue As Decimal
    Dim cTimeValue As Decimal
    Dim lID As Integer
    Dim oSubPos As PPSOrderPos
    Dim oTime As PPSOrderPosTime

    Try
      If oPos Is Nothing Then
        oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bei dem Erzeugen der Vorabmeldungen ist ein unbekannter Fehler aufgeteten:"))
        Return False
      End If

      If Not oPos.bLoadTimes(oClientInfo) Then
        Return False
      End If

      ' Positions of other types add no rows, but the loop below still visits their subpositions.
      If oPos.lComponentPosTypeID = wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess Then
        For Each oTime In oPos.oTimes
          lID = glAddNewTimeEntry(oClientInfo, lPPSOrderID, oPos.oMember.lProp("PPSOrderPosID", 0), _
                                  oTime.oMember.lProp("PPSOrderPosTimeID", 0), oTime.oMember.lProp("ResourceID", 0), _
                                  oTime.oMember.lProp("TimeTypeID", 0), cTimeValue, oTime.oMember.sProp("TimeUnit", ""), cBaseTimeValue)
          If lID = 0 Then
            Return False
          End If
        Next
      End If

      ' Each child is passed with its own collection, so the recursion stops at positions that
      ' have no subpositions.
      For Each oSubPos In oPositions
        If Not mbCreateChangeTimeEntries(oClientInfo, lPPSOrderID, oSubPos, oSubPos.oPositions) Then
          Return False
        End If
      Next

      Return True

    Catch ex As Exception
      oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bei dem Erzeugen der Vorabmeldungen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
      Return False
    End Try
  End Function

#End Region

End Class
