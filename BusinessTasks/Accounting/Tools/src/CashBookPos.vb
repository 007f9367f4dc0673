' Holds one cash book position as a DynamicObject whose property names match tdCashBookPos
' columns, and loads or saves it. A caller starts a new row with bInit or reads an existing one
' with bLoad. It may copy defaults from a template with bSetTemplate, sets further properties
' through oMember, and then calls bSave, which validates and inserts or updates. bInit, bClear and
' bLoad each replace the member object, so properties set before them are lost.
Option Strict On
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Public Class CashBookPos

  Private moMember As DynamicObject

  ''' <summary>
  ''' Creates the member object on first access, so oMember never returns Nothing, even before
  ''' bInit.
  ''' </summary>
  Public ReadOnly Property oMember() As DynamicObject
    Get
      If moMember Is Nothing Then moMember = New DynamicObject
      Return moMember
    End Get
  End Property

  Function bInit(ByVal oClientInfo As ClientInfo, _
                 ByVal lCashBookID As Integer, _
                 ByVal lPeriod As Integer) As Boolean
    Dim sPosNumber As String

    moMember = New DynamicObject
    oMember.Prop("BookingPeriod") = lPeriod
    oMember.Prop("CashBookID") = lCashBookID
    oMember.Prop("UserName") = oClientInfo.oClientProperties.sCurrentUser
    oMember.Prop("BookingDate") = oClientInfo.oClientProperties.dtBookingDate
    oMember.Prop("BookingAmount") = 0
    oMember.Prop("TaxAmount") = 0

    ' PosNumber is numbered per cash book and period as the current maximum plus one.
    sPosNumber = gsGetDBValue(oClientInfo, _
                              "MAX(PosNumber)", _
                              "tdCashBookPos", _
                              "CashBookID=" & lCashBookID & " AND BookingPeriod=" & lPeriod, , _
                              DataSources.Productive)
    ' Str puts a leading space before non-negative numbers, so a maximum of "7" is stored as " 8".
    sPosNumber = Str(glCInt(sPosNumber) + 1)
    oMember.Prop("PosNumber") = sPosNumber
    Return True
  End Function
  Function bClear() As Boolean
    moMember = New DynamicObject
    Return True
  End Function

  ''' <summary>
  ''' Checks only that CashBookID is non-zero and PosNumber is non-empty, and adds a translated
  ''' message for the first failure.
  ''' </summary>
  Function bValidate(ByVal oClientInfo As ClientInfo) As Boolean

    If oMember.lProp("CashBookID") = 0 Then
      oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Kein Kassenbuch angegeben."))
      Return False
    End If

    If oMember.sProp("PosNumber") = "" Then
      oClientInfo.oErrors.bAdd( _
                gsTranslate( _
                  oClientInfo, _
                  "Keine Positionsnummer angegeben."))
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Overwrites template ID, tax key, contra account, direction and text. If the template is not
  ''' found, the member is left unchanged.
  ''' </summary>
  Function bSetTemplate(ByVal oClientInfo As ClientInfo, ByVal lTemplateID As Integer) As Boolean

    Dim oRs As Recordset

    oRs = grsGetDBRecordset( _
                             oClientInfo, _
                             "*", _
                             "tdCashBookTemplates", _
                             "TemplateID=" & lTemplateID, _
                             , _
                             , _
                             DataSources.Productive _
                             )
    If oRs.EOF Then
      oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Schablone konnte nicht ermittelt werden"))
      oRs.Close()
      Return False
    End If

    oMember.Prop("TemplateID") = oRs("TemplateID").lValue
    oMember.Prop("TaxKey") = oRs("TaxKey").lValue
    oMember.Prop("ContraAccountID") = oRs("ContraAccountID").lValue
    oMember.Prop("BookingDirection") = oRs("BookingDirection").lValue
    oMember.Prop("BookingText") = oRs("BookingText").sValue
    oRs.Close()
    Return True
  End Function
  Function bSave(ByVal oClientInfo As ClientInfo) As Boolean

    Dim oRs As Recordset
    Dim sFieldList As String = ""
    Dim sSQL As String = ""
    Dim sValueList As String = ""
    Dim bNew As Boolean
    Dim sExpression As String = ""

    If Not bValidate(oClientInfo) Then Return False

    ' PosID 0 or -1 marks a new row and receives the next record ID. Any other PosID is inserted
    ' if no row with it exists yet, and updated otherwise.
    If (oMember.lProp("PosID") = 0 Or oMember.lProp("PosID") = -1) Then
      oMember.Prop("PosID") = glGetNextRecordID(oClientInfo, "tdCashBookPos")
      bNew = True
    Else
      sExpression = "PosID=" & oMember.lProp("PosID")
      bNew = gbDBExists(oClientInfo, _
                         "PosID", _
                         "tdCashBookPos", _
                         sExpression, _
                         DataSources.Productive _
                         ) = False
    End If

    sFieldList = ""
    sValueList = ""

    If bNew Then
      ' The condition 1=2 returns no rows. The recordset only supplies the column layout for
      ' building the insert.
      oRs = grsGetDBRecordset( _
                               oClientInfo, _
                               "*", _
                               "tdCashBookPos", _
                               "1=2", , , _
                               DataSources.Productive _
                               )
    Else

      oRs = grsGetDBRecordset( _
                                  oClientInfo, _
                                  "*", _
                                  "tdCashBookPos", _
                                  sExpression, , , _
                                  DataSources.Productive _
                                 )
    End If
    If bNew Then
      DynamicObjectTools.gbBuildInsertExpression(oClientInfo, _
                                                 oMember, _
                                                 oRs, _
                                                 "", _
                                                 sFieldList, _
                                                 sValueList)
      oRs.Close()
      sSQL = "INSERT INTO tdCashBookPos(" & sFieldList & ") " & _
             "VALUES(" & sValueList & ")"
      glDBExecute(oClientInfo, sSQL)

    Else

      ' PosID is passed as the key column of the update. The update is skipped when the builder
      ' returns no values.
      DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, _
                                                 oMember, _
                                                 oRs, _
                                                 "PosID", _
                                                 sValueList)

      oRs.Close()
      If sValueList <> "" Then glDBUpdate(oClientInfo, "tdCashBookPos", sValueList, sExpression)

    End If

    ' Returns True once the SQL has been issued; only a validation failure makes it return False.
    Return True

  End Function

  Function bLoad(ByVal oClientInfo As ClientInfo, ByVal lPosID As Integer) As Boolean
    Dim oRs As Recordset

    ' Clearing first ensures no properties from a previously held position survive the load.
    bClear()
    oRs = grsGetDBRecordset(oClientInfo, _
                            "*", _
                            "tdCashBookPos", _
                            "PosID=" & lPosID, _
                            , _
                            , _
                            DataSources.Productive _
                            )
    ' When the position is missing, the member stays empty and the method returns False.
    If oRs.EOF Then
      oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Position konnte nicht ermittelt werden"))
      Return False
    End If

    ' Fills the member's properties from the columns of the fetched row.
    DynamicObjectTools.gbInit(oMember, oRs)

    Return True

  End Function
End Class
