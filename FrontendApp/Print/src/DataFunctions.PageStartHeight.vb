' Sums the row heights of a print form's header sections to give the vertical offset where page
' content starts. The total is cached in the class field mnCurrPageStartHeight so later calls skip
' the database. The work uses three nested recordsets: the section sequences, then the members at
' each sequence, then each member's content rows. A member's rows count only when
' mbCheckSectionPageDisplay accepts that member.
Imports System.Drawing.Image
Imports dorrador.Sys.Util
Imports DorraDor.Sys
Imports DorraDor.Sys.Data
Imports DorraDor.Sys.Util.Mail
Imports DorraDor.Sys.Tools
Imports DorraDor.Sys.FileSystem
Imports DorraDor.Sys.CustomExtensions
Imports DorraDor.Sys.Util.ExcelApp
Imports DorraDor.Sys.PDF
Imports dorrador.Sys.Util.OpenOffice.Dialogs
Imports wfASPpdf
Imports dorrador.FrontendApp.Sales
Imports dorrador.Sys.Util.SendMail
Imports dorrador.Sys.Util.OpenOffice.OpenOfficeTools
Imports DorraDor.FrontendApp.Purchase
Imports dorrador.FrontendApp.Sales.ControlEvents
Imports dorrador.FrontendApp.Purchase.Object_Extensions
Imports DorraDor.Web
Imports dorrador.FrontendApp.Print.DataFunctions

Partial Public Class DataFunctions


    '''''''''''''''''''''wenn headerbereiczh
    Private Function mnGetPageStartHeight(ByRef sFormID As String, ByRef bWithPosTabHeader As Boolean) As Double
        Dim nPageStartHeight As Double
        Dim rsSections As Data.Recordset = Nothing
        Dim rsMembers As Data.Recordset = Nothing
        Dim rsContent As Data.Recordset = Nothing
        Try
            ' Any nonzero cached value is returned at once, whatever sFormID and bWithPosTabHeader
            ' are passed; a total of zero is not treated as cached and is recomputed on every
            ' call.
            If mnCurrPageStartHeight <> 0 Then
                Return mnCurrPageStartHeight
            End If

            Dim sSQL As String
            Dim sSectionSQL As String

            Dim sMemberTypeSections As String
            Dim sSectionSequence As String
            Dim sMemberID As String
            Dim sCurrRowheight As String

            ' Member type 4 sections are always counted; type 99 is added to the IN list only when
            ' bWithPosTabHeader is set.
            If bWithPosTabHeader Then
                sMemberTypeSections = "(99,4)"
            Else
                sMemberTypeSections = "(4)"
            End If

            ' sFormID is concatenated straight into the SQL text, so it must hold a numeric form
            ' ID. DISTINCT returns each Sequence once even when several members share it.
            sSQL = "SELECT DISTINCT Sequence FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " & _
                                " WHERE FormID=" & sFormID & _
                                " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " & _
                                " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " & _
                                " AND tdPrintFormsMemberTypes.MemberTypeID IN " & sMemberTypeSections & _
                                " ORDER by Sequence"

            rsSections = grsGetDBRecordsetDirect(moClientInfo, sSQL)


            While Not rsSections.EOF

                sSectionSequence = rsSections.Fields("Sequence").sValue
                ' This query has no member-type filter, so every member of the form at this
                ' sequence is visited, including members of types outside the section list.
                sSectionSQL = "SELECT tdPrintFormMembers.MemberID, tdPrintFormMembers.MemberTypeID" & _
                                    " FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " & _
                                    " WHERE FormID=" & sFormID & _
                                    " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " & _
                                    " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " & _
                                    " AND tdPrintFormsSettings.Sequence = " & sSectionSequence & _
                                    " ORDER by Sequence"

                rsMembers = grsGetDBRecordsetDirect(moClientInfo, sSectionSQL)

                'MEMBER besorgen
                While Not rsMembers.EOF


                    If mbCheckSectionPageDisplay(moClientInfo, rsMembers.Fields("MemberID").lValue, sFormID, "") Then
                        sMemberID = rsMembers.Fields("MemberID").sValue

                        ' For members other than type 99, the MIN(COL) subquery picks the
                        ' first-column entry of every ROW, so each row adds its height once.
                        If rsMembers.Fields("MemberTypeID").lValue <> 99 Then

                            sSectionSQL = " SELECT * FROM tdPrintFormsMemberContent as t1 " & _
                                            " WHERE MemberID=" & sMemberID & _
                                            " AND COL=(SELECT MIN(COL) FROM tdPrintFormsMemberContent as t2 WHERE " & _
                                            "MemberID=" & gsCStr(sMemberID) & _
                                            " AND ROW=t1.row ) "
                        Else
                            ' For type 99 members, TOP 1 keeps a single first-column entry, so
                            ' only one row's height counts.
                            sSectionSQL = " SELECT TOP 1 * FROM tdPrintFormsMemberContent as t1 " & _
                                            " WHERE MemberID=" & sMemberID & _
                                            " AND COL=(SELECT MIN(COL) FROM tdPrintFormsMemberContent as t2 WHERE " & _
                                            "MemberID=" & gsCStr(sMemberID) & _
                                            " AND ROW=t1.row ) "
                        End If

                        rsContent = grsGetDBRecordSetDirect(moClientInfo, sSectionSQL)

                        While Not rsContent.EOF

                            ' RowHeight is read from the tagged Params text; "MAX" in any case and
                            ' "*" are counted as zero height.
                            sCurrRowheight = ToolFunctions.gsGetTagValue(rsContent.Fields("Params").sValue, "RowHeight")
                            If UCase(sCurrRowheight) = "MAX" Or sCurrRowheight = "*" Then
                                sCurrRowheight = "0"
                            End If

                            ' Decimal commas become points before myVal parses the text, so rows
                            ' of "1,5" and "2" add 1.5 and 2 for a total of 3.5.
                            sCurrRowheight = Replace(sCurrRowheight, ",", ".")
                            nPageStartHeight = nPageStartHeight + myVal(sCurrRowheight)
                            rsContent.MoveNext()
                        End While

                        rsContent.Close()
                        rsContent = Nothing
                    End If

                    rsMembers.MoveNext()
                End While

                rsMembers.Close()
                rsMembers = Nothing
                rsSections.MoveNext()

            End While
            rsSections.Close()
            rsSections = Nothing

            ' The cache is written only after all three loops finish without error.
            mnCurrPageStartHeight = nPageStartHeight

        Catch ex As Exception
            ' On failure the open recordsets are closed and the exception is rethrown, so no
            ' partial total is cached.
            moClientInfo.LogSysEvent("Error in mnCurrPageStartHeight:" & StringFunctions.vbCrLf() & ex.Message)
            If rsContent IsNot Nothing Then rsContent.Close()
            If rsMembers IsNot Nothing Then rsMembers.Close()
            If rsSections IsNot Nothing Then rsSections.Close()
            Throw ex
        End Try
        ' Reached only when the Try block completes, returning the same total just cached.
        Return nPageStartHeight
    End Function


End Class
