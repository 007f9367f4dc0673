Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Zip

''' <summary>
''' Builds a data export for tax audits in three steps that share one GDPdUExportParams object and
''' must run in order. bPrepareFiles writes into a temp folder an index.xml that describes each
''' configured export table, plus one semicolon-delimited CSV file per table. bCreateArchiv zips
''' those files into memory. bWriteToDatabase stores the archive as a row in tdGDPdUExport, but only
''' when lZIPSize is above zero. goGetTableDefinition, goGetColumnDefinition and goGetColumnNode
''' build each table's XML node and also collect the SELECT column list used to fetch that table's
''' CSV rows.
''' </summary>
Public Class GDPdUExport

#Region "Public Types and Enums"
	''' <summary>
	''' Carries inputs and results between the export steps. sPathTEMP and sDTDPath are joined
	''' directly with file names, so they must end with a path separator.
	''' </summary>
	Public Class GDPdUExportParams
		Public sPathTEMP As String
		Public sDTDPath As String
		Public sDTDPath_HTTP As String
		Public sDTDFileName As String = "gdpdu-01-08-2002.dtd"
		Public sZIPName As String
		Public abZIPBytes() As Byte
		Public lZIPSize As Integer

		Public sExportName As String
		Public sExportVersion As String

		Public sPeriodFrom As String
		Public sPeriodTo As String
		''' <summary>
		''' Comma-separated period IDs, inserted verbatim into the IN ( ... ) clause of every
		''' configured period column.
		''' </summary>
		Public sPeriodIDList As String
		Public dtPeriodFromDate As Date
		Public dtPeriodToDate As Date
		''' <summary>
		''' Inserted verbatim into an SQL IN list of export group IDs.
		''' </summary>
		Public sExportGroups As String = "-1"
		''' <summary>
		''' A value of -1 turns off every division filter, because the filters are only added when
		''' this is above -1.
		''' </summary>
		Public lDevisionNr As Integer = -1
	End Class

	''' <summary>
	''' bHasColumns is set by goGetColumnDefinition when the table has at least one enabled column;
	''' a table without one gets neither an index entry nor a CSV file.
	''' </summary>
	Private Class GDPdUTableNodeParams
		Public lExportTableID As Integer
		Public sName As String
		Public sDescription As String
		Public sTable As String
		Public sURL As String
		Public bHasColumns As Boolean
		Public sValidityFrom As String
		Public sValidityTo As String
		Public sDBIndexColumn As String
	End Class

	Private Class GDPdUColumnNodeParams
		Public sName As String
		Public sDescription As String
		Public wfDataType As DataTypeFunctions.wfEnumDataTypes
		Public lMaxLength As Integer
	End Class
#End Region

