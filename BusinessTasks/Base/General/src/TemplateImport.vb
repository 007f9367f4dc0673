' Before an event, OnBefore brings the client's dataview and form templates up to date from the
' system template tables, importing any that are missing or carry a lower VersionID. For every
' system form template it then creates or refreshes a custom report. That report links the
' template's form with the dataview template of the same name. Dataviews are processed first, so
' the report step can find their IDs. Import failures are logged and left in sErr, which later
' failures overwrite, but they never set bCancel.
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PrintServices
Imports dorrador.Sys.Xml
Imports dorrador.Sys.FileObjects
Imports dorrador.Sys.DataViews
Imports dorrador.Sys.Tools
Public Class TemplateImport
	Implements ISysEvents

	Public Sub OnInfo(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef sMsg As String) Implements ISysEvents.OnInfo

	End Sub

	Public Sub OnBefore(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents.OnBefore
		Dim rsSystem As Recordset
		Dim rsData As Recordset
		Dim sErr As String = ""

		rsSystem = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsDataviewTemplates", "", "", "", wfEnumDataSources.wfStructureAndSystemdata)
		Do While Not rsSystem.EOF
			' Each system template is matched to its client copy by name; an empty result means it
			' was never imported.
			rsData = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDataViewTemplates", "DataviewTemplateName=" & DataTools.gsStr2Sql(rsSystem.Item("DataviewTemplateName").sValue), "", "", wfEnumDataSources.wfClientTableData)
			If rsData.EOF Then
				gbInsertDataview(oClientInfo, rsSystem, rsData, sErr)
			ElseIf rsData.Item("VersionID").lValue < rsSystem.Item("VersionID").lValue Then
				gbInsertDataview(oClientInfo, rsSystem, rsData, sErr)
			End If
			rsSystem.MoveNext()
		Loop

		rsSystem = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsFormTemplates", "", "", "", wfEnumDataSources.wfStructureAndSystemdata)
		Do While Not rsSystem.EOF
			rsData = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdFormTemplates", "FormTemplateName=" & DataTools.gsStr2Sql(rsSystem.Item("FormTemplateName").sValue), "", "", wfEnumDataSources.wfClientTableData)
			If rsData.EOF Then
				gbInsertForm(oClientInfo, rsSystem, rsData, sErr)
			ElseIf rsData.Item("VersionID").lValue < rsSystem.Item("VersionID").lValue Or rsData.Item("FormID").lValue = 0 Then
				gbInsertForm(oClientInfo, rsSystem, rsData, sErr)
			Else
				' For an up-to-date template, the existing print form is still set to DesignType
				' -1, as gbInsertForm does after an import.
				DataMethods2.glDBUpdate(oClientInfo, "tdPrintForms", "DesignType=-1", "FormID=" & rsData.Item("FormID").lValue)
			End If
			' Runs for every form template, whether it was imported, skipped or failed.
			' gbSetCustomReport itself rejects templates that lack a form or dataview.
			gbSetCustomReport(oClientInfo, rsSystem.Item("FormTemplateName").sValue)
			rsSystem.MoveNext()
		Loop
	End Sub

	Public Sub OnAfter(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents.OnAfter

	End Sub

	''' <summary>
	''' Builds the XML path from the application path plus the template's relative Path, and returns
	''' False with a logged message if the file is missing or does not load as XML. lID holds the
	''' existing DataviewID, or 0 when the client has no row. It is passed to the import and stored
	''' in a newly inserted template row.
	''' </summary>
	Public Function gbInsertDataview(oclientinfo As ClientInfo, rsSystem As Recordset, rsData As Recordset, ByRef sErr As String) As Boolean
		Dim xmlDataview As New XmlDocument
		Dim lID As Integer
		Dim sFile As String
		Dim lTemplateID As Integer
		Dim sSQL As String


		sFile = rsSystem.Item("Path").sValue
		sFile = oclientinfo.sAppPath & sFile

		If Not dorrador.Sys.FileObjects.FileSystem.FileExists(sFile) Then
			sErr = Dictionary.gsTranslate(oclientinfo, "Fehler beim Importieren des Dataviews. Die angegebene Datei ist nicht vorhanden: $1$")
			sErr = StringFunctions.Replace(sErr, "$1$", sFile, True)
			oclientinfo.LogSysEvent(sErr)
			Return False
		End If

		If Not xmlDataview.load(sFile) Then
			sErr = Dictionary.gsTranslate(oclientinfo, "Fehler beim Importieren des Dataviews. Das XML ist ungültig: $1$")
			sErr = StringFunctions.Replace(sErr, "$1$", sFile, True)
			oclientinfo.LogSysEvent(sErr)
			Return False
		End If

		If Not rsData.EOF Then
			lTemplateID = rsData.Item("DataviewTemplateID").lValue
			lID = rsData.Item("DataviewID").lValue
		End If
		' On success, a missing template row gets a new ID from RecordID and an INSERT. An
		' existing row only has VersionID rewritten and keeps its stored DataviewID.
		If DataViewTools.gbImportDataView(oclientinfo, lID, xmlDataview.xml) Then
			If lTemplateID = 0 Then
				lTemplateID = RecordID.glGetNextRecordID(oclientinfo, "tdDataviewTemplates")
				sSQL = "INSERT tdDataviewTemplates(DataviewTemplateID,DataviewTemplateName,VersionID,DataviewID) VALUES($1$,$2$,$3$,$4$)"
				sSQL = StringFunctions.Replace(sSQL, "$1$", lTemplateID, True)
				sSQL = StringFunctions.Replace(sSQL, "$2$", DataTools.gsStr2Sql(rsSystem.Item("DataviewTemplateName").sValue), True)
				sSQL = StringFunctions.Replace(sSQL, "$3$", rsSystem.Item("VersionID").lValue, True)
				sSQL = StringFunctions.Replace(sSQL, "$4$", lID, True)
				DataMethods2.glDBExecute(oclientinfo, sSQL)
			Else
				sSQL = "VersionID=" & rsSystem.Item("VersionID").lValue
				DataMethods2.glDBUpdate(oclientinfo, "tdDataviewTemplates", sSQL, "DataviewTemplateName=" & DataTools.gsStr2Sql(rsSystem.Item("DataviewTemplateName").sValue))
			End If
		Else
			' The import call's failure is logged with the file path.
			sErr = Dictionary.gsTranslate(oclientinfo, "Fehler beim Importieren des Dataviews: $1$")
			sErr = StringFunctions.Replace(sErr, "$1$", sFile, True)
			oclientinfo.LogSysEvent(sErr)
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Imports a form like gbInsertDataview does, but checks only that the file exists, with no XML
	''' check. The system template description is passed to gbFormImport along with the current
	''' FormID (0 when new).
	''' </summary>
	Public Function gbInsertForm(oclientinfo As ClientInfo, rsSystem As Recordset, rsData As Recordset, ByRef sErr As String) As Boolean
		Dim xmlForm As New XmlDocument
		Dim lID As Integer
		Dim sFile As String
		Dim lTemplateID As Integer
		Dim sSQL As String

		sFile = rsSystem.Item("Path").sValue
		sFile = oclientinfo.sAppPath & sFile

		If Not dorrador.Sys.FileObjects.FileSystem.FileExists(sFile) Then
			sErr = Dictionary.gsTranslate(oclientinfo, "Fehler beim Importieren des Formulars. Die angegebene Datei ist nicht vorhanden: $1$")
			sErr = StringFunctions.Replace(sErr, "$1$", sFile, True)
			oclientinfo.LogSysEvent(sErr)
			Return False
		End If

		If Not rsData.EOF Then
			lTemplateID = rsData.Item("FormTemplateID").lValue
			lID = rsData.Item("FormID").lValue
		End If

		If PrintServices.Form.gbFormImport(oclientinfo, sFile, lID, True, rsSystem.Item("FormTemplateDesc").sValue, "0") Then
			If lTemplateID = 0 Then
				lTemplateID = RecordID.glGetNextRecordID(oclientinfo, "tdFormTemplates")
				' UserName '*' and UserType 0 are fixed. CustomReportID starts at 0, so
				' gbSetCustomReport inserts a report on its first run for this template.
				sSQL = "INSERT tdFormTemplates(FormTemplateID,FormTemplateName,VersionID,FormID,UserName,UserType,ImportDate,CustomReportID) VALUES($1$,$2$,$3$,$4$,'*',0,$5$,$6$)"
				sSQL = StringFunctions.Replace(sSQL, "$1$", lTemplateID, True)
				sSQL = StringFunctions.Replace(sSQL, "$2$", DataTools.gsStr2Sql(rsSystem.Item("FormTemplateName").sValue), True)
				sSQL = StringFunctions.Replace(sSQL, "$3$", rsSystem.Item("VersionID").lValue, True)
				sSQL = StringFunctions.Replace(sSQL, "$4$", lID, True)
				sSQL = StringFunctions.Replace(sSQL, "$5$", DataTools.gsDate2Sql(Date.Now), True)
				sSQL = StringFunctions.Replace(sSQL, "$6$", 0, True)

				DataMethods2.glDBExecute(oclientinfo, sSQL)
			Else
				' Besides the version, an update refreshes ImportDate and stores lID as FormID.
				sSQL = "VersionID=" & rsSystem.Item("VersionID").lValue &
				  ",ImportDate=" & DataTools.gsDate2Sql(Date.Now) &
				 ",FormID=" & lID
				DataMethods2.glDBUpdate(oclientinfo, "tdFormTemplates", sSQL, "FormTemplateName=" & DataTools.gsStr2Sql(rsSystem.Item("FormTemplateName").sValue))
			End If
			' The imported print form is marked DesignType -1, the same value OnBefore sets for
			' up-to-date forms.
			DataMethods2.glDBUpdate(oclientinfo, "tdPrintForms", "DesignType=-1", "FormID=" & lID)
		Else
			sErr = Dictionary.gsTranslate(oclientinfo, "Fehler beim Importieren des Formulares: $1$")
			sErr = StringFunctions.Replace(sErr, "$1$", sFile, True)
			oclientinfo.LogSysEvent(sErr)
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Reads the client form template by name and requires both a FormID and a DataviewID, the
	''' latter taken from the dataview template with the same name. With no CustomReportID, it
	''' inserts a tdCustomReports row with DataSourceType 2 and owner '*', described by the system
	''' template's Datasource, then writes the new ID back. Otherwise it repoints the existing
	''' report at the current form and dataview.
	''' </summary>
	Public Function gbSetCustomReport(oClientInfo As ClientInfo, sTemplateName As String) As Boolean
		Dim rsTemplate As Recordset
		Dim lID As Integer
		Dim lDataviewID As Integer
		Dim lFormID As Integer
		Dim sSQL As String
		Dim sName As String

		rsTemplate = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdFormTemplates", "FormTemplateName=" & DataTools.gsStr2Sql(sTemplateName), "", "", wfEnumDataSources.wfClientTableData)
		If Not rsTemplate.EOF Then
			lFormID = rsTemplate.Item("FormID").lValue
			lID = rsTemplate.Item("CustomReportID").lValue
		End If
		' Also reached when no client template row exists, because lFormID then stays 0.
		If lFormID = 0 Then
			sSQL = Dictionary.gsTranslate(oClientInfo, "Fehler beim Anlegen des Berichtes: Kein Formular hinterlegt.")
			oClientInfo.LogSysEvent(sSQL)
			Return False
		End If

		lDataviewID = DataMethods.glGetDBValue(oClientInfo, "DataviewID", "tdDataviewTemplates", "DataviewTemplateName=" & DataTools.gsStr2Sql(sTemplateName), 0, wfEnumDataSources.wfClientTableData)
		If lDataviewID = 0 Then
			sSQL = Dictionary.gsTranslate(oClientInfo, "Fehler beim Anlegen des Berichtes: Kein Dataview hinterlegt.")
			oClientInfo.LogSysEvent(sSQL)
			Return False
		End If

		If lID = 0 Then

			sName = DataMethods.gsGetDBValue(oClientInfo, "Datasource", "tsFormTemplates", "FormTemplateName=" & DataTools.gsStr2Sql(sTemplateName), "", wfEnumDataSources.wfStructureAndSystemdata)
			lID = dorrador.Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdCustomReports")
			sSQL = "INSERT tdCustomReports(ReportID, ReportDesc, DataSourceType, FormID,UserDataviewID,Owner ) VALUES($1$,$2$,$3$,$4$,$5$,$6$)"
			sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$1$", lID, True)
			sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$2$", dorrador.Sys.Data.DataTools.gsStr2Sql(sName), True)
			sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$3$", 2, True)
			sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$4$", lFormID, True)
			sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$5$", lDataviewID, True)
			sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$6$", "'*'", True)

			' An execute result of 0 counts as failure. CustomReportID then stays 0, so the next
			' run attempts the insert again.
			If dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL) = 0 Then
				sSQL = Dictionary.gsTranslate(oClientInfo, "Fehler beim Anlegen des Berichtes: $1$")
				sSQL = StringFunctions.Replace(sSQL, "$1$", sTemplateName, True)
				oClientInfo.LogSysEvent(sSQL)
				Return False
			End If
			' Storing the new ReportID sends later runs into the update branch instead of creating
			' duplicates.
			DataMethods2.glDBUpdate(oClientInfo, "tdFormTemplates", "CustomReportID=" & lID, "FormTemplateName=" & DataTools.gsStr2Sql(sTemplateName))
		Else
			sSQL = "FormID=" & lFormID &
			  ",UserDataviewID=" & lDataviewID

			DataMethods2.glDBUpdate(oClientInfo, "tdCustomReports", sSQL, "ReportID=" & lID)
		End If

		Return True
	End Function


End Class
