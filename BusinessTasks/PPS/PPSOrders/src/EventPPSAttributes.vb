' Rewrites EDITION placeholders in an event's parameter text after the event has run. Settings in
' tdPPSGeneralProperties, plus a check on tdProductionOrders, produce two flags. One flag turns an
' EDITION tag holding ShowAOP into PPS or DBG. The other does the same for an EDITION tag holding
' HidePPS.
Imports dorrador.Sys.Constants
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports StringFunctions = dorrador.Sys.Tools.StringFunctions
Public Class EventPPSAttributes
    Implements ISysEvents

#Region "Überschriebene Ereignisprozeduren"

    ''' <summary>
    ''' The rewritten parameter text is returned through sMsg. On any exception bError is set
    ''' and sMsg is left unchanged, so the caller keeps its own text.
    ''' </summary>
    Public Sub OnAfter(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents.OnAfter
        Dim bPPSInUse As Boolean
        Dim bAOPRelatedFromVisible As Boolean
        Dim oXMLDoc = New XmlDocument()

        Try
            ' bPPSInUse is True when HideOldPPS is set. Otherwise it is True only when the
            ' existence check on tdProductionOrders, run with an empty filter, reports no rows.
            bPPSInUse = gbGetDBValue(oClientInfo, "PropertyValue", "tdPPSGeneralProperties",
            "PropertyName='HideOldPPS'", False, wfEnumDataSources.wfglStammdaten)
            If Not bPPSInUse Then bPPSInUse = Not gbDBExists(oClientInfo, "ProductionOrderID", "tdProductionOrders", "", wfEnumDataSources.wfglStammdaten)
            ' ShowAOP is checked first and UsePPSOrders only as a fallback, so either setting
            ' makes the ShowAOP tag become PPS.
            bAOPRelatedFromVisible = gbGetDBValue(oClientInfo, "PropertyValue", "tdPPSGeneralProperties",
            "PropertyName='ShowAOP'", False, wfEnumDataSources.wfglStammdaten)
            If Not bAOPRelatedFromVisible Then _
                bAOPRelatedFromVisible = gbGetDBValue(oClientInfo, "PropertyValue", "tdPPSGeneralProperties",
                "PropertyName='UsePPSOrders'", False, wfEnumDataSources.wfglStammdaten)

            ' Ansicht der verwendeten Aufträge über ShowAOP steuern
            If bAOPRelatedFromVisible Then
                sParams = StringFunctions.Replace(sParams, "<EDITION>" & "ShowAOP" & "</EDITION>", "<EDITION>" & "PPS" & "</EDITION>", True)
            Else
                sParams = StringFunctions.Replace(sParams, "<EDITION>" & "ShowAOP" & "</EDITION>", "<EDITION>" & "DBG" & "</EDITION>", True)
            End If

            ' Ansicht der verwendeten Aufräge über HidePPS steuern
            If bPPSInUse Then
                sParams = StringFunctions.Replace(sParams, "<EDITION>" & "HidePPS" & "</EDITION>", "<EDITION>" & "PPS" & "</EDITION>", True)
            Else
                sParams = StringFunctions.Replace(sParams, "<EDITION>" & "HidePPS" & "</EDITION>", "<EDITION>" & "DBG" & "</EDITION>", True)
            End If

            sMsg = sParams

        Catch ex As Exception
            bError = True
        End Try

    End Sub

    ''' <summary>
    ''' OnBefore and OnInfo are empty, so bCancel is never set and the event always goes ahead.
    ''' </summary>
    Public Sub OnBefore(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents.OnBefore
        'wird ausgeführt, bevor irgendwatt passiert
    End Sub

    Public Sub OnInfo(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents.OnInfo

    End Sub

#End Region

End Class
