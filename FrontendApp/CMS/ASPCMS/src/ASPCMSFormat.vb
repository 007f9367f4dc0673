' Turns CMS format records from tdCMSFormats into CSS class names, HTML class and border
' attributes, and stylesheet text. msGetFormatInternal is the central decoder. sFormatStyle,
' bSaveFormatFile and sGetFormatStyle run it once per format ID and then read moFormats. That text
' accumulates every rule decoded on this instance and is never cleared. The collections cache
' decoded declarations and layout lookups per ID, so each format is read and appended at most once
' per instance. gsGetFormatsUsed works in reverse, pulling format names out of HTML in a form that
' sFormatStyle accepts.
Option Strict On
Option Explicit On 

Imports System.Runtime.InteropServices
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys

Public Class ASPCMSFormat

    ''' <summary>
    ''' Declaration text per format, keyed "Format:&lt;id&gt;". A stored value is never empty
    ''' because decoding starts from a single space, so a hit always skips a second decode and a
    ''' second append to moFormats.
    ''' </summary>
    Private mcolFormats As New Collection
    ''' <summary>
    ''' Font declaration text per format, stored under the same "Format:&lt;id&gt;" key as
    ''' mcolFormats.
    ''' </summary>
    Private mcolFont As New Collection
    ''' <summary>
    ''' Growing stylesheet text for every format decoded by this instance, in decode order. It is
    ''' only appended to, so each reader gets all rules added so far.
    ''' </summary>
    Private moFormats As New FastString
    ''' <summary>
    ''' Caches the layout-to-format lookups of lFormatID under "FormatID&lt;layoutID&gt;", including
    ''' the "0" stored for layouts that are not found.
    ''' </summary>
    Private mcolFormatIDs As New Collection
    ''' <summary>
    ''' HTML Border attribute text per format; msGetFormatInternal reads it back to build its return
    ''' value on both first and cached calls.
    ''' </summary>
    Private mcolBorders As New Collection
    ''' <summary>
    ''' Base class name for formats without an individual name; callers append the format ID to it
    ''' so the class names stay distinct.
    ''' </summary>
    Private msInternalName As String = "CMSFormat"

    ''' <summary>
    ''' Returns only the class attribute, after switching to the alternative format when one is
    ''' configured. A format ID of 0 gives an empty string. The matching CSS rule exists only if
    ''' msGetFormatInternal has decoded the ID that is actually used.
    ''' </summary>
    Public Function sGetFormat(ByVal oInfo As ASPCMSInfo, ByVal lFormatID As Integer) As String

        Dim lAltFormatID As Integer = 0
        Dim lFormatUsedID As Integer
        Dim sInternalName As String

        If lFormatID = 0 Then
            Return ""
        End If

        ' A nonzero result replaces the requested ID; 0 keeps it.
        lAltFormatID = ASPCMSFunctions.glGetAlternativeModeID(oInfo, lFormatID, ASPCMSFunctions.wfEnumAlternativeMode.wfAlternativeFormat)
        lFormatUsedID = 0
        sInternalName = String.Empty

        'Eigentlich kann das hier schon raus, wenn man sich die Tabel Alternativformate herschafft
        If lAltFormatID <> 0 Then
            lFormatUsedID = lAltFormatID
        Else
            lFormatUsedID = lFormatID
        End If

        ' The name is looked up for the alternative format, and the number appended comes
        ' from it as well. Format 5 with alternative 42, which has no individual name, gives
        ' "CMSFormat42".
        sInternalName = sGetInternalName(oInfo.oClientInfo, lFormatUsedID)
        If sInternalName = msInternalName Then
            sInternalName = sInternalName & CStr(lFormatUsedID)
        End If

        ' The trailing space lets callers concatenate the attribute straight into a tag.
        Return "Class=""" & sInternalName & """ "
    End Function
    ''' <summary>
    ''' Builds a class plus mouseover and mouseout handlers that swap between the &lt;name&gt;Mouse
    ''' and &lt;name&gt;Font classes written by msGetFormatInternal. Unlike sGetFormat, no
    ''' alternative format is looked up. For example, format 7 without an individual name gives
    ''' Class="CMSFormat7Font", and hovering sets CMSFormat7Mouse.
    ''' </summary>
    Public Function sGetFont(ByVal oInfo As ASPCMSInfo, ByVal lFormatID As Integer) As String
        Dim sInternalName As String
        Dim oFont As New FastString

        If lFormatID = 0 Then
            Return String.Empty
        End If

        sInternalName = sGetInternalName(oInfo.oClientInfo, lFormatID)
        If sInternalName = msInternalName Then
            sInternalName = sInternalName & CStr(lFormatID)
        End If
        oFont.bAppend(" Class=""" & sInternalName & "Font"" ")
        oFont.bAppend(" onmouseover=""this.className='" & sInternalName & "Mouse';"" ")
        oFont.bAppend(" onmouseout=""this.className='" & sInternalName & "Font';"" ")
        Return oFont.sString
    End Function
    ''' <summary>
    ''' Returns the FormatID of a layout and caches the answer per instance. A missing layout yields
    ''' the default "0", which converts to 0 and is cached, so it is not queried again.
    ''' </summary>
    Public Function lFormatID(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer) As Integer
        Dim sRetVal As String = "<NOFORMAT>"

        If mcolFormatIDs.bItemExists("FormatID" & lLayoutID) Then
            sRetVal = CStr(mcolFormatIDs.Item("FormatID" & lLayoutID))
        Else
            sRetVal = gsGetDBValue(oInfo.oClientInfo, "FormatID", "tdCMSLayouts", "LayoutID=" & lLayoutID, "0", wfEnumDataSources.wfCacheOnly)
            mcolFormatIDs.Add(sRetVal, "FormatID" & lLayoutID)
        End If

        Return DataTypeFunctions.glCInt(sRetVal)

    End Function
    ''' <summary>
    ''' sFormatIDs is a semicolon list of numeric IDs or individual names. "-1" leaves the filter
    ''' empty, as bSaveFormatFile does when reading every format. The style block includes the CMS's
    ''' CSSTag property and everything already in moFormats, not only the requested formats.
    ''' </summary>
    Public Function sFormatStyle(ByVal oInfo As ASPCMSInfo, sFormatIDs As String) As String
        Dim rs As FastRecordset = Nothing
        Dim sSQL As String
        Dim sStyleTags As String = String.Empty
        Dim oFormat As New FastString


        ' Read before the format rules so it is placed ahead of them inside the style block.
        sStyleTags = gsGetDBValue(oInfo.oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "CMSID=" & oInfo.sCMSID & " and PropertyName='CSSTag'", "", wfEnumDataSources.wfCacheOnly)

        sSQL = String.Empty

        ' Anstelle des alten Aufrufs der internen Funktion msGetFormatInternal kann hier die Formatdefinition direkt aus der Cache DB geholt werden
        If sFormatIDs <> "-1" Then
            If Not String.IsNullOrEmpty(sFormatIDs) Then
                ' Mehrere FormatIDs
                Dim sFormatIDsFinal As String = String.Empty
                ' For example, "12;Header;xyz" with Header stored as format 5 and xyz unknown
                ' becomes "12,5" and then the filter FormatID IN (12,5).
                Dim arrFormat() As String = StringFunctions.Split(sFormatIDs, ";")

                For Each sFormatid As String In arrFormat
                    ' Entries that do not convert to a nonzero number are treated as individual
                    ' names. A name that is not found returns "" and is dropped.
                    If DataTypeFunctions.glCInt(sFormatid) = 0 Then
                        '  Format über individualnamen suchen
                        sFormatid = gsGetDBValue(oInfo.oClientInfo, "FormatID", "tdCMSFormats", "NameIndividual=" & DataTools.gsStr2Sql(sFormatid), "", wfEnumDataSources.wfCacheOnly)
                    End If
                    If Not String.IsNullOrEmpty(sFormatid) Then
                        sFormatIDsFinal = sFormatIDsFinal & sFormatid & ","
                    End If
                Next

                If Not String.IsNullOrEmpty(sFormatIDsFinal) Then
                    ' Removes the trailing comma left by the loop.
                    sFormatIDsFinal = StringFunctions.Mid(sFormatIDsFinal, 1, sFormatIDsFinal.Length - 1)
                    sSQL = "FormatID IN (" & sFormatIDsFinal & ")"
                Else
                    ' A condition that matches no rows, so an empty or fully unresolved list adds
                    ' no new format rules.
                    sSQL = "1=2"
                End If

            Else : sSQL = "1=2"
            End If
        End If

        rs = gfrsGetFastRecordset(oInfo.oClientInfo, "FormatID", "tdCMSFormats", sSQL, "", "", wfEnumDataSources.wfCacheOnly)

        ' Decode defined formats...
        While Not rs.EOF
            ' Each call appends that format's rules to moFormats unless the format is already
            ' cached on this instance.
            msGetFormatInternal(oInfo, rs.Item(0).lValue)
            rs.MoveNext()
        End While
        rs.Close()

        ' Now verify if we have anything defined...
        ' No -> Return empty string
        If String.IsNullOrEmpty(sStyleTags) AndAlso String.IsNullOrEmpty(moFormats.sString) Then
        Else
            oFormat.bAppend("<STYLE type=" & Chr(34) & "text/css" & Chr(34) & ">")
            oFormat.bAppend(sStyleTags)
            oFormat.bAppend(moFormats.sString)
            oFormat.bAppend("</STYLE>")
        End If
        Return oFormat.sString
    End Function

    ''' <summary>
    ''' Passes "-1" so no filter is applied and every format is decoded.
    ''' </summary>
    Public Function sFormatStyle(ByVal oInfo As ASPCMSInfo) As String

        Return sFormatStyle(oInfo, "-1")

    End Function

    ''' <summary>
    ''' Decodes every format into this instance's moFormats and writes the result, preceded by the
    ''' CSSTag memo, to a CSS file. The file sits under the document path in a folder named by the
    ''' encrypted current database name. Any exception is logged and the method returns False.
    ''' </summary>
    Public Function bSaveFormatFile(ByVal oClientInfo As ClientInfo) As Boolean

        Dim oInfo As New ASPCMSInfo
        Dim oCMSFormat As New ASPCMSFormat
        Dim oFile As dorrador.Sys.FileObjects.FileWriter

        Try

            oInfo.oClientInfo = oClientInfo
            Dim rs As Recordset = grsGetDBRecordset(oClientInfo, "FormatID", "tdCMSFormats", "", "", "", wfEnumDataSources.wfCacheOnly)
            While Not rs.EOF
                msGetFormatInternal(oInfo, rs.Item("FormatID").lValue)
                rs.MoveNext()
            End While
            rs.Close()

            ' Unlike sFormatStyle, this reads PropertyMemo instead of PropertyValue and applies no
            ' CMSID condition.
            Dim sLayoutStyleTags As String = gsGetDBValue(oInfo.oClientInfo, "PropertyMemo", "tdCMSGeneralProperties", " PropertyName='CSSTag'", "", wfEnumDataSources.wfCacheOnly)

            Dim sAllStyle As String = moFormats.sString
            sAllStyle = sLayoutStyleTags & sAllStyle

            ' Verzeichniss prüfen
            FileObjects.FileSystem.gbCreateFolder(oClientInfo.sDocPath & "\" & StringFunctions.gsEncryptString(oClientInfo.oClientProperties.sCurrentDatabase(False)) & "\")
            ' Both folder levels are created, parent first, before the file is created inside the
            ' deeper one.
            FileObjects.FileSystem.gbCreateFolder(oClientInfo.sDocPath & "\" & StringFunctions.gsEncryptString(oClientInfo.oClientProperties.sCurrentDatabase(False)) & "\Webshop\")
            oFile = FileObjects.FileSystem.CreateTextFile(oClientInfo.sDocPath & "\" & StringFunctions.gsEncryptString(oClientInfo.oClientProperties.sCurrentDatabase(False)) & "\Webshop\CMSStype.css", True)

            oFile.Write(sAllStyle)
            oFile.Close()

            Return True
        Catch ex As Exception
            BasicFunctions.LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.wfError, 0)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Decodes one format, but returns the whole accumulated moFormats, including rules from
    ''' earlier calls on this instance. If the ID is already cached, nothing new is appended.
    ''' </summary>
    Public Function sGetFormatStyle(ByVal oClientInfo As ClientInfo, ByVal lFormatID As Integer) As String

        Dim oInfo As New ASPCMSInfo

        oInfo.oClientInfo = oClientInfo
        msGetFormatInternal(oInfo, lFormatID)

        Return moFormats.sString

    End Function

    ''' <summary>
    ''' On the first call for an ID, reads the format row and builds three declaration sets: the
    ''' base class, a &lt;name&gt;Mouse hover class and a &lt;name&gt;Font class. These are appended
    ''' to moFormats together with the style-tag rules. It returns the class attribute plus the HTML
    ''' Border attribute. ID 0 and any exception give "".
    ''' </summary>
    Private Function msGetFormatInternal(ByVal oInfo As ASPCMSInfo, _
                                         ByVal lFormatID As Integer) As String
        Dim sFormat As String = ""
        Dim sFont As String = ""
        Dim sBorder As String = ""
        Dim sFontMouse As String = ""
        Dim sFormatName As String
        Dim oFormats As Recordset

        If lFormatID = 0 Then
            Return ""
        End If

        ' A cache hit leaves sFormat non-empty, so the whole decode block below is skipped.
        If mcolFormats.bItemExists("Format:" & lFormatID) Then
            sFormat = CStr(mcolFormats.Item("Format:" & lFormatID))
        End If

        Try
            sFormatName = sGetInternalName(oInfo.oClientInfo, lFormatID)
            If sFormatName = msInternalName Then
                sFormatName = sFormatName & CStr(lFormatID)
            End If

            If String.IsNullOrEmpty(sFormat) Then
                ' The single space makes sure even a format with no row is cached as decoded.
                sFormat = " "
                oFormats = grsGetDBRecordsetCache(oInfo.oClientInfo, "*", "tdCMSFormats", "FormatID=" & lFormatID, "", "", wfEnumDataSources.wfCacheOnly)
                If Not oFormats.EOF Then
                    ' A background colour takes priority; the repeat mode is written only when no
                    ' colour is set.
                    If Not String.IsNullOrEmpty(oFormats.Fields("Backgroundcolor").sValue) Then
                        sFormat = sFormat & " BACKGROUND-COLOR:" & oFormats.Fields("Backgroundcolor").sValue & ";"
                    Else
                        Select Case oFormats.Fields("Repeat").lValue

                            Case wfEnumBackgroundImageRepeat.wfBackgroundImageRepeat
                                sFormat = sFormat & " background-repeat:repeat;"
                            Case wfEnumBackgroundImageRepeat.wfBackgroundImageNoRepeat
                                sFormat = sFormat & " background-repeat:no-repeat;"
                            Case wfEnumBackgroundImageRepeat.wfBackgroundImageRepeatX
                                sFormat = sFormat & " background-repeat:repeat-x;"
                            Case wfEnumBackgroundImageRepeat.wfBackgroundImageRepeatY
                                sFormat = sFormat & " background-repeat:repeat-y;"
                        End Select
                    End If
                    If Not String.IsNullOrEmpty(oFormats.Fields("FontFamily").sValue) Then
                        sFormat = sFormat & " FONT-FAMILY:" & oFormats.Fields("FontFamily").sValue & ";"
                    End If
                    ' An empty or "0" font size means unset, and no FONT-SIZE is written.
                    If Not String.IsNullOrEmpty(oFormats.Fields("FontSize").sValue) AndAlso oFormats.Fields("FontSize").sValue <> "0" Then
                        sFormat = sFormat & " FONT-SIZE:" & oFormats.Fields("FontSize").sValue & "pt;"
                        Select Case oFormats.Fields("FontSize").lValue
                            Case 8
                                sFont = sFont & " SIZE=1 "
                            Case 10
                                sFont = sFont & " SIZE=2 "
                            Case 12
                                sFont = sFont & " SIZE=3 "
                            Case 14
                                sFont = sFont & " SIZE=4 "
                            Case 18
                                sFont = sFont & " SIZE=5 "
                            Case 24
                                sFont = sFont & " SIZE=6 "
                            Case 36
                                sFont = sFont & " SIZE=7 "

                        End Select
                    End If
                    ' Tri-state flag: "-1" forces bold, "1" forces normal, and any other value
                    ' writes nothing, so the property is inherited. Italic and Underline follow
                    ' the same rule.
                    If oFormats.Fields("Bold").sValue = "-1" Then
                        sFormat = sFormat & " FONT-WEIGHT:BOLD;"
                    ElseIf oFormats.Fields("Bold").sValue = "1" Then
                        sFormat = sFormat & " FONT-WEIGHT:normal;"
                    End If
                    If oFormats.Fields("Italic").sValue = "-1" Then
                        sFormat = sFormat & " FONT-STYLE:ITALIC;"
                    ElseIf oFormats.Fields("Italic").sValue = "1" Then
                        sFormat = sFormat & " FONT-STYLE:normal;"
                    End If
                    If oFormats.Fields("Underline").sValue = "-1" Then
                        sFormat = sFormat & " TEXT-DECORATION:UNDERLINE;"
                    ElseIf oFormats.Fields("Underline").sValue = "1" Then
                        sFormat = sFormat & " TEXT-DECORATION:NONE;"
                    End If
                    If Not String.IsNullOrEmpty(oFormats.Fields("FontColor").sValue) Then
                        sFormat = sFormat & " COLOR:" & oFormats.Fields("FontColor").sValue & ";"
                        sFont = sFont & " COLOR=" & oFormats.Fields("FontColor").sValue & " "
                    End If
                    ' The Font class copies the declarations built so far, before the border and
                    ' user format are added. It adds TEXT-DECORATION:NONE when no decoration was
                    ' set; for example, Underline 0 gives a Font rule without underline.
                    sFont = sFormat
                    If StringFunctions.InStr(-1, sFont, "TEXT-DECORATION:", True) = 0 Then
                        sFont = sFont & " TEXT-DECORATION:NONE;"
                    End If
                    ' For example, Border 2 adds "border-style:solid; border-width:2px;" to the
                    ' CSS and returns " Border=2 " as the HTML attribute.
                    If oFormats.Fields("Border").lValue <> 0 Then
                        sFormat = sFormat & " border-style:solid; border-width:" & oFormats.Fields("Border").sValue & "px;"
                        sBorder = " Border=" & oFormats.Fields("Border").sValue & " "
                    Else
                        sFormat = sFormat & " border-style:none;"
                        sBorder = " Border=0 "
                    End If
                    If Not String.IsNullOrEmpty(oFormats.Fields("BorderColor").sValue) Then
                        sFormat = sFormat & " BORDER-COLOR:" & oFormats.Fields("BorderColor").sValue & ";"
                    End If

                    If oFormats.Fields("BorderCollapse").sValue.Length > 0 Then
                        sFormat = sFormat & "border-collapse:" & oFormats.Fields("BorderCollapse").sValue & ";"
                    End If

                    ' Appended verbatim as the last declarations of the base class.
                    If Not String.IsNullOrEmpty(oFormats.Fields("UserFormat").sValue) Then
                        ' Generic format appended
                        sFormat = sFormat & oFormats.Fields("UserFormat").sValue
                    End If

                    ' Definitions for mouse events
                    If oFormats.Fields("MouseChangeFont").bValue Then
                        If Not String.IsNullOrEmpty(oFormats.Fields("MouseFontFamily").sValue) Then
                            sFontMouse = sFontMouse & " FONT-FAMILY:" & oFormats.Fields("MouseFontFamily").sValue & ";"
                        End If
                        If Not String.IsNullOrEmpty(oFormats.Fields("MouseFontSize").sValue) AndAlso oFormats.Fields("MouseFontSize").sValue <> "0" Then
                            sFontMouse = sFontMouse & " FONT-SIZE:" & oFormats.Fields("MouseFontSize").sValue & "pt;"
                        End If
                    Else
                        If Not String.IsNullOrEmpty(oFormats.Fields("FontFamily").sValue) Then
                            sFontMouse = sFontMouse & " FONT-FAMILY:" & oFormats.Fields("FontFamily").sValue & ";"
                        End If
                        If Not String.IsNullOrEmpty(oFormats.Fields("FontSize").sValue) AndAlso oFormats.Fields("FontSize").sValue <> "0" Then
                            sFontMouse = sFontMouse & " FONT-SIZE:" & oFormats.Fields("FontSize").sValue & "pt;"
                        End If
                    End If

                    If oFormats.Fields("MouseChangeColor").bValue Then
                        If Not oFormats.Fields("MouseFontColor").sValue = "" Then
                            sFontMouse = sFontMouse & " COLOR:" & oFormats.Fields("MouseFontColor").sValue & ";"
                        End If
                    Else
                        If Not String.IsNullOrEmpty(oFormats.Fields("FontColor").sValue) Then
                            sFontMouse = sFontMouse & " COLOR:" & oFormats.Fields("FontColor").sValue & ";"
                        End If
                    End If

                    If oFormats.Fields("MouseChangeFontDetail").bValue Then
                        If oFormats.Fields("MouseBold").sValue = "-1" Then
                            sFontMouse = sFontMouse & " FONT-WEIGHT:BOLD;"
                        End If
                        If oFormats.Fields("MouseItalic").sValue = "-1" Then
                            sFontMouse = sFontMouse & " FONT-STYLE:ITALIC;"
                        End If
                        If oFormats.Fields("MouseUnderline").sValue = "-1" Then
                            sFontMouse = sFontMouse & " TEXT-DECORATION:UNDERLINE;"
                        Else : sFontMouse = sFontMouse & " TEXT-DECORATION:NONE;"
                        End If
                    Else
                        If oFormats.Fields("Bold").sValue = "-1" Then
                            sFontMouse = sFontMouse & " FONT-WEIGHT:BOLD;"
                        End If
                        If oFormats.Fields("Italic").sValue = "-1" Then
                            sFontMouse = sFontMouse & " FONT-STYLE:ITALIC;"
                        End If
                        If oFormats.Fields("Underline").sValue = "-1" Then
                            sFontMouse = sFontMouse & " TEXT-DECORATION:UNDERLINE;"
                        Else : sFontMouse = sFontMouse & " TEXT-DECORATION:NONE;"
                        End If
                    End If
                Else
                    ' A missing row still produces a cached, empty rule set with Border=0, so
                    ' later calls return a consistent attribute.
                    sBorder = " Border=0 "

                End If
                ' The three collections are filled together under the same key, which keeps them
                ' in step. A duplicate key would raise an error, and the Catch would return "".
                mcolFormats.Add(sFormat, "Format:" & lFormatID)
                mcolFont.Add(sFont, "Format:" & lFormatID)
                mcolBorders.Add(sBorder, "Format:" & lFormatID)

                ' Rule order is .name, then .nameMouse, then .nameFont (only when non-empty), then
                ' the style-tag rules.
                moFormats.bAppend("." & sFormatName)
                moFormats.bAppend("{" & sFormat & "}")
                moFormats.bAppend("." & sFormatName & "Mouse")
                moFormats.bAppend("{" & sFontMouse & "}")
                If sFont <> "" Then
                    moFormats.bAppend("." & sFormatName & "Font")
                    moFormats.bAppend("{" & sFont & "}")
                End If

                Dim sAdditionalFormatStyle As String = msGetFormatInternalStyle(oInfo, lFormatID, sFormatName)

                If sAdditionalFormatStyle.Length > 0 Then
                    moFormats.bAppend(sAdditionalFormatStyle)
                End If

                oFormats.Close()
            End If

            ' The border text comes from the cache, so a cached call returns the same attribute as
            ' the first one. For example, Class="CMSFormat7"  Border=2.
            Return "Class=" & Chr(34) & sFormatName & Chr(34) & " " & CStr(mcolBorders.Item("Format:" & lFormatID)) & " "

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Builds one rule per row of tdCMSStyles, left-joined to that format's overrides; isnull uses
    ''' the override when present and otherwise the style default. For example, StyleTag "H1" with
    ''' the name CMSFormat7 gives "H1.CMSFormat7{...}". Every rule gets a transparent background and
    ''' ends with the Custom text. Errors give an empty string.
    ''' </summary>
    Private Shared Function msGetFormatInternalStyle(ByVal oInfo As ASPCMSInfo,
                                                     ByVal lFormatID As Integer,
                                                     ByVal sFormatName As String) As String

        Dim sSQL As New FastString
        Dim oStyles As Recordset

        Try

            ' The join is passed as the table argument, with no filter, so every style is
            ' returned.
            oStyles = grsGetDBRecordset(oInfo.oClientInfo, "isnull(fs.FontFamily,s.FontFamily) as FontFamily, " &
                                        "isnull(fs.FontSize,s.FontSize) as FontSize, " &
                                        "isnull(fs.FontColor,s.FontColor) as FontColor, " &
                                        "isnull(fs.Bold,s.Bold) as Bold, " &
                                        "isnull(fs.Italic,s.Italic) as Italic, " &
                                        "isnull(fs.Underline,s.Underline) as Underline, " &
                                        "isnull(fs.Custom,s.Custom) as Custom, s.StyleTag",
                "tdCMSStyles s LEFT JOIN tdCMSFormatStyles fs ON fs.StyleID=s.StyleID AND fs.FormatID=" & DataTypeFunctions.gsCStr(lFormatID), "", "", "", wfEnumDataSources.wfCacheOnly)

            ' With no styles there are no rules to add.
            If oStyles.RecordCount = 0 Then
                oStyles.Close()
                Return String.Empty
            End If

            While Not oStyles.EOF
                sSQL.bAppend(oStyles.Fields("StyleTag").sValue & "." & sFormatName & "{")
                If Not String.IsNullOrEmpty(oStyles.Fields("FontFamily").sValue) Then
                    sSQL.bAppend(" FONT-FAMILY:" & oStyles.Fields("FontFamily").sValue & ";")
                End If
                If Not String.IsNullOrEmpty(oStyles.Fields("FontSize").sValue) AndAlso oStyles.Fields("FontSize").sValue <> "0" Then
                    sSQL.bAppend(" FONT-SIZE:" & oStyles.Fields("FontSize").sValue & "pt;")
                End If
                If oStyles.Fields("Bold").sValue = "-1" Then
                    sSQL.bAppend(" FONT-WEIGHT:BOLD;")
                End If
                If oStyles.Fields("Italic").sValue = "-1" Then
                    sSQL.bAppend(" FONT-STYLE:ITALIC;")
                End If
                If oStyles.Fields("Underline").sValue = "-1" Then
                    sSQL.bAppend(" TEXT-DECORATION:UNDERLINE;")
                Else : sSQL.bAppend(" TEXT-DECORATION:NONE;")
                End If
                If Not String.IsNullOrEmpty(oStyles.Fields("FontColor").sValue) Then
                    sSQL.bAppend(" COLOR:" & oStyles.Fields("FontColor").sValue & ";")
                End If

                sSQL.bAppend(" background-color:transparent;")
                sSQL.bAppend(oStyles.Fields("Custom").sValue)
                sSQL.bAppend("}")
                oStyles.MoveNext()
            End While
            oStyles.Close()

            Return sSQL.sString

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' The SQL CASE returns the individual name when it is non-empty and otherwise the base name;
    ''' the default "CMSFormat" covers a missing row. Callers append the ID when the result equals
    ''' the base name, and that also happens for an individual name that is literally the base name.
    ''' </summary>
    Private Function sGetInternalName(ByVal oClientInfo As ClientInfo,
                                      ByVal lFormatID As Integer) As String

        Return gsGetDBValue(oClientInfo, "CASE WHEN LEN(NameIndividual) > 0 THEN NameIndividual ELSE '" & msInternalName & "' END", "tdCMSFormats", "FormatID=" & lFormatID, "CMSFormat", wfEnumDataSources.wfCacheOnly)

    End Function

    ''' <summary>
    ''' Same naming rule as sFormatStyle and sGetFont, but read through gsGetDBValueCache, so the
    ''' result matches the class names in the generated CSS.
    ''' </summary>
    Public Function sGetClassName(ByVal oClientInfo As ClientInfo, ByVal lFormatID As Integer) As String
        Dim sFormatName As String

        sFormatName = gsGetDBValueCache(oClientInfo, "CASE WHEN LEN(NameIndividual) > 0 THEN NameIndividual ELSE '" & msInternalName & "' END", "tdCMSFormats", "FormatID=" & lFormatID, "CMSFormat", wfEnumDataSources.wfCacheOnly)
        If sFormatName = msInternalName Then
            sFormatName = sFormatName & CStr(lFormatID)
        End If

        Return sFormatName
    End Function

    ''' <summary>
    ''' Scans HTML for class= values, strips "CMSFormat", "Font" and quotes, and returns the
    ''' distinct names joined by semicolons. For example, class="CMSFormat7Font" gives "7", and an
    ''' individual name stays a name, which sFormatStyle accepts.
    ''' </summary>
    Public Function gsGetFormatsUsed(ByVal oClientInfo As ClientInfo, ByVal sHtml As String) As String
        Dim sRetVal As String = String.Empty
        Dim sFormatName As String = String.Empty
        Dim lStartBrackets As Integer
        Dim lEndBrackets As Integer
        Dim lEndTag As Integer
        Dim lPos As Integer = -1

        lStartBrackets = -1
        lEndBrackets = -1
        lEndTag = -1


        ' Removes the opening quote so each value ends at the next quote or '>'. For example,
        ' class="CMSFormat7" becomes class=CMSFormat7".
        sHtml = StringFunctions.Replace(sHtml, "class=" & Chr(34), "class=", False)

        Do
            ' A result of 0 means there are no more matches and ends the loop.
            lStartBrackets = StringFunctions.InStr(lStartBrackets, sHtml, "class=", False)

            If Not lStartBrackets = 0 Then
                lEndBrackets = StringFunctions.InStr(lStartBrackets, sHtml, Chr(34), False)
                lEndTag = StringFunctions.InStr(lStartBrackets, sHtml, ">", False)
                ' Values without a closing quote before the tag end are cut at '>'.
                If lEndTag <> 0 AndAlso lEndTag < lEndBrackets Then
                    lEndBrackets = lEndTag
                End If
                If Not lEndBrackets = 0 Then
                    ' FormatName herauskratzen
                    sFormatName = StringFunctions.Mid(sHtml, lStartBrackets + 6, lEndBrackets - lStartBrackets - 6)
                    sFormatName = StringFunctions.Replace(sFormatName, Chr(34), String.Empty, False)
                    sFormatName = StringFunctions.Replace(sFormatName, "CMSFormat", String.Empty, False)
                    sFormatName = StringFunctions.Replace(sFormatName, "Font", String.Empty, False)
                    sFormatName = StringFunctions.Trim(sFormatName)
                    'Schauen ob im string schon vorhanden ist
                    If StringFunctions.InStr(-1, sRetVal, "$" & sFormatName & "$", False) = 0 Then
                        sRetVal = sRetVal & "$" & sFormatName & "$" & ";"
                    End If
                End If
                ' Moves one position past the current match so the next search finds the following
                ' attribute.
                lStartBrackets = lStartBrackets + 1
            End If
        Loop Until lStartBrackets = 0

        If Not String.IsNullOrEmpty(sRetVal) Then
            ' Drops the trailing semicolon and the $ markers; for example, "$7$;$12$;" becomes
            ' "7;12".
            sRetVal = StringFunctions.Mid(sRetVal, 1, sRetVal.Length - 1)
            sRetVal = StringFunctions.Replace(sRetVal, "$", String.Empty, True)
        End If
        Return sRetVal
    End Function

End Class
