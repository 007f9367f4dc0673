Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.PrintServices

    ''' <summary>Print forms (tdPrintForms with their sections in tdPrintFormMembers and tdPrintFormsSettings).</summary>
    Public Class Form

        ''' <summary>Imports a form from an exported form file.</summary>
        Public Shared Function gbFormImport(ByVal oClientInfo As ClientInfo, ByVal sFilePath As String, ByRef lFormID As Integer,
                                            Optional ByVal bOverride As Boolean = False, Optional ByVal sFormDesc As String = "",
                                            Optional ByVal sDesignType As String = "") As Boolean
            Dim oXml As New Sys.Xml.XmlDocument
            If Not oXml.load(Sys.FileObjects.FileSystem.gsLocalPath(sFilePath)) Then
                oClientInfo.LogSysEvent("gbFormImport: " & oXml.parseError.reason)
                Return False
            End If
            Return gbFormImport(oClientInfo, oXml, lFormID, bOverride, sFormDesc, sDesignType)
        End Function

        ''' <summary>
        ''' Imports a form (&lt;Form FormDesc PageSize Margins Params PageDisplayParams DesignType&gt;
        ''' &lt;Member MemberTypeID MemberDesc Sequence PageDisplayParams/&gt;...&lt;/Form&gt;) as form lFormID.
        ''' An existing form is only overwritten with bOverride; 0 or an unknown ID makes a new form
        ''' and hands its ID back.
        ''' </summary>
        Public Shared Function gbFormImport(ByVal oClientInfo As ClientInfo, ByVal oXml As Sys.Xml.XmlDocument, ByRef lFormID As Integer,
                                            Optional ByVal bOverride As Boolean = False, Optional ByVal sFormDesc As String = "",
                                            Optional ByVal sDesignType As String = "") As Boolean
            Dim eDS As wfEnumDataSources = wfEnumDataSources.wfDataSourceDB
            Dim oRoot As Global.System.Xml.XmlElement = oXml.oInnerDocument.DocumentElement
            If oRoot Is Nothing OrElse oRoot.Name <> "Form" Then Return False
            If sFormDesc = "" Then sFormDesc = oRoot.GetAttribute("FormDesc")
            Dim lDesignType As Integer
            If Not Integer.TryParse(sDesignType, lDesignType) Then Integer.TryParse(oRoot.GetAttribute("DesignType"), lDesignType)

            Dim bExists As Boolean = lFormID <> 0 AndAlso CInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT COUNT(*) FROM tdPrintForms WHERE FormID=@p0", eDS, 0, lFormID)) > 0
            If bExists AndAlso Not bOverride Then Return False
            If bExists Then
                DataParams.glParamExecute(oClientInfo, "DELETE FROM tdPrintFormsSettings WHERE FormID=@p0", eDS, lFormID)
                DataParams.glParamExecute(oClientInfo, "UPDATE tdPrintForms SET FormDesc=@p1, PageSize=@p2, Margins=@p3, Params=@p4, PageDisplayParams=@p5, DesignType=@p6 WHERE FormID=@p0",
                                          eDS, lFormID, sFormDesc, oRoot.GetAttribute("PageSize"), oRoot.GetAttribute("Margins"), oRoot.GetAttribute("Params"),
                                          oRoot.GetAttribute("PageDisplayParams"), lDesignType)
            Else
                lFormID = RecordID.glGetNextRecordID(oClientInfo, "tdPrintForms")
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintForms(FormID,FormDesc,PageSize,Margins,Params,PageDisplayParams,DesignType) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6)",
                                          eDS, lFormID, sFormDesc, oRoot.GetAttribute("PageSize"), oRoot.GetAttribute("Margins"), oRoot.GetAttribute("Params"),
                                          oRoot.GetAttribute("PageDisplayParams"), lDesignType)
            End If
            Dim lSequence As Integer = 0
            For Each oMember As Global.System.Xml.XmlElement In oRoot.SelectNodes("Member")
                lSequence += 1
                Dim lMemberID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdPrintFormMembers")
                Dim lMemberTypeID As Integer
                Integer.TryParse(oMember.GetAttribute("MemberTypeID"), lMemberTypeID)
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintFormMembers(MemberID,MemberTypeID,MemberDesc) VALUES (@p0,@p1,@p2)",
                                          eDS, lMemberID, lMemberTypeID, oMember.GetAttribute("MemberDesc"))
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintFormsSettings(FormID,MemberID,Sequence,PageDisplayParams) VALUES (@p0,@p1,@p2,@p3)",
                                          eDS, lFormID, lMemberID, lSequence, oMember.GetAttribute("PageDisplayParams"))
            Next
            Return True
        End Function

    End Class

End Namespace
