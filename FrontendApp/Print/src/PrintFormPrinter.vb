' Chooses a printer for a print form and the user printing it, and returns browser script that
' makes that printer the Windows default. The event host calls OnBefore and OnAfter with an event
' name. Only "PrintForm" and "PrintFormDirect" are handled, and the script goes back through sMsg.
' OnAfter resolves the path on the server through msGetPrinterPath. OnBefore emits a script that
' asks the server for the path at print time.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.Permissions.PermissionInfos
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main

Public Class PrintFormPrinter
    Implements ISysEvents

    Public Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents.OnAfter
        If sEventName = "PrintForm" Then
            Dim sPrinter As String
            Dim sUser As String = oClientInfo.oClientProperties.sCurrentUser

            sUser = oClientInfo.oClientProperties.sCurrentUser


            ' Form ID 0 asks for the form-independent setting, so this event sets the same printer
            ' whatever form is printed.
            sPrinter = msGetPrinterPath(oClientInfo, 0, sUser)
            ' The path goes inside a single-quoted JScript literal, where \ starts an escape:
            ' \\srv\lp is written as \\\\srv\\lp and reads back as \\srv\lp.
            sPrinter = StringFunctions.Replace(sPrinter, "\", "\\", True)

            ' If ActiveXObject is unavailable or the call fails, the empty catch ends the script
            ' silently and the default printer stays unchanged.
            sMsg = "try " & StringFunctions.vbCrLf & "{ " & StringFunctions.vbCrLf & _
                    "       var oWshNetwork=new ActiveXObject('WScript.Network');" & StringFunctions.vbCrLf & _
                    "       oWshNetwork.SetDefaultPrinter('" & sPrinter & "');" & StringFunctions.vbCrLf & _
                    "} " & StringFunctions.vbCrLf & _
                    "catch(e) {}"
        End If
    End Sub


    Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents.OnBefore
        ' PrintFormDirect nur Browser IE
        If sEventName = "PrintFormDirect" Then
            Dim sPrinter As String
            Dim sUser As String = oClientInfo.oClientProperties.sCurrentUser

            ' bCancel is left untouched, so printing goes ahead. The script needs sFormID and
            ' gsCallServerMethod in the page scope. A reply of exactly ';' means no printer;
            ' otherwise the first character is dropped and the rest is the path.
            sMsg = "try " & StringFunctions.vbCrLf & "{ " & StringFunctions.vbCrLf & _
                    "    var sURL = '" & oClientInfo.sWebPageRoot & "/ie50/system/printvariants/printformprinters/printformprintersdetailsprocess.aspx?Cmd=GetPrinterPath' + " & StringFunctions.vbCrLf & _
                    "               '&FormID=' + sFormID;" & StringFunctions.vbCrLf & _
                    "    var sPrinterPath=gsCallServerMethod(sURL,'');" & StringFunctions.vbCrLf & _
                    "    if (sPrinterPath!=';')" & StringFunctions.vbCrLf & _
                    "    { " & StringFunctions.vbCrLf & _
                    "       sPrinterPath = sPrinterPath.substr(1);  " & StringFunctions.vbCrLf & _
                    "       var oWshNetwork=new ActiveXObject('WScript.Network');" & StringFunctions.vbCrLf & _
                    "       oWshNetwork.SetDefaultPrinter(sPrinterPath);" & StringFunctions.vbCrLf & _
                    "    } " & StringFunctions.vbCrLf & _
                    "} " & StringFunctions.vbCrLf & _
                    "catch(e) {}"
        End If
    End Sub


    Public Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef sMsg As String) Implements ISysEvents.OnInfo

    End Sub

    ''' <summary>
    ''' Returns the first non-empty PrinterPath from tdPrintFormPrinters, trying the most specific
    ''' rows first, or an empty string if none match. An empty sUser means the current user. An
    ''' lFormID of -1 means the client value CurrentPrintForm, or 0 if it is unset.
    ''' </summary>
    Public Shared Function msGetPrinterPath(ByVal oClientInfo As ClientInfo, ByVal lFormID As Integer, Optional ByVal sUser As String = "") As String
        Dim lGroup As Integer

        Dim sSearchStr As String = ""

        Dim sGroups As String
        Dim asGroups() As String
        Dim oAllRS As Recordset

        Dim sAllSQL As String
        Dim sAllWhere As String
        Dim sReturn As String = ""

        sAllWhere = ""
        sAllSQL = ""
        sGroups = ""

        If sUser = "" Then sUser = oClientInfo.oClientProperties.sCurrentUser

        If lFormID = -1 Then lFormID = glGetClientValue(oClientInfo, "CurrentPrintForm", 0)

        ' A row naming the user for this form wins over any group or wildcard row.
        sReturn = gsGetDBValue(oClientInfo, "PrinterPath", _
                   "tdPrintFormPrinters", _
                   "FormID=" & lFormID & " AND UserName=" & gsStr2Sql(sUser), "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)
        If sReturn <> "" Then Return sReturn


        ' Empty pieces are skipped, so "A;;B;" gives gsStr2Sql("A") & "," & gsStr2Sql("B") for the
        ' IN list.
        sGroups = gsGetUserGroups(oClientInfo, sUser)
        asGroups = StringFunctions.Split(sGroups, ";")

        For lGroup = 0 To asGroups.Length - 1
            If asGroups(lGroup) = "" Then Continue For

            If sSearchStr <> "" Then sSearchStr = sSearchStr & ","

            sSearchStr = sSearchStr & gsStr2Sql(asGroups(lGroup))
        Next
        ' IN (NULL) matches no row, so the SQL stays valid while every group step falls through.
        If sSearchStr = "" Then sSearchStr = "NULL"

        sAllWhere = " WHERE FormID=" & lFormID & " AND UserGroups IN (" & sSearchStr & ")"

        ' For form 0 the user row was already tried above, so this branch moves on to groups, then
        ' the '*' row with empty UserGroups.
        If lFormID = 0 Then
            sReturn = gsGetDBValue(oClientInfo, "PrinterPath", _
                    "tdPrintFormPrinters", _
                    "FormID=0 AND UserName=" & gsStr2Sql(sUser), "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)
            If sReturn = "" Then
                sReturn = gsGetDBValue(oClientInfo, "PrinterPath", _
                "tdPrintFormPrinters", "FormID=0 " & _
                " AND UserGroups IN (" & sSearchStr & ")", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)
            End If

            If sReturn = "" Then
                sReturn = gsGetDBValue(oClientInfo, "PrinterPath", _
                        "tdPrintFormPrinters", _
                        "FormID=0 AND UserName='*' AND UserGroups='' ", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)
            End If
            Return sReturn

        End If

        sAllWhere = " WHERE FormID=" & lFormID & " AND UserGroups IN (" & sSearchStr & ")"
        ' TOP 1 has no ORDER BY, so when several of the user's groups have rows, the database
        ' picks which one is returned.
        sAllSQL = "SELECT TOP 1 * FROM tdPrintFormPrinters " & sAllWhere
        oAllRS = grsGetDBRecordsetDirect(oClientInfo, sAllSQL)

        While Not oAllRS.EOF
            sReturn = oAllRS.Item("PrinterPath").sValue
            oAllRS.MoveNext()
        End While

        If sReturn = "" Then   'Standardschaft mit User, FormID, Group

            sReturn = gsGetDBValue(oClientInfo, "PrinterPath", _
                    "tdPrintFormPrinters", _
                    "FormID=" & lFormID & " AND UserName='*' AND UserGroups='' ", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)
        End If

        ' A form with no row of its own falls back to the form-0 user, group, then wildcard
        ' settings.
        If sReturn = "" Then

            sReturn = gsGetDBValue(oClientInfo, "PrinterPath", _
                    "tdPrintFormPrinters", _
                    "FormID=0 AND UserName=" & gsStr2Sql(sUser), "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)
        End If

        If sReturn = "" Then
            sReturn = gsGetDBValue(oClientInfo, "PrinterPath", _
            "tdPrintFormPrinters", "FormID=0 " & _
            " AND UserGroups IN (" & sSearchStr & ")", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)
        End If

        If sReturn = "" Then
            sReturn = gsGetDBValue(oClientInfo, "PrinterPath", _
                    "tdPrintFormPrinters", _
                    "FormID=0 AND UserName='*' AND UserGroups='' ", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)
        End If

        Return sReturn
    End Function
End Class
