Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.PrintServices

    ''' <summary>Print forms (tdPrintForms with their sections in tdPrintFormMembers and tdPrintFormsSettings).</summary>
    Public Class Form

        ''' <summary>Imports a form from an exported form file.</summary>
        Public Shared Function gbFormImport(ByVal oClientInfo As ClientInfo, ByVal sFilePath As String, ByRef lFormID As Integer,
                                            Optional ByVal bOverride As Boolean = False, Optional ByVal sFormDesc As String = "",
                                            Optional ByVal sDesignType As String = "") As Boolean
            ' Loading goes through the file's local path, and a parse failure is logged with the
            ' parser's reason and returns False before any table is touched.
            Dim oXml As New Sys.Xml.XmlDocument
            If Not oXml.load(Sys.FileObjects.FileSystem.gsLocalPath(sFilePath)) Then
                oClientInfo.LogSysEvent("gbFormImport: " & oXml.parseError.reason)
                Return False
            End If
            ' The parsed document goes to the XmlDocument overload, which may set lFormID through
            ' its ByRef parameter.
            Return gbFormImport(oClientInfo, oXml, lFormID, bOverride, sFormDesc, sDesignType)
        End Function

        ''' <summary>
        ''' Imports a form (&lt;Form FormDesc PageSize Margins Params PageDisplayParams DesignType&gt;
        ''' &lt;Member MemberTypeID MemberDesc DesignType Sequence PageDisplayParams&gt;&lt;Cell .../&gt;...&lt;/Member&gt;...
        ''' &lt;/Form&gt;) as form lFormID, each member a new section with its cells.
        ''' An existing form is only overwritten with bOverride; 0 or an unknown ID makes a new form
        ''' and hands its ID back.
        ''' </summary>
        Public Shared Function gbFormImport(ByVal oClientInfo As ClientInfo, ByVal oXml As Sys.Xml.XmlDocument, ByRef lFormID As Integer,
                                            Optional ByVal bOverride As Boolean = False, Optional ByVal sFormDesc As String = "",
                                            Optional ByVal sDesignType As String = "") As Boolean
            ' Every statement in this import goes to the database data source.
            Dim eDS As wfEnumDataSources = wfEnumDataSources.wfDataSourceDB
            Dim oRoot As Global.System.Xml.XmlElement = oXml.oInnerDocument.DocumentElement
            ' A missing root or one not named Form returns False before any write, so lFormID
            ' keeps the caller's value.
            If oRoot Is Nothing OrElse oRoot.Name <> "Form" Then Return False
            ' A non-empty sFormDesc passed by the caller takes precedence over the file's FormDesc
            ' attribute.
            If sFormDesc = "" Then sFormDesc = oRoot.GetAttribute("FormDesc")
            Dim lDesignType As Integer
            ' A parseable sDesignType wins; otherwise the root's DesignType attribute is tried,
            ' and if neither parses lDesignType stays 0. For example, sDesignType "" with
            ' DesignType="2" gives 2, and sDesignType "x" with no attribute gives 0.
            If Not Integer.TryParse(sDesignType, lDesignType) Then Integer.TryParse(oRoot.GetAttribute("DesignType"), lDesignType)

            ' AndAlso skips the count query when lFormID is 0, so 0 always leads to a new form; a
            ' nonzero ID with no row also counts as not existing.
            Dim bExists As Boolean = lFormID <> 0 AndAlso CInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT COUNT(*) FROM tdPrintForms WHERE FormID=@p0", eDS, 0, lFormID)) > 0
            ' An existing form without bOverride is left completely unchanged and the call returns
            ' False.
            If bExists AndAlso Not bOverride Then Return False
            If bExists Then
                ' Overwriting removes only this form's placements; the section rows in
                ' tdPrintFormMembers and their cells stay where they are, because every imported
                ' member becomes a new section below.
                DataParams.glParamExecute(oClientInfo, "DELETE FROM tdPrintFormsSettings WHERE FormID=@p0", eDS, lFormID)
                DataParams.glParamExecute(oClientInfo, "UPDATE tdPrintForms SET FormDesc=@p1, PageSize=@p2, Margins=@p3, Params=@p4, PageDisplayParams=@p5, DesignType=@p6 WHERE FormID=@p0",
                                          eDS, lFormID, sFormDesc, oRoot.GetAttribute("PageSize"), oRoot.GetAttribute("Margins"), oRoot.GetAttribute("Params"),
                                          oRoot.GetAttribute("PageDisplayParams"), lDesignType)
            Else
                ' The new ID replaces whatever the caller passed, including an unknown nonzero ID,
                ' and reaches the caller through the ByRef parameter.
                lFormID = RecordID.glGetNextRecordID(oClientInfo, "tdPrintForms")
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintForms(FormID,FormDesc,PageSize,Margins,Params,PageDisplayParams,DesignType) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6)",
                                          eDS, lFormID, sFormDesc, oRoot.GetAttribute("PageSize"), oRoot.GetAttribute("Margins"), oRoot.GetAttribute("Params"),
                                          oRoot.GetAttribute("PageDisplayParams"), lDesignType)
            End If
            ' Placements are numbered 1, 2, 3… in document order, and any Sequence attribute on
            ' Member is not read. Exported sequences 10, 20, 30 therefore come back as 1, 2, 3,
            ' with their relative order kept.
            Dim lSequence As Integer = 0
            For Each oMember As Global.System.Xml.XmlElement In oRoot.SelectNodes("Member")
                lSequence += 1
                ' Each Member gets a fresh MemberID, so importing the same file twice creates two
                ' independent sets of sections.
                Dim lMemberID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdPrintFormMembers")
                Dim lMemberTypeID As Integer
                ' A missing or non-numeric MemberTypeID leaves the type at 0.
                Integer.TryParse(oMember.GetAttribute("MemberTypeID"), lMemberTypeID)
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintFormMembers(MemberID,MemberTypeID,MemberDesc,DesignType) VALUES (@p0,@p1,@p2,@p3)",
                                          eDS, lMemberID, lMemberTypeID, oMember.GetAttribute("MemberDesc"), Sys.Tools.DataTypeFunctions.glCInt(oMember.GetAttribute("DesignType")))
                For Each oCell As Global.System.Xml.XmlElement In oMember.SelectNodes("Cell")
                    ' The lambda reads each cell field as an attribute of the Cell element, so
                    ' Section.mInsertCell can be shared with section import and copying.
                    ' GetAttribute yields an empty string for an absent attribute.
                    Section.mInsertCell(oClientInfo, lMemberID, Function(sField) oCell.GetAttribute(sField))
                Next
                ' The placement row tying the section to the form is written after the section's
                ' cells; its PageDisplayParams comes from the Member element.
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintFormsSettings(FormID,MemberID,Sequence,PageDisplayParams) VALUES (@p0,@p1,@p2,@p3)",
                                          eDS, lFormID, lMemberID, lSequence, oMember.GetAttribute("PageDisplayParams"))
            Next
            ' A form without any Member elements still imports and returns True.
            Return True
        End Function

        ''' <summary>
        ''' The defaults below are written verbatim by gnCreateNewForm into PageSize, Margins and
        ''' Params.
        ''' </summary>
        Friend Const gsDefaultPageSize As String = "0;21;29.7"
        Friend Const gsDefaultMargins As String = "2;1;1;1;cm"
        Friend Const gsDefaultParams As String = "AutoPB:-1;DefaultFontHeight:9;PosDocHeight:;PBFactor:1;FontFamily:;Debug:0;DocID:;DocWidth:;DocPrint:0;"

        ''' <summary>A new empty form (A4, standard margins and parameters) of design type sDesignType; its FormID.</summary>
        Public Shared Function gnCreateNewForm(ByVal oClientInfo As ClientInfo, ByVal sFormName As String, Optional ByVal sDesignType As String = "0") As Integer
            ' A new form gets no sections, and PageDisplayParams is stored as an empty string.
            Dim lFormID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdPrintForms")
            DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintForms(FormID,FormDesc,PageSize,Margins,Params,PageDisplayParams,DesignType) VALUES (@p0,@p1,@p2,@p3,@p4,'',@p5)",
                                      wfEnumDataSources.wfDataSourceDB, lFormID, sFormName, gsDefaultPageSize, gsDefaultMargins, gsDefaultParams, Sys.Tools.DataTypeFunctions.glCInt(sDesignType))
            Return lFormID
        End Function

        ''' <summary>
        ''' Saves the form's properties from the posted dialog (elements FormDesc, PageSize, Margins,
        ''' Params, PageDisplayParams, DesignType; each one present is written).
        ''' </summary>
        Public Shared Function gbFormSave(ByVal oClientInfo As ClientInfo, ByVal sFormID As String, ByVal oXML As Sys.Xml.XmlDocument) As Boolean
            Dim lFormID As Integer = Sys.Tools.DataTypeFunctions.glCInt(sFormID)
            Dim bSaved As Boolean = False
            For Each sField As String In New String() {"FormDesc", "PageSize", "Margins", "Params", "PageDisplayParams", "DesignType"}
                ' The XPath "//" picks the first element with that name anywhere in the posted
                ' document.
                Dim oNode As Sys.Xml.XmlNode = oXML.selectSingleNode("//" & sField)
                If oNode IsNot Nothing Then
                    ' Only names from the fixed array are put into the SQL text, while the posted
                    ' value is bound as a parameter. Each present element is written by a separate
                    ' UPDATE.
                    DataParams.glParamExecute(oClientInfo, "UPDATE tdPrintForms SET " & sField & "=@p1 WHERE FormID=@p0", wfEnumDataSources.wfDataSourceDB, lFormID, oNode.text)
                    bSaved = True
                End If
            Next
            ' The result is False only when none of the six elements was posted. It does not show
            ' whether FormID matched a row.
            Return bSaved
        End Function

        ''' <summary>
        ''' Copies form lFormID as a new form named sFormName; its sections are copied too (bCopySections)
        ''' or shared with the original. The new FormID, 0 if the form does not exist.
        ''' </summary>
        Public Shared Function glCopyForm(ByVal oClientInfo As ClientInfo, ByVal lFormID As Integer, ByVal sFormName As String, Optional ByVal bCopySections As Boolean = False) As Integer
            Dim eDS As wfEnumDataSources = wfEnumDataSources.wfDataSourceDB
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM tdPrintForms WHERE FormID=@p0", eDS, lFormID)
            ' A missing source form returns 0 before anything is inserted.
            If rs.EOF Then Return 0
            Dim lNewFormID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdPrintForms")
            ' Every form column is copied except FormDesc, which takes sFormName.
            DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintForms(FormID,FormDesc,PageSize,Margins,Params,PageDisplayParams,DesignType) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6)",
                                      eDS, lNewFormID, sFormName, rs("PageSize").sValue, rs("Margins").sValue, rs("Params").sValue, rs("PageDisplayParams").sValue, rs("DesignType").lValue)
            ' The recordset variable is reused for the source form's placements, read in Sequence
            ' order.
            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM tdPrintFormsSettings WHERE FormID=@p0 ORDER BY Sequence", eDS, lFormID)
            Do While Not rs.EOF
                Dim lMemberID As Integer = rs("MemberID").lValue
                ' Without bCopySections the new placements point to the same MemberIDs, so editing
                ' one of those sections changes both forms. With it, each section is duplicated
                ' under its existing MemberDesc.
                If bCopySections Then
                    lMemberID = Section.glCopySection(oClientInfo, lMemberID, Sys.Tools.DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT MemberDesc FROM tdPrintFormMembers WHERE MemberID=@p0", eDS, "", lMemberID)))
                End If
                ' Sequence values are copied unchanged, so gaps such as 10, 20 remain, unlike on
                ' import.
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintFormsSettings(FormID,MemberID,Sequence,PageDisplayParams) VALUES (@p0,@p1,@p2,@p3)",
                                          eDS, lNewFormID, lMemberID, rs("Sequence").lValue, rs("PageDisplayParams").sValue)
                rs.MoveNext()
            Loop
            Return lNewFormID
        End Function

        ''' <summary>The form as XML in the form gbFormImport reads (&lt;Form ...&gt;&lt;Member ...&gt;&lt;Cell .../&gt;&lt;/Member&gt;&lt;/Form&gt;); "" if it does not exist.</summary>
        Public Shared Function gsFormExport(ByVal oClientInfo As ClientInfo, ByVal lFormID As Integer) As String
            Dim eDS As wfEnumDataSources = wfEnumDataSources.wfDataSourceDB
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM tdPrintForms WHERE FormID=@p0", eDS, lFormID)
            ' A missing form yields "", which cannot be loaded as XML, so callers can test for it.
            If rs.EOF Then Return ""
            Dim oDoc As New Global.System.Xml.XmlDocument
            Dim oRoot As Global.System.Xml.XmlElement = oDoc.CreateElement("Form")
            oDoc.AppendChild(oRoot)
            For Each sField As String In New String() {"FormDesc", "PageSize", "Margins", "Params", "PageDisplayParams", "DesignType"}
                ' Every form field, DesignType included, is written as its text value.
                oRoot.SetAttribute(sField, rs(sField).sValue)
            Next
            ' The inner join leaves out placements whose section row is gone, and the Sequence
            ' ordering gives the document order that gbFormImport renumbers from 1.
            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT m.MemberID, m.MemberTypeID, m.MemberDesc, m.DesignType, s.Sequence, s.PageDisplayParams FROM tdPrintFormsSettings s INNER JOIN tdPrintFormMembers m ON m.MemberID=s.MemberID WHERE s.FormID=@p0 ORDER BY s.Sequence", eDS, lFormID)
            Do While Not rs.EOF
                Dim oMember As Global.System.Xml.XmlElement = oDoc.CreateElement("Member")
                ' MemberID is not exported, so an import always creates new sections instead of
                ' reusing these.
                For Each sField As String In New String() {"MemberTypeID", "MemberDesc", "DesignType", "Sequence", "PageDisplayParams"}
                    oMember.SetAttribute(sField, rs(sField).sValue)
                Next
                Dim oSection As New Global.System.Xml.XmlDocument
                ' Cells come from the section's own export, parsed into a separate document.
                oSection.LoadXml(Section.gsSectionExport(oClientInfo, rs("MemberID").lValue))
                For Each oCell As Global.System.Xml.XmlNode In oSection.DocumentElement.SelectNodes("Cell")
                    ' ImportNode is needed because the cell nodes belong to oSection, and
                    ' appending a node owned by another XmlDocument throws.
                    oMember.AppendChild(oDoc.ImportNode(oCell, True))
                Next
                oRoot.AppendChild(oMember)
                rs.MoveNext()
            Loop
            ' The result has no XML declaration because none was created.
            Return oDoc.OuterXml
        End Function

    End Class

End Namespace
