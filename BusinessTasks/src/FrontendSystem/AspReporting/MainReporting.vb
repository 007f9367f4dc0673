Imports dorrador.Sys.Data

Namespace Global.dorrador.FrontendSystem.AspReporting

    ''' <summary>Helpers of the report pages.</summary>
    Public Class MainReporting

        ''' <summary>
        ''' The selection a report was run with, as a line of text for its header: every filled dialog
        ''' parameter of sReportParams (&lt;DlgParams&gt;&lt;txtX&gt;value&lt;/txtX&gt;...) as "X: value", joined by "; ".
        ''' The report name, the built filter clause and hidden values are left out; check boxes show as
        ''' "ja". The names lose their control prefix (txt, cbo, chk).
        ''' </summary>
        Public Shared Function gsGetPrintInfoHeader(ByVal oClientInfo As ClientInfo, ByVal sReportParams As String) As String
            Dim oDoc As New Global.System.Xml.XmlDocument
            Dim colParts As New List(Of String)
            If sReportParams Is Nothing OrElse sReportParams.Trim() = "" Then Return ""
            Try
                oDoc.LoadXml(sReportParams)
            Catch ex As Global.System.Xml.XmlException
                Return ""
            End Try
            For Each oNode As Global.System.Xml.XmlNode In oDoc.DocumentElement.ChildNodes
                If oNode.NodeType <> Global.System.Xml.XmlNodeType.Element Then Continue For
                Dim sName As String = oNode.Name
                Dim sValue As String = oNode.InnerText.Trim()
                If sValue = "" Then Continue For
                Select Case sName.ToUpperInvariant()
                    Case "REPORT", "FILTERCLAUSE", "RPTGROUPVALUE" : Continue For
                End Select
                If sName.ToLowerInvariant().StartsWith("hidden") Then Continue For
                If sName.StartsWith("chk") Then
                    If Not Sys.Tools.DataTypeFunctions.gbCBool(sValue) Then Continue For
                    sValue = "ja"
                End If
                If sName.Length > 3 AndAlso (sName.StartsWith("txt") OrElse sName.StartsWith("cbo") OrElse sName.StartsWith("chk")) Then sName = sName.Substring(3)
                colParts.Add(sName & ": " & sValue)
            Next
            Return String.Join("; ", colParts)
        End Function

    End Class

End Namespace
