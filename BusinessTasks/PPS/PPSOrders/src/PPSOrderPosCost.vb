' Wraps one row of tdPPSOrderPosCosts in a DynamicObject (oMember) whose properties are matched
' against the table's columns. Callers set properties on oMember, then bInsert validates them,
' derives BaseTimeValue, assigns a new ID and inserts the row, while bSave writes the changes to
' an existing row. bLoad fills oMember from a recordset, fetched either by ID or passed in. Every
' method reports problems as translated messages in oclientinfo.oErrors and returns False instead
' of throwing.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Common
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderScheduleFunctions

Public Class PPSOrderPosCost
    Private moMember As Sys.Tools.DynamicObject

    Public ReadOnly Property oMember As Sys.Tools.DynamicObject
        Get
            If moMember Is Nothing Then
                moMember = New Sys.Tools.DynamicObject
            End If
            Return moMember
        End Get
    End Property
    ''' <summary>
    ''' Neue Postionskosten einfügen
    ''' </summary>
    Public Function bInsert(ByVal oclientinfo As ClientInfo) As Boolean
        Dim sInsCols As String = ""
        Dim lID As Integer
        Dim rs As Recordset
        Dim sSQL As String
        Dim sValueList As String = ""
        Dim lPPSOrderPosID As Integer
        Dim dBaseTimevalue As Decimal
        Dim sBaseTimeUnit As String
        Dim sTimeUnit As String
        Dim dTimeVAlue As Decimal
        Try
            ' A cost must belong to a position, so a PPSOrderPosID of 0 is rejected before any
            ' database work.
            lPPSOrderPosID = oMember.lProp("PPSOrderPosID")
            ' BaseTimeUnit is set to "s" on every insert, overwriting whatever the caller set.
            oMember.Prop("BaseTimeUnit") = "s"
            sTimeUnit = oMember.sProp("TimeUnit")
            dTimeVAlue = oMember.cProp("TimeValue")
            If lPPSOrderPosID = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Positionskosten können nicht eingefügt werden, da sie keiner Position zugeordnet ist."))
                Return False
            End If

            ' Only an empty unit together with a zero value skips the conversion and stores 0.
            ' Value 2 with unit "", or value 0 with unit "h", still goes through
            ' gcConvert2BaseTimeValue.
            If sTimeUnit = "" And dTimeVAlue = 0 Then
                dBaseTimevalue = 0
            Else
                dBaseTimevalue = gcConvert2BaseTimeValue(oclientinfo, dTimeVAlue, sTimeUnit)
            End If
            oMember.Prop("BaseTimeValue") = dBaseTimevalue
            ' The new key is written into oMember before the expression is built, so it is part of
            ' the inserted columns and stays readable on oMember afterwards.
            lID = RecordID.glGetNextRecordID(oclientinfo, "tdPPSOrderPosCosts")
            oMember.Prop("PPSOrderPosCostID") = lID
            ' The condition 1=2 matches no rows; the recordset only supplies the column layout
            ' that gbBuildInsertExpression matches oMember against.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPosCosts", "1=2")
            DynamicObjectTools.gbBuildInsertExpression(oclientinfo, oMember, rs, "", sInsCols, sValueList)
            sSQL = "INSERT INTO tdPPSOrderPosCosts(" & sInsCols & ") VALUES(" & sValueList & ")"

            If DataMethods2.glDBExecute(oclientinfo, sSQL) = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Positionskosten konnten nicht eingefügt werden."))
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Exceptions from any helper end here, with the exception text appended to the
            ' translated message.
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Einfügen der Positionskosten:") & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' laden der Positionskosten
    ''' </summary>
    Public Function bLoad(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderPosCostID As Integer) As Boolean
        Dim rs As Recordset = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPosCosts", "PPSOrderPosCostID=" & lPPSOrderPosCostID)
        Return bLoad(oclientinfo, rs)
    End Function
    Public Function bLoad(ByVal oclientinfo As ClientInfo, ByVal rs As Recordset) As Boolean
        Try
            ' gbInit fills oMember from the recordset; a False result is reported as a read error.
            If Not DynamicObjectTools.gbInit(oMember, rs) Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler beim Einlesen der Kosteneigenschaften"))
                Return False
            End If
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unerwartetet Fehler beim Laden der Positionskosten:") & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Positionskosten speichern
    ''' </summary>
    Public Function bSave(ByVal oclientinfo As ClientInfo) As Boolean
        Dim sUpdateExpr As String = ""
        Dim lPPSOrderPosCostID As Integer
        Dim rs As Recordset
        Dim lresourceID As Integer
        Dim lResourceGroupID As Integer
        Dim dCostValue As Decimal
        Try
            ' bSave only updates an existing row, so it needs the key set by bInsert or bLoad.
            lPPSOrderPosCostID = oMember.lProp("PPSOrderPosCostID")
            If lPPSOrderPosCostID = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Es ist kein PPSOrderPosCostID angegeben."))
                Return False
            End If
            lresourceID = oMember.lProp("ResourceID")
            lResourceGroupID = oMember.lProp("ResourceGroupID")
            dCostValue = oMember.cProp("CostValue")
            ' When both are set, the resource wins: ResourceID 7 with group 3 is saved with group
            ' 0.
            If lresourceID <> 0 And lResourceGroupID <> 0 Then
                oMember.Prop("ResourceGroupID") = 0
            End If
            ' This check runs after the reset above, so that reset stays on oMember even when the
            ' save is refused.
            If oMember.cProp("CostValue") = 0 Then
                oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bitte geben Sie eine gültigen Kostensatz an."))
                Return False
            End If

            ' The current row lets gbBuildUpdateExpression compare against oMember; an empty
            ' expression writes nothing and still returns True.
            rs = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPosCosts", "PPSOrderPosCostID=" & lPPSOrderPosCostID)
            DynamicObjectTools.gbBuildUpdateExpression(oclientinfo, oMember, rs, "", sUpdateExpr)
            If sUpdateExpr <> "" Then
                If DataMethods2.glDBUpdate(oclientinfo, "tdPPSOrderPosCosts", sUpdateExpr, "PPSOrderPosCostID=" & lPPSOrderPosCostID) = 0 Then
                    oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Positionskosten konnten nicht gespeichert werden."))
                    Return False
                End If

            End If
            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Unerwarteter Fehler beim Speichern der Positionskosten:") & ex.Message)
            Return False
        End Try
    End Function

End Class
