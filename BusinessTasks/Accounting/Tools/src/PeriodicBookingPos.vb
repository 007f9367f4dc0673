' Stores one periodic booking position in three tables: the header row in tdPeriodicBookingPos,
' plus split lines and cost-account lines whose rows point back to it through SessionPosID. bLoad
' fills oMember from the header row and can also fill oSplits and oCostAccs. bSave gives the
' header and each child an ID, calls bRecalc, then inserts or updates every row and deletes child
' rows that are no longer in the collections. lCopyPeriodicBookingPos loads a position, clears all
' of its IDs and saves it again, so a full copy is made from these two methods.
Imports dorrador.BusinessTasks.Accounting.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main

Public Class PeriodicBookingPos
    Inherits SessionPos

    ''' <summary>
    ''' Sets the defaults for a new position from the client's properties: the division, the current
    ''' user, the current period as start period and the internal currency unit for that period.
    ''' Both account types are set to cost account and there is no tax. It always returns True.
    ''' </summary>
    Public Function bInitBaseValues(ByVal oClientInfo As ClientInfo) As Boolean
        With Me.oMember
            .Prop("DivisionNr") = oClientInfo.oClientProperties.lDivisionNr
            .Prop("UserName") = oClientInfo.oClientProperties.sCurrentUser
            .Prop("StartPeriod") = oClientInfo.oClientProperties.lCurrentPeriod
            .Prop("CurrUnit") = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod)
            .Prop("DebitAccountType") = Main.wfEnumAccountTypes.CostAccount
            .Prop("CreditAccountType") = Main.wfEnumAccountTypes.CostAccount
            .Prop("TaxType") = Main.wfEnumTaxTypes.None
            .Prop("TaxDirection") = Main.wfEnumTaxDirections.None
        End With
        Return True
    End Function

    Public Overrides Function bLoad(ByVal oClientInfo As ClientInfo, ByVal lPosID As Integer, ByVal bWithSub As Boolean) As Boolean
        bInit()

        ' The header is looked up by PosID. If no row matches, the recordset is closed, a
        ' translated error is recorded and False is returned, and no children are read.
        Dim rs As Recordset = grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPos", "PosID=" & lPosID, "", "", PublicEnums.wfEnumDataSources.Database)
        If rs.EOF Then
            rs.Close()
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Fehler beim Lesen der Buchungsposition"))
            Return False
        End If

        gbInit(oMember, rs)
        rs.Close()

        ' Child rows are read only when bWithSub is set. They are matched on SessionPosID, which
        ' holds the header's PosID, and each row becomes a new object appended to its collection.
        If bWithSub Then
            rs = grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPosSplit", "SessionPosID=" & lPosID, "", "", PublicEnums.wfEnumDataSources.Database)
            While Not rs.EOF
                Dim oPos As New SessionPosSplit
                gbInit(oPos.oMember, rs)
                oSplits.bAdd(oPos, -1)
                rs.MoveNext()
            End While
            rs.Close()

            rs = grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPosCostAcc", "SessionPosID=" & lPosID, "", "", PublicEnums.wfEnumDataSources.Database)
            While Not rs.EOF
                Dim oPos As New SessionPosCostAcc
                gbInit(oPos.oMember, rs)
                oCostAccs.bAdd(oPos, -1)
                rs.MoveNext()
            End While
            rs.Close()
        End If

        Return True
    End Function

    Public Overrides Function bSave(ByVal oClientInfo As ClientInfo, ByVal bFinal As Boolean, ByVal bWithSub As Boolean) As Boolean
        Dim lPosID As Integer = oMember.lProp("PosID", 0)
        Dim bNew As Boolean
        Dim sInsertCols, sInsertValues As String
        Dim sIDs As String = ""

        sInsertCols = ""
        sInsertValues = ""
        Dim sExec As String = ""

        Dim rs As Recordset

        ' A PosID of 0 marks a header that was never saved. A new ID is fetched and written back
        ' into oMember, so the child rows below and the caller can see it. A nonzero ID with no
        ' row in the table is still inserted under that same ID.
        If lPosID = 0 Then
            lPosID = glGetNextRecordID(oClientInfo, "tdPeriodicBookingPos")
            oMember.Prop("PosID") = lPosID
            bNew = True
        Else
            bNew = Not gbDBExists(oClientInfo, "PosID", "tdPeriodicBookingPos", "PosID=" & lPosID, PublicEnums.wfEnumDataSources.Database)
        End If

        ' bRecalc runs after the ID is set and before any write. If it fails, nothing is written
        ' for the header or its children.
        If Not bRecalc(oClientInfo) Then Return False

        sInsertCols = ""
        sInsertValues = ""

        If bNew Then
            ' The condition 1=2 matches no row, so this recordset only supplies the table's
            ' columns to gbBuildInsertExpression.
            rs = grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPos", "1=2", "", "", PublicEnums.wfEnumDataSources.Database)
            gbBuildInsertExpression(oClientInfo, oMember, rs, "", sInsertCols, sInsertValues)
            rs.Close()

            sExec = "INSERT INTO tdPeriodicBookingPos(" & sInsertCols & ") VALUES(" & sInsertValues & ")"
            glDBExecute(oClientInfo, sExec)
        Else
            rs = grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPos", "PosID=" & lPosID, "", "", PublicEnums.wfEnumDataSources.Database)
            ' The SET list is built from oMember against the existing row, with PosID passed as
            ' the key column. If the list comes back empty, the UPDATE is skipped.
            gbBuildUpdateExpression(oClientInfo, Me.oMember, rs, "PosID", sInsertValues)
            rs.Close()

            If sInsertValues <> "" Then
                glDBUpdate(oClientInfo, "tdPeriodicBookingPos", sInsertValues, "PosID=" & lPosID)
            End If
        End If

        ' bNew is reused here and set again for each child, so the header's value does not carry
        ' over to the children.
        If bWithSub Then
            Dim sDelWhere As String

            sIDs = ""
            For Each oPos As SessionPosSplit In Me.oSplits
                ' Every split is tied to the header's ID before it is saved, so a header that just
                ' got a new ID passes that ID on to its children.
                oPos.oMember.Prop("SessionPosID") = lPosID
                If oPos.oMember.lProp("SplitPosID", 0) = 0 Then
                    oPos.oMember.Prop("SplitPosID") = glGetNextRecordID(oClientInfo, "tdPeriodicBookingPosSplit")
                    bNew = True
                Else
                    bNew = Not gbDBExists(oClientInfo, "SplitPosID", "tdPeriodicBookingPosSplit", "SplitPosID=" & oPos.oMember.lProp("SplitPosID", 0), PublicEnums.wfEnumDataSources.Database)
                End If

                sInsertCols = ""
                sInsertValues = ""

                If bNew Then
                    rs = grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPosSplit", "1=2", "", "", PublicEnums.wfEnumDataSources.Database)
                    gbBuildInsertExpression(oClientInfo, oPos.oMember, rs, "", sInsertCols, sInsertValues)
                    rs.Close()

                    sExec = "INSERT INTO tdPeriodicBookingPosSplit(" & sInsertCols & ") VALUES(" & sInsertValues & ")"
                    glDBExecute(oClientInfo, sExec)
                Else
                    rs = grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPosSplit", "SplitPosID=" & oPos.oMember.lProp("SplitPosID", 0), "", "", PublicEnums.wfEnumDataSources.Database)
                    gbBuildUpdateExpression(oClientInfo, oPos.oMember, rs, "SplitPosID", sInsertValues)
                    rs.Close()

                    If sInsertValues <> "" Then
                        glDBUpdate(oClientInfo, "tdPeriodicBookingPosSplit", sInsertValues, "SplitPosID=" & oPos.oMember.lProp("SplitPosID", 0))
                    End If
                End If

                ' sIDs collects the IDs of every split saved in this pass as a comma-separated
                ' list, for example "12,15".
                If sIDs <> "" Then sIDs = sIDs & ","
                sIDs = sIDs & oPos.oMember.lProp("SplitPosID", 0)
            Next

            ' This removes the stored splits of this header that are not in the collection, for
            ' example SessionPosID=7 AND SplitPosID NOT IN(12,15). If the collection is empty, the
            ' condition stays SessionPosID=7 and every split of the position is deleted.
            sDelWhere = "SessionPosID=" & lPosID
            If sIDs <> "" Then
                sDelWhere = sDelWhere & " AND SplitPosID NOT IN(" & sIDs & ")"
            End If
            glDBDelete(oClientInfo, "tdPeriodicBookingPosSplit", sDelWhere)


            sIDs = ""
            ' Cost-account lines follow the same insert, update and prune steps as the splits.
            ' Their own key is PosID, while SessionPosID again points to the header.
            For Each oPos As SessionPosCostAcc In Me.oCostAccs
                oPos.oMember.Prop("SessionPosID") = lPosID
                If oPos.oMember.lProp("PosID", 0) = 0 Then
                    oPos.oMember.Prop("PosID") = glGetNextRecordID(oClientInfo, "tdPeriodicBookingPosCostAcc")
                    bNew = True
                Else
                    bNew = Not gbDBExists(oClientInfo, "PosID", "tdPeriodicBookingPosCostAcc", "PosID=" & oPos.oMember.lProp("PosID", 0), PublicEnums.wfEnumDataSources.Database)
                End If

                sInsertCols = ""
                sInsertValues = ""

                If bNew Then
                    rs = grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPosCostAcc", "1=2", "", "", PublicEnums.wfEnumDataSources.Database)
                    gbBuildInsertExpression(oClientInfo, oPos.oMember, rs, "", sInsertCols, sInsertValues)
                    rs.Close()

                    sExec = "INSERT INTO tdPeriodicBookingPosCostAcc(" & sInsertCols & ") VALUES(" & sInsertValues & ")"
                    glDBExecute(oClientInfo, sExec)
                Else
                    rs = grsGetDBRecordset(oClientInfo, "*", "tdPeriodicBookingPosCostAcc", "PosID=" & oPos.oMember.lProp("PosID", 0), "", "", PublicEnums.wfEnumDataSources.Database)
                    gbBuildUpdateExpression(oClientInfo, oPos.oMember, rs, "PosID", sInsertValues)
                    rs.Close()

                    If sInsertValues <> "" Then
                        glDBUpdate(oClientInfo, "tdPeriodicBookingPosCostAcc", sInsertValues, "PosID=" & oPos.oMember.lProp("PosID", 0))
                    End If
                End If

                If sIDs <> "" Then sIDs = sIDs & ","
                sIDs = sIDs & oPos.oMember.lProp("PosID", 0)
            Next

            ' As with the splits, an empty oCostAccs deletes every cost-account row of this
            ' header.
            sDelWhere = "SessionPosID=" & lPosID
            If sIDs <> "" Then
                sDelWhere = sDelWhere & " AND PosID NOT IN(" & sIDs & ")"
            End If
            glDBDelete(oClientInfo, "tdPeriodicBookingPosCostAcc", sDelWhere)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Deletes one split row by its SplitPosID and always returns True.
    ''' </summary>
    Public Overrides Function bDeleteSplitPos(ByVal oClientInfo As ClientInfo, ByVal lSplitPosID As Integer) As Boolean
        Dim sWhere As String = "SplitPosID=" & lSplitPosID
        glDBDelete(oClientInfo, "tdPeriodicBookingPosSplit", sWhere)

        Return True
    End Function

    ''' <summary>
    ''' Deletes one cost-account row by its own PosID, not by the header's, and always returns True.
    ''' </summary>
    Public Overrides Function bDeleteCostAccPos(ByVal oClientInfo As ClientInfo, ByVal lCostPosID As Integer) As Boolean
        Dim sWhere As String = "PosID=" & lCostPosID
        glDBDelete(oClientInfo, "tdPeriodicBookingPosCostAcc", sWhere)

        Return True
    End Function

    ''' <summary>
    ''' Deletes the child rows of both kinds first and the header row last. It always returns True.
    ''' </summary>
    Public Shared Function bDeletePeriodicBookingPos(ByVal oClientInfo As ClientInfo, ByVal lPosID As Integer) As Boolean
        glDBDelete(oClientInfo, "tdPeriodicBookingPosSplit", "SessionPosID=" & lPosID)
        glDBDelete(oClientInfo, "tdPeriodicBookingPosCostAcc", "SessionPosID=" & lPosID)
        glDBDelete(oClientInfo, "tdPeriodicBookingPos", "PosID=" & lPosID)
        Return True
    End Function

    ''' <summary>
    ''' Returns the PosID of the new copy, or 0 after recording a translated error if loading or
    ''' saving fails.
    ''' </summary>
    Public Shared Function lCopyPeriodicBookingPos(ByVal oClientInfo As ClientInfo, ByVal lPosID As Integer) As Integer
        Dim oPos As New PeriodicBookingPos

        If Not oPos.bLoad(oClientInfo, lPosID, True) Then
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Fehler beim Laden der Position."))
            Return 0
        End If

        ' Setting the header and every child ID to 0 makes bSave fetch fresh IDs and insert new
        ' rows, so the rows of the source position stay as they are.
        oPos.oMember.Prop("PosID") = 0
        For Each o As SessionPosSplit In oPos.oSplits
            o.oMember.Prop("SplitPosID") = 0
        Next

        For Each o As SessionPosCostAcc In oPos.oCostAccs
            o.oMember.Prop("PosID") = 0
        Next

        ' A "*" is appended to the description and the document number to mark the copy, so "Rent"
        ' becomes "Rent*".
        oPos.oMember.Prop("PeriodicBookingDesc") = oPos.oMember.sProp("PeriodicBookingDesc", "") & "*"
        oPos.oMember.Prop("DocumentNumber") = oPos.oMember.sProp("DocumentNumber", "") & "*"

        ' bWithSub is True, so the cleared splits and cost-account lines are inserted along with
        ' the new header.
        If Not oPos.bSave(oClientInfo, False, True) Then
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Fehler beim Speichern der Position."))
            Return 0
        End If
        ' This is the new ID that bSave wrote back into oMember.
        Return oPos.oMember.lProp("PosID", 0)
    End Function

End Class
