Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.PrintServices

    ''' <summary>
    ''' Sections of print forms: tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc, DesignType) with
    ''' their grid of cells in tdPrintFormsMemberContent (Row, Col, Content, ActionID, ActionText, Align,
    ''' Params, CustomFieldParams); tdPrintFormsSettings places them on forms.
    ''' </summary>
    Public Class Section

        Private Const meDS As Integer = PublicEnums.wfEnumDataSources.wfDataSourceDB
        Private Shared ReadOnly masCellFields As String() = {"Row", "Col", "Content", "ActionID", "ActionText", "Align", "Params", "CustomFieldParams"}
        ''' <summary>Params of a new cell: width and height for print forms (design type 0/1), empty else.</summary>
        Private Const msDefParamsPrint As String = "ColWidth:100;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;"
        Private Const msDefParamsElse As String = "ColWidth:;RowHeight:;"

        ''' <summary>The next free section ID.</summary>
        Public Shared Function glGetNextSectionID(ByVal oClientInfo As ClientInfo, Optional ByVal lDesignType As Integer = 0) As Integer
            Return RecordID.glGetNextRecordID(oClientInfo, "tdPrintFormMembers")
        End Function

        ''' <summary>A new section of type sMemberTypeID with one empty cell; its MemberID.</summary>
        Public Shared Function glCreateNewSection(ByVal oClientInfo As ClientInfo, ByVal sMemberName As String, ByVal sMemberTypeID As String) As Integer
            Dim lMemberID As Integer = glGetNextSectionID(oClientInfo)
            Dim lDesignType As Integer = Sys.Tools.DataTypeFunctions.glCInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT DesignType FROM tdPrintFormsMemberTypes WHERE MemberTypeID=@p0", meDS, 0, Sys.Tools.DataTypeFunctions.glCInt(sMemberTypeID)))
            DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintFormMembers(MemberID,MemberTypeID,MemberDesc,DesignType) VALUES (@p0,@p1,@p2,@p3)",
                                      meDS, lMemberID, Sys.Tools.DataTypeFunctions.glCInt(sMemberTypeID), sMemberName, lDesignType)
            gbCheckSectionContent(oClientInfo, CStr(lMemberID), CStr(lDesignType))
            Return lMemberID
        End Function

        ''' <summary>Gives a section without cells its first cell (row 1, column 1). True when the section has cells.</summary>
        Public Shared Function gbCheckSectionContent(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, ByVal sDesignType As String) As Boolean
            Dim lMemberID As Integer = Sys.Tools.DataTypeFunctions.glCInt(sMemberID)
            If Sys.Tools.DataTypeFunctions.glCInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT COUNT(*) FROM tdPrintFormsMemberContent WHERE MemberID=@p0", meDS, 0, lMemberID)) > 0 Then Return True
            Dim sParams As String = If(sDesignType = "0" OrElse sDesignType = "1", msDefParamsPrint, msDefParamsElse)
            Return DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintFormsMemberContent(MemberID,Row,Col,Content,ActionID,ActionText,Align,Params,CustomFieldParams) VALUES (@p0,1,1,'',0,'','0;0',@p1,'')",
                                             meDS, lMemberID, sParams) > 0
        End Function

        ''' <summary>Copies a section with its cells as a new section named sName; the new MemberID, 0 if it does not exist.</summary>
        Public Shared Function glCopySection(ByVal oClientInfo As ClientInfo, ByVal lMemberID As Integer, ByVal sName As String) As Integer
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM tdPrintFormMembers WHERE MemberID=@p0", meDS, lMemberID)
            If rs.EOF Then Return 0
            Dim lNewID As Integer = glGetNextSectionID(oClientInfo)
            DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintFormMembers(MemberID,MemberTypeID,MemberDesc,DesignType) VALUES (@p0,@p1,@p2,@p3)",
                                      meDS, lNewID, rs("MemberTypeID").lValue, sName, rs("DesignType").lValue)
            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM tdPrintFormsMemberContent WHERE MemberID=@p0", meDS, lMemberID)
            Do While Not rs.EOF
                mInsertCell(oClientInfo, lNewID, Function(sField) rs(sField).Value)
                rs.MoveNext()
            Loop
            Return lNewID
        End Function

        ''' <summary>
        ''' Saves a section's settings from the posted dialog: MemberDesc of the section, Sequence and
        ''' PageDisplayParams of its place on form sFormID (each element present is written).
        ''' </summary>
        Public Shared Function gbSectionSave(ByVal oClientInfo As ClientInfo, ByVal sFormID As String, ByVal sMemberID As String, ByVal oXML As Sys.Xml.XmlDocument) As Boolean
            Dim lMemberID As Integer = Sys.Tools.DataTypeFunctions.glCInt(sMemberID)
            Dim lFormID As Integer = Sys.Tools.DataTypeFunctions.glCInt(sFormID)
            Dim oNode As Sys.Xml.XmlNode = oXML.selectSingleNode("//MemberDesc")
            If oNode IsNot Nothing Then DataParams.glParamExecute(oClientInfo, "UPDATE tdPrintFormMembers SET MemberDesc=@p1 WHERE MemberID=@p0", meDS, lMemberID, oNode.text)
            For Each sField As String In New String() {"Sequence", "PageDisplayParams"}
                oNode = oXML.selectSingleNode("//" & sField)
                If oNode IsNot Nothing Then DataParams.glParamExecute(oClientInfo, "UPDATE tdPrintFormsSettings SET " & sField & "=@p2 WHERE FormID=@p0 AND MemberID=@p1", meDS, lFormID, lMemberID, oNode.text)
            Next
            Return True
        End Function

        ''' <summary>The section with its cells as XML: &lt;Section MemberTypeID MemberDesc&gt;&lt;Cell Row Col .../&gt;...&lt;/Section&gt;.</summary>
        Public Shared Function gsSectionExport(ByVal oClientInfo As ClientInfo, ByVal lMemberID As Integer) As String
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM tdPrintFormMembers WHERE MemberID=@p0", meDS, lMemberID)
            If rs.EOF Then Return ""
            Dim oDoc As New Global.System.Xml.XmlDocument
            Dim oRoot As Global.System.Xml.XmlElement = oDoc.CreateElement("Section")
            oDoc.AppendChild(oRoot)
            oRoot.SetAttribute("MemberTypeID", rs("MemberTypeID").sValue)
            oRoot.SetAttribute("MemberDesc", rs("MemberDesc").sValue)
            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM tdPrintFormsMemberContent WHERE MemberID=@p0 ORDER BY Row, Col", meDS, lMemberID)
            Do While Not rs.EOF
                Dim oCell As Global.System.Xml.XmlElement = oDoc.CreateElement("Cell")
                For Each sField As String In masCellFields
                    oCell.SetAttribute(sField, rs(sField).sValue)
                Next
                oRoot.AppendChild(oCell)
                rs.MoveNext()
            Loop
            Return oDoc.OuterXml
        End Function

        ''' <summary>The section as on form sFormID: the export of gsSectionExport with Sequence and PageDisplayParams of its place.</summary>
        Public Shared Function gsGetSectionXML(ByVal oClientInfo As ClientInfo, ByVal sFormID As String, ByVal sMemberID As String) As String
            Dim sXml As String = gsSectionExport(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(sMemberID))
            If sXml = "" Then Return ""
            Dim oDoc As New Global.System.Xml.XmlDocument
            oDoc.LoadXml(sXml)
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT Sequence, PageDisplayParams FROM tdPrintFormsSettings WHERE FormID=@p0 AND MemberID=@p1", meDS, Sys.Tools.DataTypeFunctions.glCInt(sFormID), Sys.Tools.DataTypeFunctions.glCInt(sMemberID))
            If Not rs.EOF Then
                oDoc.DocumentElement.SetAttribute("Sequence", rs("Sequence").sValue)
                oDoc.DocumentElement.SetAttribute("PageDisplayParams", rs("PageDisplayParams").sValue)
            End If
            Return oDoc.OuterXml
        End Function

        ''' <summary>Replaces the cells of section sMemberID by the cells of an exported section (gsSectionExport).</summary>
        Public Shared Function gbSectionImport(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, ByVal oXML As Sys.Xml.XmlDocument) As Boolean
            Dim lMemberID As Integer = Sys.Tools.DataTypeFunctions.glCInt(sMemberID)
            Dim oRoot As Global.System.Xml.XmlElement = oXML.oInnerDocument.DocumentElement
            If oRoot Is Nothing OrElse oRoot.Name <> "Section" Then Return False
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tdPrintFormsMemberContent WHERE MemberID=@p0", meDS, lMemberID)
            For Each oCell As Global.System.Xml.XmlElement In oRoot.SelectNodes("Cell")
                mInsertCell(oClientInfo, lMemberID, Function(sField) oCell.GetAttribute(sField))
            Next
            Return True
        End Function

        ''' <summary>The sum of a span expression such as "20+30" (parts that are no numbers count 0), as text.</summary>
        Public Shared Function gsGetSpanSumString(ByVal sSpanString As String) As String
            Return gdGetSpanSumValue(sSpanString).ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The sum of a span expression such as "20+30+12.5" (decimal point or comma).</summary>
        Public Shared Function gdGetSpanSumValue(ByVal sSpanString As String) As Decimal
            Dim dSum As Decimal = 0
            Dim dValue As Decimal
            For Each sPart As String In If(sSpanString, "").Split("+"c)
                If Decimal.TryParse(sPart.Trim().Replace(",", "."), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, dValue) Then dSum += dValue
            Next
            Return dSum
        End Function

        Friend Shared Sub mInsertCell(ByVal oClientInfo As ClientInfo, ByVal lMemberID As Integer, ByVal fnValue As Func(Of String, Object))
            DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintFormsMemberContent(MemberID,Row,Col,Content,ActionID,ActionText,Align,Params,CustomFieldParams) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8)",
                                      meDS, lMemberID, Sys.Tools.DataTypeFunctions.glCInt(fnValue("Row")), Sys.Tools.DataTypeFunctions.glCInt(fnValue("Col")),
                                      Sys.Tools.DataTypeFunctions.gsCStr(fnValue("Content")), Sys.Tools.DataTypeFunctions.glCInt(fnValue("ActionID")),
                                      Sys.Tools.DataTypeFunctions.gsCStr(fnValue("ActionText")), Sys.Tools.DataTypeFunctions.gsCStr(fnValue("Align")),
                                      Sys.Tools.DataTypeFunctions.gsCStr(fnValue("Params")), Sys.Tools.DataTypeFunctions.gsCStr(fnValue("CustomFieldParams")))
        End Sub

    End Class

End Namespace