#Region "Public Functions"
	''' <summary>
	''' Returns True when it finishes; configuration problems are raised as exceptions instead of
	''' returning False.
	''' </summary>
	Public Shared Function bPrepareFiles(ByVal oClientInfo As Sys.Data.ClientInfo, ByRef oParam As GDPdUExportParams) As Boolean

		Dim sXML As String
		Dim rs As Recordset
		Dim oRootNode As XmlNode
		Dim oTableNode As XmlNode
		Dim oIndexDoc As New XmlDocument
		Dim oTableDoc As XmlDocument
		Dim oTabParams As New GDPdUTableNodeParams
		Dim oColParams As New GDPdUColumnNodeParams

		Dim sTableColumns As String
		Dim sCompanyAddress As String
		Dim sCompanyName As String
		Dim sFilter As String
		Dim sTable As String
		Dim sAlias As String

		Dim rsData As Recordset
		Dim sRecord As String
		Dim lCnt As Integer
		Dim bFldEnclose() As Boolean
		Dim sbData As System.Text.StringBuilder
		Dim fld As Field

		' create temp-folder
		System.IO.Directory.CreateDirectory(oParam.sPathTEMP)

		' create index
		sCompanyName = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "(DivisionNr=0 AND FiscalYear=0) AND PropertyName='DatabaseDesc'")
		' The location is built as "Street, PostalCode City", e.g. "Main St 1, 12345 Town".
		sCompanyAddress = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "(DivisionNr=0 AND FiscalYear=0) AND PropertyName='Street'")
		sCompanyAddress &= ", " & DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "(DivisionNr=0 AND FiscalYear=0) AND PropertyName='PostalCode'")
		sCompanyAddress &= " " & DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "(DivisionNr=0 AND FiscalYear=0) AND PropertyName='City'")

		' build indexfile as xml-string
		sXML = "<?xml version=""1.0"" encoding=""UTF-8""?>" & _
		"<DataSet>" & _
		"<Version>" & oParam.sExportVersion & "</Version>" & _
		"<DataSupplier>" & _
		"<Name>" & XmlFunctions.gsXMLEncode(sCompanyName) & "</Name>" & _
		"<Location>" & XmlFunctions.gsXMLEncode(sCompanyAddress) & "</Location>" & _
		"<Comment>" & Dictionary.gsTranslate(oClientInfo, "Datenträgerüberlassung nach GDPdU") & "</Comment>" & _
		"</DataSupplier>" & _
		"<Media>" & _
		"<Name>Medium 1 von 1</Name>" & _
		"</Media>" & _
		"</DataSet>"

		' create xml-document
		With oIndexDoc
			' The doctype inserted next points at sDTDPath_HTTP plus the DTD name; that prefix is
			' stripped again when index.xml is written.
			.loadXML(sXML)
			' set xml document type
			.InsertAfter( _
			.createDocumentType("DataSet", vbNullString, oParam.sDTDPath_HTTP & oParam.sDTDFileName, vbNullString), _
			.ChildNodes(0))

			' get tables to export
			oRootNode = .documentElement.childNodes(2)

			' Table nodes go under Media, the third child of DataSet (Version, DataSupplier,
			' Media), which the root node reference selects.
			rs = DataMethods.grsGetDBRecordset(oClientInfo, _
				"GDPdUExportTableID, ExportName, ExportDesc, DBTableName, DBTableIndexColumn, ExportFileName, PeriodColumn, DivisionColumn, SQLFilter", _
				"tdGDPdUExportTable", _
				"GDPdUExportGroupID IN ( " & oParam.sExportGroups & ") AND Enabled=1")

			' write table definitions
			Do Until rs.EOF
				' sRecord collects the WHERE clause for the current table and is reset for each
				' table.
				sRecord = ""
				oTabParams = New GDPdUTableNodeParams
				With oTabParams
					.lExportTableID = rs("GDPdUExportTableID").lValue
					.sName = rs("ExportName").sValue
					.sTable = rs("DBTableName").sValue
					.sDescription = rs("ExportDesc").sValue
					.sDBIndexColumn = rs("DBTableIndexColumn").sValue

					.sURL = rs("ExportFileName").sValue
					' The dd.MM.yyyy form matches the Format element DD.MM.YYYY that
					' goGetTableDefinition writes.
					.sValidityFrom = Format(oParam.dtPeriodFromDate, "dd.MM.yyyy")
					.sValidityTo = Format(oParam.dtPeriodToDate, "dd.MM.yyyy")

					' add file extension
					If Not .sURL.EndsWith(".csv") Then .sURL &= ".csv"

					' Name, table and description are required; a missing one aborts the whole
					' export.
					If .sName = "" Then Throw New Exception("Konfiguration fehlerhaft: EntityName / ExportTableID=" & .lExportTableID.ToString())
					If .sTable = "" Then Throw New Exception("Konfiguration fehlerhaft: tsEntities.DBTableName / ExportTableID=" & .lExportTableID.ToString())
					If .sDescription = "" Then Throw New Exception("Konfiguration fehlerhaft: tsEntities.ItemDescription / ExportTableID=" & .lExportTableID.ToString())
				End With

				' get table definition
				oTableDoc = New XmlDocument
				sTableColumns = ""
				' Any error while building the definition, for example a configured column that is
				' not in the table, is rethrown as a configuration error naming the export table
				' ID.
				Try
					goGetTableDefinition(oClientInfo, oTabParams, oTableDoc, sTableColumns)
				Catch ex As Exception
					Throw New Exception("Konfiguration fehlerhaft / ExportTableID=" & oTabParams.lExportTableID.ToString())
				End Try

				' Tables with no enabled columns are skipped entirely.
				If oTabParams.bHasColumns Then
					' link columns to table node
					oRootNode.appendChild(.ImportNode(oTableDoc.documentElement, True))

					' write data file, index doc must not be changed from here in (importnode+xlink)

					' getting table relations
					rsData = DataMethods.grsGetDBRecordset(oClientInfo, _
						"SourceCol.Name as SourceCol, " & _
						"DestCol.Name as DestCol, " & _
						"DestTab.ExportName, " & _
						"DBTableName, " & _
						"DestTab.PeriodColumn, " & _
						"DestTab.DivisionColumn, " & _
						"DestTab.SQLFilter as DestFilter", _
						"tdGDPdUExportTableRelation Relation, tdGDPdUExportColumn SourceCol, tdGDPdUExportColumn DestCol, tdGDPdUExportTable DestTab", _
						"SourceCol.GDPdUExportTableID=" & oTabParams.lExportTableID.ToString() & " AND " & _
						"Relation.GDPdUExportColumnID_From = SourceCol.GDPdUExportColumnID AND " & _
						"Relation.GDPdUExportColumnID_To   = DestCol.GDPdUExportColumnID   AND " & _
						"DestTab.GDPdUExportTableID        = DestCol.GDPdUExportTableID ")

					' sTable starts as the base table and becomes a comma join list. Example: base
					' tdBooking, a relation AccountID to tdAccount with period column PeriodID,
					' and sPeriodIDList "3,4". This gives sTable "tdBooking, tdAccount GDPdURel1"
					' and sRecord "( ( tdBooking.AccountID=GDPdURel1.AccountID ) AND (
					' GDPdURel1.PeriodID IN ( 3,4 ) ) ) ".
					sTable = oTabParams.sTable

					Do Until rsData.EOF
						sFilter = ""
						' lCnt is not reset between tables, so alias numbers stay unique across
						' the whole run.
						lCnt += 1
						sAlias = "GDPdURel" & lCnt.ToString()

						If rsData("DestFilter").sValue <> "" Then
							sFilter = sAlias & "." & rsData("DestCol").sValue & " IN ( " & rsData("DestFilter").sValue & ") "
						End If

						If rsData("PeriodColumn").sValue <> "" Then
							If sFilter <> "" Then sFilter &= " AND "
							sFilter &= sAlias & "." & rsData("PeriodColumn").sValue & " IN ( " & oParam.sPeriodIDList & " )"
						End If

						If rsData("DivisionColumn").sValue <> "" And oParam.lDevisionNr > -1 Then
							If sFilter <> "" Then sFilter &= " AND "
							sFilter &= sAlias & "." & rsData("DivisionColumn").sValue & " = " & oParam.lDevisionNr.ToString() & ""
						End If

						' A related table that contributes no filter is not joined, so it never
						' restricts the exported rows.
						If sFilter <> "" Then
							sTable &= ", " & rsData("DBTableName").sValue & " " & sAlias
							If sRecord <> "" Then sRecord &= " AND "
							sRecord &= "( ( " & oTabParams.sTable & "." & rsData("SourceCol").sValue & "=" & sAlias & "." & rsData("DestCol").sValue & " ) AND " & _
							"( " & sFilter & " ) ) "
						End If
						rsData.MoveNext()
					Loop

					' table specified sql-filter
					If rs("SQLFilter").sValue <> "" Then
						' A table-level SQLFilter is matched against the index column, so the
						' index column must be configured.
						If oTabParams.sDBIndexColumn = "" Then Throw New Exception("Konfiguration fehlerhaft: tsEntities.DBIndexField / ExportTableID=" & oTabParams.lExportTableID.ToString())
						If sRecord <> "" Then sRecord &= " AND "
						sRecord &= rs("DBTableName").sValue & "." & oTabParams.sDBIndexColumn & " IN ( " & rs("SQLFilter").sValue & ") "
					End If

					' Period and division filters on the base table itself are added after the
					' relation filters.
					If rs("PeriodColumn").sValue <> "" Then
						If sRecord <> "" Then sRecord &= " AND "
						sRecord &= rs("DBTableName").sValue & "." & rs("PeriodColumn").sValue & " IN ( " & oParam.sPeriodIDList & ")"
					End If

					If rs("DivisionColumn").sValue <> "" And oParam.lDevisionNr > -1 Then
						If sRecord <> "" Then sRecord &= " AND "
						sRecord &= rs("DBTableName").sValue & "." & rs("DivisionColumn").sValue & " = " & oParam.lDevisionNr
					End If

					' sTableColumns lists only columns qualified with the base table, so columns
					' of joined aliases never appear in the CSV.
					rsData = DataMethods.grsGetDBRecordset(oClientInfo, sTableColumns, sTable, sRecord)

					sbData = New System.Text.StringBuilder

					' Caches, per column index from 0 to 999, whether that column's values are
					' quoted. Only a True result stays set; False is recomputed on each row and
					' gives the same answer.
					ReDim bFldEnclose(999)

					Do Until rsData.EOF
						For Each fld In rsData.Fields
							If Not bFldEnclose(fld.Index) Then
								' Dates and numbers are written bare; every other type is wrapped
								' in the double-quote encapsulator declared in the table node.
								bFldEnclose(fld.Index) = fld.Type <> DataTypeFunctions.wfEnumDataTypes.wfDateTime And _
								fld.Type <> DataTypeFunctions.wfEnumDataTypes.wfDate And _
								fld.Type <> DataTypeFunctions.wfEnumDataTypes.wfInteger And _
								fld.Type <> DataTypeFunctions.wfEnumDataTypes.wfDouble
							End If
							If bFldEnclose(fld.Index) Then
								' Embedded double quotes become single quotes so they cannot end
								' the value early. Every value, including the last one in a row,
								' is followed by ";".
								sbData.Append("""" & fld.sValue.Replace(Chr(34), "'") & """;")
							Else
								sbData.Append(fld.sValue & ";")
							End If
						Next
						sbData.Append(StringFunctions.vbCrLf())
						rsData.MoveNext()
					Loop
					' The file name is the table's URL, so the CSV file matches its index entry.
					System.IO.File.WriteAllText(oParam.sPathTEMP & oTabParams.sURL, sbData.ToString())
				End If
				rs.MoveNext()
			Loop
		End With

		' copy dtd-file
		If Not System.IO.File.Exists(oParam.sPathTEMP & oParam.sDTDFileName) Then _
			System.IO.File.Copy(oParam.sDTDPath & oParam.sDTDFileName, oParam.sPathTEMP & oParam.sDTDFileName)

		' create index.xml, remove http-path of the dtd in document
		If System.IO.File.Exists(oParam.sPathTEMP & "index.xml") Then System.IO.File.Delete(oParam.sPathTEMP & "index.xml")

		' Removing the HTTP prefix leaves a relative reference to the DTD copied next to
		' index.xml.
		System.IO.File.WriteAllText(oParam.sPathTEMP & "index.xml", _
		StringFunctions.Replace(oIndexDoc.innerXml_Original, oParam.sDTDPath_HTTP, "", True))

		bPrepareFiles = True
	End Function

	''' <summary>
	''' Zips the dtd, txt, csv and xml files in the temp folder. On success it loads the archive
	''' into abZIPBytes and deletes the temp folder, ignoring any failure. On failure it leaves an
	''' empty array and size 0, so bWriteToDatabase writes nothing.
	''' </summary>
	Private Shared Function bCreateArchiv(ByVal oClientInfo As Sys.Data.ClientInfo, ByRef oParam As GDPdUExportParams) As Boolean
		' zip-filelist and store archiv name
		If ZipFunctions.gbCreateZip(oClientInfo, "", oParam.sPathTEMP, ".*\.(dtd|txt|csv|xml)$", oParam.sZIPName) Then
			oParam.abZIPBytes = System.IO.File.ReadAllBytes(oParam.sPathTEMP & oParam.sZIPName)
			oParam.lZIPSize = oParam.abZIPBytes.Length

			Try
				System.IO.Directory.Delete(oParam.sPathTEMP, True)
			Catch ex As Exception
			End Try

			bCreateArchiv = True
		Else
			' ReDim to -1 gives a zero-length array rather than Nothing, so Length reads 0.
			ReDim oParam.abZIPBytes(-1)
			oParam.lZIPSize = 0
		End If
	End Function

	''' <summary>
	''' Inserts the metadata row under a new record ID, then stores the archive bytes in ExportFile
	''' with a separate binary update keyed on that ID. Returns False and writes nothing when there
	''' is no archive.
	''' </summary>
	Private Shared Function bWriteToDatabase(ByVal oClientInfo As Sys.Data.ClientInfo, ByRef oParam As GDPdUExportParams) As Boolean

		If oParam.lZIPSize > 0 Then
			Dim lID As Integer
			lID = RecordID.glGetNextRecordID(oClientInfo, "tdGDPdUExport")

			DataMethods2.glDBExecute(oClientInfo, "insert into tdGDPdUExport ( GDPdUExportID, Name, Version, DivisionNr, PeriodFrom, PeriodTo,  ExportFileName, ExportFileSize, CreationUser ) values (" & _
			lID.ToString() & ", " & _
			DataTools.gsStr2Sql(oParam.sExportName) & ", " & _
			DataTools.gsStr2Sql(oParam.sExportVersion) & ", " & _
			oParam.lDevisionNr.ToString() & ", " & _
			DataTools.gsStr2Sql(oParam.sPeriodFrom) & ", " & _
			DataTools.gsStr2Sql(oParam.sPeriodTo) & ", " & _
			DataTools.gsStr2Sql(oParam.sZIPName) & ", " & _
			oParam.abZIPBytes.Length.ToString() & ", " & _
			DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & ")")

			DataMethods2.gbUpdateBinary( _
			oClientInfo, _
			"tdGDPdUExport", _
			"ExportFile", oParam.abZIPBytes, _
			"GDPdUExportID=" & lID.ToString())

			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' The Table node declares the same format bPrepareFiles writes: comma decimal symbol, no digit
	''' grouping, ";" delimiter and double-quote encapsulator. Column definitions then fill in
	''' bHasColumns and sTableColumns.
	''' </summary>
	Private Shared Sub goGetTableDefinition(ByVal oClientInfo As Sys.Data.ClientInfo, _
		ByRef oTParam As GDPdUTableNodeParams, ByRef oXmlDoc As XmlDocument, ByRef sTableColumns As String)

		With oTParam
			oXmlDoc.loadXML( _
			"<Table>" & _
			"<URL>" & .sURL & "</URL>" & _
			"<Name>" & XmlFunctions.gsXMLEncode(.sName) & "</Name>" & _
			"<Description>" & XmlFunctions.gsXMLEncode(.sDescription) & "</Description>" & _
			"<Validity><Range><From>" & .sValidityFrom & "</From><To>" & .sValidityTo & "</To></Range><Format>DD.MM.YYYY</Format></Validity>" & _
			"<UTF8/>" & _
			"<DecimalSymbol>,</DecimalSymbol>" & _
			"<DigitGroupingSymbol></DigitGroupingSymbol>" & _
			"<VariableLength>" & _
			"<ColumnDelimiter>;</ColumnDelimiter>" & _
			"<TextEncapsulator>""</TextEncapsulator>" & _
			"</VariableLength>" & _
			"</Table>")
		End With
		goGetColumnDefinition(oClientInfo, oTParam, oXmlDoc, sTableColumns)
	End Sub
	Private Shared Sub goGetColumnDefinition(ByVal oClientInfo As Sys.Data.ClientInfo, _
		ByRef oTabParam As GDPdUTableNodeParams, ByRef oXmlDoc As XmlDocument, ByRef sTableColumns As String)

		Dim ColDefParams As New GDPdUColumnNodeParams
		Dim rs As Recordset
		Dim rsRel As Recordset
		Dim sNewColumns As String
		Dim oColsNode As XmlNode
		Dim oNewNode As XmlNode
		Dim sPrimKeyFields As String

		rs = DataMethods.grsGetDBRecordset(oClientInfo, _
			"Name, NameExport", _
			"tdGDPdUExportColumn", _
			"GDPdUExportTableID=" & oTabParam.lExportTableID.ToString() & " AND Enabled=1")

		' get primary keys to mark it (variableprimkey)
		sPrimKeyFields = DataTools.gsGetPrimaryKeyFields(oClientInfo, oTabParam.sTable)
		' Column, primary key and foreign key nodes are appended inside VariableLength, after the
		' delimiter elements.
		oColsNode = oXmlDoc.selectSingleNode("//VariableLength")

		Do Until rs.EOF
			oTabParam.bHasColumns = True

			' Whole-word match against the primary key list, e.g. "ID" matches "ID, Nr" but not
			' "AccountID".
			If System.Text.RegularExpressions.Regex.IsMatch(sPrimKeyFields, "(^|\W)" & System.Text.RegularExpressions.Regex.Escape(rs("Name").sValue) & "(\W|$)") Then
				oNewNode = oXmlDoc.createElement("VariablePrimaryKey")
			Else
				oNewNode = oXmlDoc.createElement("VariableColumn")
			End If

			' The data type comes from a one-row query on the real table, run once per column, so
			' each configured column must exist there.
			With DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 " & rs("Name").sValue, oTabParam.sTable)
				' The export name falls back to the database column name.
				If rs("NameExport").sValue <> "" Then
					ColDefParams.sName = rs("NameExport").sValue
				Else
					ColDefParams.sName = rs("Name").sValue
				End If
				' ColDefParams is reused for every column and its sDescription is never set, so
				' each Description element is empty.
				ColDefParams.wfDataType = .Item(0).Type
			End With

			goGetColumnNode(oXmlDoc, oNewNode, ColDefParams)
			oColsNode.appendChild(oNewNode)

			If sTableColumns <> "" Then sTableColumns &= ", "
			' The SELECT column order follows the node order, so CSV columns line up with the
			' index definitions.
			sTableColumns = sTableColumns & oTabParam.sTable & "." & rs("Name").sValue

			rs.MoveNext()
		Loop

		' get table relations
		rsRel = DataMethods.grsGetDBRecordset(oClientInfo, _
			"SourceCol.Name, " & _
			"DestTab.ExportName, " & _
			"DestTab.PeriodColumn, " & _
			"DestTab.DivisionColumn, " & _
			"DestTab.SQLFilter", _
			"tdGDPdUExportTableRelation Relation, tdGDPdUExportColumn SourceCol, tdGDPdUExportColumn DestCol, tdGDPdUExportTable DestTab", _
			"SourceCol.GDPdUExportTableID=" & oTabParam.lExportTableID.ToString() & " AND " & _
			"Relation.GDPdUExportColumnID_From = SourceCol.GDPdUExportColumnID AND " & _
			"Relation.GDPdUExportColumnID_To   = DestCol.GDPdUExportColumnID   AND " & _
			"DestTab.GDPdUExportTableID        = DestCol.GDPdUExportTableID ")

		' Each relation becomes a ForeignKey holding the source column name and the referenced
		' table's ExportName, placed after all column nodes.
		Do Until rsRel.EOF

			oNewNode = oXmlDoc.createElement("ForeignKey")
			oColsNode.appendChild(oNewNode)

			oNewNode = oXmlDoc.createElement("Name")
			oNewNode.text = rsRel(0).sValue
			' lastChild is the ForeignKey node appended just above.
			oColsNode.lastChild.appendChild(oNewNode)

			oNewNode = oXmlDoc.createElement("References")
			oNewNode.text = rsRel(1).sValue
			oColsNode.lastChild.appendChild(oNewNode)

			rsRel.MoveNext()
		Loop

	End Sub

	''' <summary>
	''' Maps integer and double to Numeric, date and datetime to Date, and everything else to
	''' AlphaNumeric, the same split that decides quoting in bPrepareFiles.
	''' </summary>
	Private Shared Sub goGetColumnNode(ByRef oXmlDoc As XmlDocument, _
		ByRef oNode As XmlNode, ByVal oColParam As GDPdUColumnNodeParams)

		Dim oAppend As XmlNode
		Dim sType As String
		Dim sValues As String = ""

		Select Case oColParam.wfDataType
			Case DataTypeFunctions.wfEnumDataTypes.wfInteger, DataTypeFunctions.wfEnumDataTypes.wfDouble
				sType = "Numeric"
			Case DataTypeFunctions.wfEnumDataTypes.wfDate, DataTypeFunctions.wfEnumDataTypes.wfDateTime
				sType = "Date"
			Case Else : sType = "AlphaNumeric"
		End Select

		oAppend = oXmlDoc.createElement("Name")
		oAppend.text = oColParam.sName
		oNode.appendChild(oAppend)

		oAppend = oXmlDoc.createElement("Description")
		oAppend.text = oColParam.sDescription
		oNode.appendChild(oAppend)

		oAppend = oXmlDoc.createElement(sType)
		oNode.appendChild(oAppend)
	End Sub
#End Region

End Class
