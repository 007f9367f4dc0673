' Builds HTML fragments for printed order forms: an address table for the sales, purchase or
' default address of the current order member, and attribute snippets for a form cell. The address
' builder reads its font size from the cell parameters, fills one table row per address field
' through msAddNodeProp, looks up the country text in tdCountries, and may hand the finished HTML
' to registered event handlers that can replace it. The cell helpers read the Align and Params
' columns of tdPrintFormsMemberContent, keyed by member, row and column. They return strings
' padded with spaces so they can be spliced straight into an HTML tag. The address code relies on
' the shared oDynOrderMember, moClientInfo and order objects being set for the current order
' position.
Option Strict Off
Option Explicit On 

Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Purchase.Orders
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Xml
Imports wfPrintToolkit90
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Articles
Imports dorrador.Sys

Imports dorrador.BusinessTasks.Purchase.PurchaseTools
Imports dorrador.BusinessTasks.Project.ProjectTools
Imports dorrador.BusinessTasks.Formulary

Partial Public Class DataFunctions



    ''' <summary>
    ''' returns the address order as HTML 
    ''' </summary>
    ''' <param name="sAddressType">Fixorder, SA-Order, PA-Order or Client (Def)</param>
    ''' <param name="sAktParams">Parameters to optimize the address data</param>
    ''' <param name="sHeader">Adressheader.</param>
    ''' <param name="bWithAddressLine">With address line (Def:False)</param>
    ''' <param name="bShortMode">Short mode</param>
    Private Function msGetAddressAction(ByRef sAddressType As String,
                                        ByRef sAktParams As String,
                                        Optional ByRef sHeader As String = "",
                                        Optional ByRef bWithAddressLine As Boolean = False,
                                        Optional bShortMode As Boolean = False) As String
        Dim sRetVal As String = ""
        Dim sCountry As String = ""
        Dim sFontHeight As String = ""
        Dim sStyleHeader As String = ""
        Dim sAddessDefines As String = ""
        Dim sAddressLine As String = ""

        sRetVal = ""
        sAddressLine = ""
        ' The FontHeight tag of the cell parameters sets the body size; a missing tag falls back
        ' to 10pt, and the header is always one point smaller (10 gives 9).
        sFontHeight = ToolFunctions.gsGetTagValue(sAktParams, "FontHeight")
        If sFontHeight = "" Then sFontHeight = "10"
        ' A FontHeight that CInt cannot convert raises an exception here, and this function has no
        ' handler to catch it.
        sStyleHeader = CStr(CInt(sFontHeight) - 1)
        ' The trailing single quote closes the STYLE attribute that each row opens with "<TR
        ' STYLE='", so these strings must be concatenated directly before the closing ">" of the
        ' TR tag.
        sFontHeight = "FONT-SIZE: " & sFontHeight & "pt;'"
        sStyleHeader = "FONT-SIZE: " & sStyleHeader & "pt;'"
        ' The text above the address, usually shown as a small underlined line, is a general
        ' property resolved per division of the order member, with an empty default.
        sAddressLine = sys.Main.GeneralProperties.gsGetGeneralPropertyDefault(moClientInfo, _
                                                                              "AddressLine", _
                                                                              "", _
                                                                              oDynOrderMember.lProp("DivisionNr", 0))

        ' Each branch reads the same field set under its own prefix: "SA" fields, "PA" fields, or
        ' unprefixed fields for any other type, including the default client address.
        Select Case sAddressType
            Case "SA"
                ' The country row shows the CountryPostal text from tdCountries rather than the
                ' stored CountryID; single quotes in the ID are doubled so the filter stays a
                ' valid SQL literal.
                sCountry = Sys.Data.DataMethods.gsGetDBValue(moClientInfo,
                                                             "CountryPostal",
                                                             "tdCountries",
                                                             "CountryID='" & Replace(oDynOrderMember.sProp("SACountry", ""), "'", "''") & "'",
                                                             "",
                                                             Sys.Data.PublicEnums.wfEnumDataSources.wfDB)
                ' When name 1, name 2 and street are all empty, Exit Function returns the
                ' function's default value, Nothing, and the event hook at the end is skipped as
                ' well.
                If msAddNodeProp("SAName1", oDynOrderMember, 0) = "" AndAlso
                   msAddNodeProp("SAName2", oDynOrderMember, 0) = "" AndAlso
                   msAddNodeProp("SAStreet", oDynOrderMember, 0) = "" Then
                    Exit Function
                End If
                sRetVal = "<TABLE valign=middle class=addressTable CELLSPACING='0' CELLPADDING='0' style='height:3cm;padding-left:0;padding-right:0;padding-top:0;padding-bottom:0'>"
                If sHeader <> "" Then
                    ' The header row uses the smaller sStyleHeader size and is emitted only for a
                    ' non-empty sHeader.
                    sRetVal = sRetVal & "<TR STYLE='" & sStyleHeader & "><TD colspan=2 width='100%' class=addressTDStyleHead><EM>" & sHeader & "</EM></TD></TR>"
                End If
                If bWithAddressLine = True Then
                    sRetVal = sRetVal & "<TR><TD colspan=2 width=250px  align=center STYLE='FONT-FAMILY: arial,sans-serif;FONT-SIZE:6pt; border-bottom:1 black solid;' id='AddressLine'>" & sAddressLine & "</TD></TR>"
                End If


                sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2 class=addressTDStyle width='100%' id='SAName1'>" & msAddNodeProp("SAName1", oDynOrderMember, 0) & "</TD></TR>"
                sRetVal = sRetVal & sAddessDefines
                sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2 class=addressTDStyle width='100%' id='SAName2'>" & msAddNodeProp("SAName2", oDynOrderMember, 0) & "</TD></TR>"
                sRetVal = sRetVal & sAddessDefines
                sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2 class=addressTDStyle width='100%' id='SAStreet'>" & msAddNodeProp("SAStreet", oDynOrderMember, 0) & "</TD></TR>"
                sRetVal = sRetVal & sAddessDefines
                sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2 class=addressTDStyle width='100%' id='SAStreet2'>" & msAddNodeProp("SAStreet2", oDynOrderMember, 0) & "</TD></TR>"
                sRetVal = sRetVal & sAddessDefines
                ' With a postal code, postal code and city share one row, split 20%/80%, and nobr
                ' keeps the code from wrapping; without one, the city cell spans both columns.
                If Not (msAddNodeProp("SAPostalCode", oDynOrderMember, 0) = "") Then
                    sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD class=addressTDStyle valign=top width='20%' id='SAPostalCode' ><nobr>" &
                                                            msAddNodeProp("SAPostalCode", oDynOrderMember, 0) &
                                                            "&nbsp;</nobr></TD><TD width='80%' valign=top class=addressTDStyle id='SACity'>" &
                                                            msAddNodeProp("SACity", oDynOrderMember, 0) & "</TD></TR>"
                    sRetVal = sRetVal & sAddessDefines
                Else
                    sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2  class=addressTDStyle width='100%' id='SACity'><nobr>" & msAddNodeProp("SACity", oDynOrderMember, 0) & "</nobr></TD></TR>"
                    sRetVal = sRetVal & sAddessDefines
                End If
                ' Short mode leaves out the country row, so the table ends with the city line.
                If Not bShortMode Then
                    sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2 class=addressTDStyle width='100%' id='SACountry'>" & sCountry & "</TD></TR>"
                    sRetVal = sRetVal & sAddessDefines
                End If
                sRetVal = sRetVal & "</TABLE>"
            Case "PA"
                ' Same layout as the SA branch, but every field and cell id uses the PA prefix.
                sCountry = Sys.Data.DataMethods.gsGetDBValue(moClientInfo,
                                                             "CountryPostal",
                                                             "tdCountries",
                                                             "CountryID='" & Replace(oDynOrderMember.sProp("PACountry", ""), "'", "''") & "'",
                                                             "",
                                                             Sys.Data.PublicEnums.wfEnumDataSources.wfDB)
                If msAddNodeProp("PAName1", oDynOrderMember, 0) = "" AndAlso
                   msAddNodeProp("PAName2", oDynOrderMember, 0) = "" AndAlso
                   msAddNodeProp("PAStreet", oDynOrderMember, 0) = "" Then
                    Exit Function
                End If
                sRetVal = "<TABLE valign=middle class=addressTable CELLSPACING='0' CELLPADDING='0' style='height:3cm;padding-left:0;padding-right:0;padding-top:0;padding-bottom:0'>"
                If sHeader <> "" Then
                    sRetVal = sRetVal & "<TR STYLE='" & sStyleHeader & "><TD colspan=2 width='100%' class=addressTDStyleHead><EM>" & sHeader & "</EM></TD></TR>"
                End If
                If bWithAddressLine = True Then
                    sRetVal = sRetVal & "<TR><TD colspan=2 width=250px  align=center STYLE='FONT-FAMILY: arial,sans-serif;FONT-SIZE:6pt; border-bottom:1 black solid;'id='AddressLine'>" & sAddressLine & "</TD></TR>"
                End If

                sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2 class=addressTDStyle width='100%' id='PAName1'>" & msAddNodeProp("PAName1", oDynOrderMember, 0) & "</TD></TR>"
                sRetVal = sRetVal & sAddessDefines
                sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2 class=addressTDStyle width='100%' id='PAName2'>" & msAddNodeProp("PAName2", oDynOrderMember, 0) & "</TD></TR>"
                sRetVal = sRetVal & sAddessDefines
                sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2 class=addressTDStyle width='100%' id='PAStreet'>" & msAddNodeProp("PAStreet", oDynOrderMember, 0) & "</TD></TR>"
                sRetVal = sRetVal & sAddessDefines
                sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2 class=addressTDStyle width='100%' id='PAStreet2'>" & msAddNodeProp("PAStreet2", oDynOrderMember, 0) & "</TD></TR>"
                sRetVal = sRetVal & sAddessDefines
                ' Same postal-code/city split as the SA branch, using PAPostalCode and PACity.
                If Not (msAddNodeProp("PAPostalCode", oDynOrderMember, 0) = "") Then
                    sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD class=addressTDStyle valign=top width='20%' id='PAPostalCode'><nobr>" &
                                                            msAddNodeProp("PAPostalCode", oDynOrderMember, 0) &
                                                            "&nbsp;</nobr></TD><TD width='80%' valign=top class=addressTDStyle id='PACity'>" &
                                                            msAddNodeProp("PACity", oDynOrderMember, 0) & "</TD></TR>"
                    sRetVal = sRetVal & sAddessDefines
                Else
                    sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2  class=addressTDStyle width='100%' id='PACity'><nobr>" & msAddNodeProp("PACity", oDynOrderMember, 0) & "</nobr></TD></TR>"
                    sRetVal = sRetVal & sAddessDefines
                End If
                If Not bShortMode Then
                    sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2 class=addressTDStyle width='100%' id='PACountry'>" & sCountry & "</TD></TR>"
                    sRetVal = sRetVal & sAddessDefines
                End If
                sRetVal = sRetVal & "</TABLE>"
            Case Else
                ' Default branch for every other address type: unprefixed fields, and unlike the
                ' SA and PA branches, the cells carry no addressTDStyle class.
                sCountry = Sys.Data.DataMethods.gsGetDBValue(moClientInfo,
                                                            "CountryPostal",
                                                            "tdCountries",
                                                            "CountryID='" & Replace(oDynOrderMember.sProp("Country", ""), "'", "''") & "'",
                                                            "",
                                                            Sys.Data.PublicEnums.wfEnumDataSources.wfDB)
                If msAddNodeProp("Name1", oDynOrderMember, 0) = "" AndAlso
                   msAddNodeProp("Name2", oDynOrderMember, 0) = "" AndAlso
                   msAddNodeProp("Street", oDynOrderMember, 0) = "" Then
                    Exit Function
                End If
                sRetVal = "<TABLE valign=middle class=addressTable CELLSPACING='0' CELLPADDING='0' style='height:3cm;padding-left:0;padding-right:0;padding-top:0;padding-bottom:0'>"
                If sHeader <> "" Then
                    sRetVal = sRetVal & "<TR STYLE='" & sStyleHeader & "><TD colspan=2 valign=top width='100%'><EM>" & sHeader & "</EM></TD></TR>"
                End If
                If bWithAddressLine = True Then
                    sRetVal = sRetVal & "<TR><TD colspan=2 width=250px  align=center STYLE='FONT-FAMILY: arial,sans-serif;FONT-SIZE:6pt; border-bottom:1 black solid;' id='AddressLine'>" & sAddressLine & "</TD></TR>"
                End If

                sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2 valign=top width='100%' id='Name1'>" & msAddNodeProp("Name1", oDynOrderMember, 0) & "</TD></TR>"
                sRetVal = sRetVal & sAddessDefines
                sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2  valign=top width='100%' id='Name2'>" & msAddNodeProp("Name2", oDynOrderMember, 0) & "</TD></TR>"
                sRetVal = sRetVal & sAddessDefines
                ' The contact row appears only when the member has a non-empty ContactName, so
                ' addresses without a contact lose no vertical space.
                If oDynOrderMember.sProp("ContactName", "") <> "" Then
                    sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2  valign=top width='100%' id='ContactName'>" & msAddNodeProp("ContactName", oDynOrderMember, 0) & "</TD></TR>"
                    sRetVal = sRetVal & sAddessDefines
                End If
                sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD  colspan=2 valign=top width='100%' id='Street'>" & msAddNodeProp("Street", oDynOrderMember, 0) & "</TD></TR>"
                sRetVal = sRetVal & sAddessDefines
                sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD  colspan=2 valign=top width='100%' id='Street2'>" & msAddNodeProp("Street2", oDynOrderMember, 0) & "</TD></TR>"
                sRetVal = sRetVal & sAddessDefines
                If Not (msAddNodeProp("PostalCode", oDynOrderMember, 0) = "") Then
                    ' In this two-column row, the city cell has no id attribute, unlike the
                    ' single-cell City row in the Else branch.
                    sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD valign=top width='20%' id='PostalCode'><nobr>" &
                                                             msAddNodeProp("PostalCode", oDynOrderMember, 0) &
                                                             "&nbsp;</nobr></TD><TD width='80%' valign=top>" &
                                                             msAddNodeProp("City", oDynOrderMember, 0) & "</TD></TR>"
                    sRetVal = sRetVal & sAddessDefines
                Else
                    sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2  valign=top width='100%' id='City'><nobr>" & msAddNodeProp("City", oDynOrderMember, 0) & "</nobr></TD></TR>"
                    sRetVal = sRetVal & sAddessDefines
                End If
                If Not bShortMode Then
                    sAddessDefines = "<TR STYLE='" & sFontHeight & "><TD colspan=2  valign=top width='100%' id='Country'>" & sCountry & "</TD></TR>"
                    sRetVal = sRetVal & sAddessDefines
                End If
                sRetVal = sRetVal & "</TABLE>"
        End Select
        ' The hook runs only when data code events are enabled and the data source is in order
        ' mode, because it passes the order and its current position, selected by
        ' lOrderPosCounter.
        If mbSendDataCodeEvents AndAlso glDataSourceMode = wfDesignModeEnum.Order Then
            Dim oHTML As FastString = New FastString()
            Dim sDummy As String = ""
            Dim oArgs As New Sys.Tools.Collection
            ' Sales orders pass SalesOrder and SalesOrderPos; any other order data type passes the
            ' purchase order and its position instead.
            oArgs.Add(lOrderDataType, "lOrderDataType", -1, -1)
            If lOrderDataType = wfEnOderDataType.Sales Then
                oArgs.Add(oSalesOrder, "SalesOrder", -1, -1)
                oArgs.Add(oSalesOrder.Positions.oItem(lOrderPosCounter), "SalesOrderPos", -1, -1)
            Else
                oArgs.Add(oPurchaseOrder, "PurchaseOrder", -1, -1)
                oArgs.Add(oPurchaseOrder.Positions.oItem(lOrderPosCounter), "PurchaseOrderPos", -1, -1)
            End If
            ' The address type is added under both key spellings, so handlers reading either key
            ' find it.
            oArgs.Add(sAddressType, "AdressType", -1, -1)
            oArgs.Add(sAddressType, "AddressType", -1, -1)
            oHTML.bClear()
            ' The generated HTML goes in as a FastString that handlers may rewrite in place; an
            ' early-exit result never reaches this point.
            oHTML.bAppend(sRetVal)
            oArgs.Add(oHTML, "fsCustomAddressBlockHTML", -1, -1)
            Sys.Main.SysEvents.gbRaiseAfterEventObject(moClientInfo,
                                                       "wfSysPrintVarTools.DataFunctions",
                                                       "GetAddressHTML",
                                                       "",
                                                       oArgs,
                                                       sDummy)
            ' Whatever text the handlers leave in the FastString becomes the result, including an
            ' empty string if a handler clears it.
            If oHTML.sString <> sRetVal Then
                sRetVal = oHTML.sString
            End If
            oHTML.bClear()
            oArgs = Nothing
        End If
        Return sRetVal
    End Function

    Private Function msGetXmlNode(ByRef sNodeName As String) As String
        Dim sXmlDoc As Sys.Xml.XmlDocument = New Sys.Xml.XmlDocument()

        Dim oNode As Sys.Xml.XmlNode
        Dim sRetVal As String = ""
        sXmlDoc.load(sOrderXML)
        oNode = sXmlDoc.selectSingleNode("//SAName1")
        Return sRetVal
    End Function

    ''' <summary>
    ''' Returns a BGCOLOR attribute for the form cell at the given member, row and column, padded
    ''' with spaces for insertion into a TD tag, or an empty string when nothing applies.
    ''' </summary>
    Public Function gsGetActionBGColor(ByVal nMemberId As Integer, ByVal nRow As Integer, ByVal nCol As Integer, ByVal nActionID As Integer) As String
        Dim sActionSQL As String
        Dim sRetVal As String = ""
        Dim sAktParams As String
        Dim sBGColor As String
        Try
            ' The filter identifies the cell by member, row and column only; nActionID does not
            ' take part in the lookup.
            sActionSQL = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
            ' The cached lookup returns the cell's tag-encoded parameter string, from which single
            ' values are read with gsGetTagValue.
            sAktParams = Sys.Data.DataMethods.gsGetDBValueCache(moClientInfo,
                                                           "Params",
                                                           "tdPrintFormsMemberContent",
                                                           sActionSQL,
                                                           "",
                                                           Sys.Data.PublicEnums.wfEnumDataSources.wfDB)

            sBGColor = ToolFunctions.gsGetTagValue(sAktParams, "BGColor")
            ' A configured color wins; for example BGColor #ffcc00 yields " BGCOLOR='#ffcc00' ".
            If sBGColor <> "" Then
                sBGColor = " BGCOLOR='" + sBGColor + "' "
                sRetVal = sBGColor
            Else
                ' Without a configured color, either debug flag marks the cell light green so it
                ' stands out; otherwise the result stays empty.
                If mbDebug Or mbCustomDebug Then
                    sRetVal = " BGCOLOR='#99ff99' "
                End If
            End If
        Catch ex As System.Exception

        End Try
        Return sRetVal
    End Function
    ''' <summary>
    ''' Builds the alignment and padding attributes for a form cell from the Align and Params
    ''' columns of tdPrintFormsMemberContent. As a Shared method, it takes the client info as an
    ''' argument instead of using instance state.
    ''' </summary>
    Public Shared Function gsGetDivAlign(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                         ByVal nMemberId As Integer, _
                                         ByVal nRow As Integer, _
                                         ByVal nCol As Integer, _
                                         ByVal nActionID As Integer) As String
        Dim sActionSQL As String
        Dim sRetVal As String = ""
        Dim sAlign As String = ""
        Dim sAlignParts() As String
        Dim sHAlign As String
        Dim sVAlign As String = ""
        Dim sParams As String
        Dim sCellPadding As String
        Try
            sActionSQL = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
            ' Align holds two codes separated by a semicolon, horizontal then vertical, for
            ' example "2;1".
            sAlign = Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo,
                                                           "Align",
                                                           "tdPrintFormsMemberContent",
                                                           sActionSQL,
                                                            "",
                                                           Sys.Data.PublicEnums.wfEnumDataSources.wfDB)
            sParams = Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo,
                                                            "Params",
                                                            "tdPrintFormsMemberContent",
                                                            sActionSQL,
                                                            "",
                                                            Sys.Data.PublicEnums.wfEnumDataSources.wfDB)
            ' An empty Align adds no alignment attributes, but padding from the parameters can
            ' still be appended below.
            If sAlign <> "" Then
                sAlignParts = Sys.Tools.StringFunctions.Split(sAlign, ";")
                ' Horizontal code 1 means left and 2 means right; 0 and every other value mean
                ' center.
                Select Case sAlignParts(0)
                    Case "1"
                        sHAlign = "Align='left'"
                    Case "2"
                        sHAlign = "Align='right'"
                    Case "0"
                        sHAlign = "Align='center'"
                    Case Else
                        sHAlign = "Align='center'"
                End Select
                ' Vertical code 1 means top and 2 means bottom; 0 and every other value mean
                ' middle. An Align value without a semicolon has no second part, so this index
                ' fails and the error goes to the handler below.
                Select Case sAlignParts(1)
                    Case "1"
                        sVAlign = "Valign='Top'"
                    Case "2"
                        sVAlign = "Valign='Bottom'"
                    Case "0"
                        sVAlign = "Valign='middle'"
                    Case Else
                        sVAlign = "Valign='middle'"
                End Select
                ' For "2;1" the result is " Align='right' Valign='Top' ", with spaces on both ends
                ' for splicing into a tag.
                sRetVal = " " & sHAlign & " " & sVAlign & " "

            End If

            sCellPadding = ToolFunctions.gsGetTagValue(sParams, "CellPadding")
            If sCellPadding <> "" Then
                Dim sCellPaddingStyle As String
                ' The padding is given in centimetres, and a decimal comma becomes a dot for CSS,
                ' so CellPadding "0,5" yields " Style=' PADDING:0.5cm;'".
                sCellPaddingStyle = " Style=' PADDING:" & Sys.Tools.StringFunctions.Replace(sCellPadding, ",", ".", True) & "cm;'"
                sRetVal = sRetVal + " " + sCellPaddingStyle + " "
            End If
        Catch ex As System.Exception
            ' Errors are written to the system event log with the message and then thrown again,
            ' so callers still see the failure.
            oClientInfo.LogSysEvent("Error in ASPPrint.gsGetDivAlign:" & Sys.Tools.StringFunctions.vbCrLf() & ex.Message)
            Throw ex
        End Try
        Return sRetVal
    End Function
End Class
