' Wraps one row of tdPPSOrderPosTimes in a dynamic property bag (oMember) and moves it to and from
' the database. Callers fill oMember before bInsert or bSave, or fill it through either bLoad
' overload. Insert and save first convert the entered TimeValue and TimeUnit into BaseTimeValue
' through PPSOrderScheduleFunctions before writing. Failures are reported rather than thrown: the
' insert, save and recordset-load methods catch exceptions, add a translated message to
' oclientinfo.oErrors and return False.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DynamicObjectTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2

Imports dorrador.Sys.Main.Dictionary

Public Class PPSOrderPosTime

  ''' <summary>
  ''' Created on first access, so callers can set properties on a fresh instance without
  ''' initialising it.
  ''' </summary>
  Private moMember As dorrador.Sys.Tools.DynamicObject
  Public ReadOnly Property oMember() As dorrador.Sys.Tools.DynamicObject
    Get
      If moMember Is Nothing Then
        moMember = New dorrador.Sys.Tools.DynamicObject
      End If
      Return moMember
    End Get
  End Property

  Public Function bInsert(ByVal oclientinfo As ClientInfo) As Boolean

    Try

      Dim sSql As String = ""
      Dim sInsFields As String
      Dim sInsValues As String = ""
      Dim lPPSOrderPosID As Integer
      Dim cTimeValue As Decimal = 0
      Dim sTimeUnit As String
      Dim rsTimes As Recordset

      ' The owning position must be set beforehand; a zero ID stops the insert below before any
      ' database work.
      lPPSOrderPosID = oMember.lProp("PPSOrderPosID")
      ' The base unit is fixed to "s" and stored on the member so that it is written together with
      ' the converted base value.
      oMember.Prop("BaseTimeUnit") = "s"
      sTimeUnit = oMember.sProp("TimeUnit")
      cTimeValue = oMember.cProp("TimeValue")


      If lPPSOrderPosID = 0 Then
        oclientinfo.oErrors.bAdd( _
          gsTranslate(oclientinfo, _
                      "Die Positionszeit kann nicht eingefügt werden, da sie keiner Position zugeordnet ist."))
        Return False
      End If

      oMember.Prop("BaseTimeValue") = PPSOrderScheduleFunctions.gcConvert2BaseTimeValue(oclientinfo, _
                                                              cTimeValue, sTimeUnit)

      ' The new key is taken before the statement is built so that it is among the inserted
      ' values; the 1=2 query returns no rows and only supplies the table's column layout.
      oMember.Prop("PPSOrderPosTimeID") = glGetNextRecordID(oclientinfo, "tdPPSOrderPosTimes")
      rsTimes = grsGetDBRecordset(oclientinfo, "*", "tdPPSOrderPosTimes", "1=2")

      ' Fills sSql with the column list and sInsValues with the matching values taken from
      ' oMember.
      gbBuildInsertExpression(oclientinfo, oMember, rsTimes, "", sSql, sInsValues)

      sSql = "INSERT INTO tdPPSOrderPosTimes(" & sSql & ") " & _
             "VALUES(" & sInsValues & ")"

      ' A result of 0 from the execute is treated as a failed insert.
      If glDBExecute(oclientinfo, sSql) = 0 Then
        oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Die Positionszeit konnte nicht eingefügt werden."))
        Return False
      End If

      Return True

    Catch ex As Exception

      oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo,  _
                                           "Unerwarteter Fehler beim Einfügen der Positionszeit:") & ex.Message)
      Return False

    End Try

  End Function

  ''' <summary>
  ''' Looks the row up by its key and hands the recordset to the overload below, which does the
  ''' mapping and error handling.
  ''' </summary>
  Public Function bLoad(ByVal oclientinfo As ClientInfo, _
                        ByVal lPPSOrderPosTimeID As Integer) As Boolean

    Dim rsTimes As Recordset

    rsTimes = grsGetDBRecordset(oclientinfo, _
                                "*", _
                                "tdPPSOrderPosTimes", _
                                "PPSOrderPosTimeID=" & lPPSOrderPosTimeID)

    Return bLoad(oclientinfo, rsTimes)

  End Function

  Public Function bLoad(ByVal oclientinfo As ClientInfo, _
                        ByVal rs As Recordset) As Boolean

    Try

      ' gbInit copies the recordset's fields into oMember; a False result is reported as a read
      ' error.
      If Not gbInit(oMember, rs) Then
        oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Fehler beim Einlesen der Zeiteigenschaften"))
        Return False
      End If

      Return True

    Catch ex As Exception
      oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo,  _
                                           "unerwartetet Fehler beim Laden der Positionszeiten:") & ex.Message)
      Return False

    End Try

  End Function

  Public Function bSave(ByVal oclientinfo As ClientInfo) As Boolean

    Try

      Dim sSql As String = ""
      Dim sUpdate As String
      Dim sTimeUnit As String
      Dim lPPSOrderPosTimeID, lResourceID, lResourceGroupID As Integer
      Dim cTimeValue As Decimal
      Dim rsTimes As Recordset

      ' Saving needs an existing row, so a zero key, such as a time that was never inserted, is
      ' rejected.
      lPPSOrderPosTimeID = oMember.lProp("PPSOrderPosTimeID")


      If lPPSOrderPosTimeID = 0 Then
        oclientinfo.oErrors.bAdd( _
          gsTranslate(oclientinfo, "Es ist kein PPSOrderPosTimeID angegeben."))
        Return False
      End If

      lResourceID = oMember.lProp("ResourceID")
      lResourceGroupID = oMember.lProp("ResourceGroupID")
      sTimeUnit = oMember.sProp("TimeUnit")
      cTimeValue = oMember.cProp("TimeValue")

      ' only Resource or Group possible!
      If lResourceID <> 0 And lResourceGroupID <> 0 Then
        ' When both are set, the resource wins: ResourceID 5 with ResourceGroupID 3 is saved as
        ' ResourceID 5 and ResourceGroupID 0.
        oMember.Prop("ResourceGroupID") = 0
      End If

      ' The base value is recomputed from the current TimeValue and TimeUnit, and a converted
      ' result of 0 is refused as an invalid time.
      oMember.Prop("BaseTimeValue") = PPSOrderScheduleFunctions.gcConvert2BaseTimeValue(oclientinfo, _
                                                              cTimeValue, sTimeUnit)

      If oMember.cProp("BaseTimeValue") = 0 Then
        oclientinfo.oErrors.bAdd( _
          gsTranslate(oclientinfo, "Bitte geben Sie eine gültige Zeit an."))
        Return False
      End If

      ' The stored row and oMember go to gbBuildUpdateExpression to produce the update text; when
      ' that text is empty, no update is sent and the save still returns True.
      rsTimes = grsGetDBRecordset(oclientinfo, _
                                   "*", _
                                   "tdPPSOrderPosTimes", _
                                   "PPSOrderPosTimeID=" & lPPSOrderPosTimeID)

      gbBuildUpdateExpression(oclientinfo, oMember, rsTimes, "", sUpdate)

      If sUpdate <> "" Then
        ' As with insert, a result of 0 from glDBUpdate counts as a failed save.
        If glDBUpdate(oclientinfo, _
                      "tdPPSOrderPosTimes", _
                      sUpdate, _
                      "PPSOrderPosTimeID=" & lPPSOrderPosTimeID) = 0 Then
          oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo,  _
                                               "Die PositionsZeit konnte nicht gespeichert werden."))
          Return False
        End If

      End If



      Return True

    Catch ex As Exception
      oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo,  _
                                           "Unerwarteter Fehler beim Speichern der Positionszeit:") & ex.Message)
      Return False

    End Try

  End Function

End Class
