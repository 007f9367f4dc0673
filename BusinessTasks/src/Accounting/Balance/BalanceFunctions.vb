Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Accounting.Main

Namespace Accounting.Balance

    ''' <summary>Balance-sheet and profit-and-loss definitions (tdBalances, tdBalancePositions).</summary>
    Public Class BalanceFunctions

        ''' <summary>
        ''' Imports one definition, given as XML: a root element with the attribute Desc and one
        ''' Pos element per line (attributes Nr, Desc, Accounts = account-number range such as
        ''' "4000-4999"). Returns the new BalanceID, or 0 when the text is empty, not XML or has no
        ''' lines.
        ''' </summary>
        Public Shared Function mlImportBalance(ByVal oClientInfo As ClientInfo, ByVal sDefinition As String) As Integer
            Dim oDoc As New System.Xml.XmlDocument
            Dim oLines As System.Xml.XmlNodeList
            Dim lBalanceID As Integer

            Try
                oDoc.LoadXml(sDefinition)
            Catch ex As System.Xml.XmlException
                Return 0
            End Try
            oLines = oDoc.DocumentElement.SelectNodes("Pos")
            If oLines.Count = 0 Then Return 0

            lBalanceID = RecordID.glGetNextRecordID(oClientInfo, "tdBalances")
            AccData.glExec(oClientInfo, "INSERT INTO tdBalances(BalanceID, BalanceDesc, BalanceType) VALUES(@p0, @p1, @p2)", _
                lBalanceID, oDoc.DocumentElement.GetAttribute("Desc"), oDoc.DocumentElement.Name)
            For Each oLine As System.Xml.XmlElement In oLines
                AccData.glExec(oClientInfo, "INSERT INTO tdBalancePositions(BalancePosID, BalanceID, PosNr, PosDesc, Accounts) VALUES(@p0, @p1, @p2, @p3, @p4)", _
                    RecordID.glGetNextRecordID(oClientInfo, "tdBalancePositions"), lBalanceID, oLine.GetAttribute("Nr"), _
                    oLine.GetAttribute("Desc"), oLine.GetAttribute("Accounts"))
            Next
            Return lBalanceID
        End Function

    End Class

End Namespace
