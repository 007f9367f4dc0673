' Runs as a batch server process that turns PPS proposals into either PPS orders or purchase
' orders, chosen by the Type parameter. The proposal IDs and Type come from an XML parameter
' string. bGetItemList hands the ID list to the batch runner, and bOpenBatch copies Type into the
' parameter object that is later passed to bProcessItem for each ID. Each item uses a quantity the
' current user staged in tsTempPPSProposalEdit, and that staged row is removed after processing.
Option Explicit On
Option Strict On


Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools

Public Class ProcessPPSProposalAction
	Implements IServerProcess

	Public Function bGetItemList(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sItemList As String) As Boolean Implements IServerProcess.bGetItemList

		Dim oParams As New DynamicObject

		' moGetParams reads both nodes without a presence check, so the ID list is expected in
		' sParams.
		oParams = moGetParams(oClientInfo, sParams)


		sItemList = oParams.get_sProp("PPSProposalIDs", "")

		bGetItemList = True

	End Function

	Public Function bOpenBatch(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject) As Boolean Implements IServerProcess.bOpenBatch

		Dim oXML As New XmlDocument
		Dim oNode As XmlNode

		oXML.loadXML(sParams)

		' Each node is optional here; a missing node simply leaves that property unset on the
		' caller's parameter object.
		oNode = oXML.selectSingleNode("//*/Type")
		If Not oNode Is Nothing Then
			oParams.set_Prop("Type", oNode.text)
		End If
		oNode = oXML.selectSingleNode("//*/PPSProposalIDs")
		If Not oNode Is Nothing Then
			oParams.set_Prop("PPSProposalIDs", oNode.text)
		End If

		oParams = moGetParams(oClientInfo, sParams)

		bOpenBatch = True

	End Function

	Public Function bOpenServerProcess(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As Boolean Implements IServerProcess.bOpenServerProcess

		bOpenServerProcess = True

	End Function


	Public Function bProcessItem(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject, ByVal sItemID As String) As Boolean Implements IServerProcess.bProcessItem
		Dim sProcessType As String
		Dim decQuantity As Decimal
		Dim lReturnValue As Integer

		'Get the parameters
		sProcessType = oParams.get_sProp("Type", "")

		'Retrieve Edit values
		decQuantity = gcGetDBValue(oClientInfo, "Quantity", "tsTempPPSProposalEdit", "UserInitials=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " and PPSProposalID=" & CStr(glCInt(sItemID)), 0D)

		' Any Type other than these two leaves lReturnValue at 0, so the item reports failure.
		If sProcessType = "CreatePPSOrder" Then
			lReturnValue = PPSOrderFunctions.glCreatePPSOrderFromProposal(oClientInfo, glCInt(sItemID), decQuantity)
		End If
		If sProcessType = "CreatePurchaseOrder" Then
			lReturnValue = PPSProposalFunctions.glCreatePurchaseOrder(oClientInfo, glCInt(sItemID), decQuantity)
		End If

		' The staged row is deleted whatever the outcome, including when creation failed.
		glDBDelete(oClientInfo, "tsTempPPSProposalEdit", "UserInitials=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " and PPSProposalID=" & CStr(glCInt(sItemID)))

		' Both creation functions are treated as returning a nonzero value on success.
		If lReturnValue <> 0 Then

			bProcessItem = True

		Else

			bProcessItem = False

		End If

	End Function

	Public Function bCloseBatch(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject) As Boolean Implements IServerProcess.bCloseBatch

		bCloseBatch = True

	End Function

	Public Function bCloseServerProcess(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal bCancel As Boolean) As Boolean Implements IServerProcess.bCloseServerProcess

		bCloseServerProcess = True

	End Function


	Private Function moGetParams(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As DynamicObject

		Dim oXML As New XmlDocument

		'Get the parameters
		Dim oParams As New DynamicObject

		oXML.loadXML(sParams)

		' Unlike bOpenBatch, this reads the .text of both nodes with no presence check.
		oParams.set_Prop("Type", oXML.selectSingleNode("//*/Type").text)
		oParams.set_Prop("PPSProposalIDs", oXML.selectSingleNode("//*/PPSProposalIDs").text)

		moGetParams = oParams

	End Function

End Class
