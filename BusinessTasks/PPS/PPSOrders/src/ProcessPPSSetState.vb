' Moves a list of PPS orders to a given state as a batch server process. The batch is only started
' when a nonzero State is supplied. bOpenBatch copies State, ChangeAction, NextStartdate and the
' order IDs into the parameter object that bProcessItem reads; NextStartdate reaches bProcessItem
' only through that copy, because moGetParams does not read it. Each item takes the quantity the
' current user staged in tsTempPPSOrderEdit, or derives one from the order's state quantities. It
' then calls gbSetOrderState and removes the staged row once that succeeds.
Option Explicit On
Option Strict On

Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

Public Class ProcessPPSSetState
	Implements IServerProcess

	Public Function bGetItemList(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sItemList As String) As Boolean Implements IServerProcess.bGetItemList
		Dim oParams As New DynamicObject
		Dim lState As Integer
		Dim dtNextStartdate As Date

		oParams = moGetParams(oClientInfo, sParams)

		sItemList = oParams.get_sProp("PPSOrderIDs", "")
		lState = oParams.get_lProp("State", 0)
		dtNextStartdate = oParams.get_dtProp("NextStartdate", Date.MinValue)

		' A missing or zero State stops the batch before any order is processed.
		If lState = CInt(0) Then
			bGetItemList = False
		Else
			bGetItemList = True
		End If

	End Function

	Public Function bOpenBatch(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject) As Boolean Implements IServerProcess.bOpenBatch
		Dim oXML As New XmlDocument
		Dim oNode As XmlNode

		oXML.loadXML(sParams)

		oNode = oXML.selectSingleNode("//*/State")
		If Not oNode Is Nothing Then
			oParams.set_Prop("State", oNode.text)
		End If
		oNode = oXML.selectSingleNode("//*/PPSOrderIDs")
		If Not oNode Is Nothing Then
			oParams.set_Prop("PPSOrderIDs", oNode.text)
		End If
		oNode = oXML.selectSingleNode("//*/NextStartdate")
		If Not oNode Is Nothing Then
			oParams.set_Prop("NextStartdate", oNode.text)
		End If
		oNode = oXML.selectSingleNode("//*/ChangeAction")
		If Not oNode Is Nothing Then
			oParams.set_Prop("ChangeAction", oNode.text)
		End If

		oParams = moGetParams(oClientInfo, sParams)

		bOpenBatch = True

	End Function

	Public Function bOpenServerProcess(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As Boolean Implements IServerProcess.bOpenServerProcess

		bOpenServerProcess = True

	End Function

	Public Function bProcessItem(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject, ByVal sItemID As String) As Boolean Implements IServerProcess.bProcessItem

		Dim lState As Integer
		Dim lChangeAction As Integer
		Dim decNewState As Decimal
		Dim oPPSOrder As PPSOrder

		'Get the parameters from the ProcessPPSOrder method
		lState = oParams.get_lProp("State", 0)
		lChangeAction = oParams.get_lProp("ChangeAction", 0)

		'Retrieve the Edit values
		decNewState = gcGetDBValue(oClientInfo, "OpenState" & CStr(lState), "tsTempPPSOrderEdit", "UserInitials=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & CStr(glCInt(sItemID)), 0D)

		'Deactivate Autoscheduling or Automatic stockin
		oClientInfo.oSessionCache.gbSetValue("PPSGeneralProperties", "PropertyValue", "AutoScheduling", "-1")
		oClientInfo.oSessionCache.gbSetValue("PPSGeneralProperties", "PropertyValue", "AutoStockIn", "-1")

		' The order is loaded only when there is a start date to save or a quantity to derive.
		If oParams.get_sProp("NextStartdate", "") <> "" Or decNewState = CDec(0) Then
			'Lese Auftrag
			oPPSOrder = New PPSOrder
			oPPSOrder.bLoad(oClientInfo, glCInt(sItemID), True, True)
			If oParams.get_sProp("NextStartdate", "") <> "" Then
				'Save new start date
				oPPSOrder.oMember.set_Prop("NextStartdate", oParams.get_sProp("NextStartdate", ""))
				' If saving fails, the item fails before any state change, and the staged row is
				' kept.
				If Not oPPSOrder.bSave(oClientInfo) Then Return False
			End If

			If decNewState = CDec(0) Then
				Select Case lChangeAction
					Case 0 'State forward
						' Moving forward takes the difference between State1 and the current
						' state. For example, State1 = 100 and State3 = 40 gives 60.
						decNewState = oPPSOrder.oStates.get_cProp("State1", CDec(0)) - oPPSOrder.oStates.get_cProp("State" & CStr(lState), CDec(0))

						'Switch to the state of "create stockin" or "create purchase order"
						If lState = 5 Then lState = 7
						If lState = 3 Then lState = 6
					Case Else   'State backward
						' Moving backward takes the previous state minus the current one. For
						' example, State3 = 60 and State4 = 20 with State 4 gives 40. State 5 uses
						' State3 as its previous state instead, and State 1 reads a State0
						' property, which falls back to 0 if absent.
						If lState <> 5 Then
							decNewState = oPPSOrder.oStates.get_cProp("State" & CStr(lState - 1), CDec(0)) - oPPSOrder.oStates.get_cProp("State" & CStr(lState), CDec(0))
						Else
							decNewState = oPPSOrder.oStates.get_cProp("State3", CDec(0)) - oPPSOrder.oStates.get_cProp("State" & CStr(lState), CDec(0))
						End If
				End Select
			End If
		End If

		' When the state change fails, the staged row is left in place for another attempt.
		If PPSOrderStateFunctions.gbSetOrderState(oClientInfo, glCInt(sItemID), lState, decNewState, False) = False Then
			bProcessItem = False
			Exit Function
		End If

		'After changing the state delete the Edit-values
		glDBDelete(oClientInfo, "tsTempPPSOrderEdit", "UserInitials=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & CStr(glCInt(sItemID)))

		bProcessItem = True

	End Function
	Public Function bCloseBatch(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject) As Boolean Implements IServerProcess.bCloseBatch

		bCloseBatch = True

	End Function
	Public Function bCloseServerProcess(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal bCancel As Boolean) As Boolean Implements IServerProcess.bCloseServerProcess

		bCloseServerProcess = True

	End Function

	Private Function moGetParams(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As DynamicObject

		Dim oXML As New XmlDocument
		Dim oParams As New DynamicObject
		Dim oNode As XmlNode

		oXML.loadXML(sParams)

		' The PPSOrderIDs node must be present in sParams.
		oNode = oXML.selectSingleNode("//*/State")
		' State and ChangeAction are optional here, and each is left unset when its node is
		' absent.
		If Not oNode Is Nothing Then oParams.set_Prop("State", oNode.text)
		oNode = oXML.selectSingleNode("//*/ChangeAction")
		If Not oNode Is Nothing Then oParams.set_Prop("ChangeAction", oNode.text)
		oParams.set_Prop("PPSOrderIDs", oXML.selectSingleNode("//*/PPSOrderIDs").text)

		moGetParams = oParams

	End Function

End Class
