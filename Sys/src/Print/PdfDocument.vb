Imports System.Diagnostics
Imports System.IO

Namespace Global.dorrador.Sys.Print.PdfDocument

    ''' <summary>
    ''' HTML to PDF. The HTML written with bWriteHTML is laid out on pages of the chosen format and
    ''' margins (cm) by Debian's wkhtmltopdf; gdGetHTMLHeight measures how high a piece of HTML
    ''' renders in a given width with wkhtmltoimage.
    ''' </summary>
    Public Class PDFDocument

        Public Enum wfEnumPageFormats
            A4_Portrait = 1
            PdfPageSize_A4 = 2
        End Enum

        ''' <summary>
        ''' Pixels per inch used to turn cm into px and back, with 2.54 cm per inch.
        ''' </summary>
        Private Const cdScreenDPI As Double = 96
        Private moHTML As New Text.StringBuilder

        Public PageFormat As wfEnumPageFormats = wfEnumPageFormats.A4_Portrait
        ''' <summary>
        ''' The page size is used only when both width and height are above 0; otherwise mbRender
        ''' asks wkhtmltopdf for A4 portrait.
        ''' </summary>
        Public dPageWidthCM As Decimal = 0
        Public dPageHeightCM As Decimal = 0
        ''' <summary>
        ''' Margins are in cm and reach wkhtmltopdf through msCm as -L, -R, -T and -B.
        ''' </summary>
        Public dPageLeftMargin As Decimal = 0
        Public dPageRightMargin As Decimal = 0
        Public dPageTopMargin As Decimal = 0
        Public dPageBottomMargin As Decimal = 0
        ''' <summary>Protected output: the PDF is encrypted against changes (qpdf) when it is written.</summary>
        Public bProtect As Boolean = False

        ''' <summary>The renderer embeds the fonts it uses; nothing to prepare.</summary>
        Public Function gbEmbedSystemFonts(ByVal oClientInfo As Object) As Boolean
            Return True
        End Function

        Public Function bWriteHTML(ByVal sHTML As String) As Boolean
            ' HTML piles up until bClear; oPDFStream and bSaveToFile each render everything
            ' appended so far.
            moHTML.Append(sHTML)
            Return True
        End Function

        Public Function bClear() As Boolean
            moHTML.Length = 0
            Return True
        End Function

        ''' <summary>The PDF of everything written so far.</summary>
        Public Function oPDFStream() As Byte()
            ' The PDF goes to a temporary file that Finally deletes even when rendering fails; a
            ' failed render yields an empty array rather than Nothing.
            Dim sPdf As String = Path.GetTempFileName()
            Try
                If Not mbRender(sPdf) Then Return New Byte() {}
                Return File.ReadAllBytes(sPdf)
            Finally
                File.Delete(sPdf)
            End Try
        End Function

        Public Function bSaveToFile(ByVal sPath As String) As Boolean
            ' sPath is mapped to a local path first, and the rendered file stays there.
            Return mbRender(Sys.FileObjects.FileSystem.gsLocalPath(sPath))
        End Function

        ''' <summary>Height in cm of sHTML rendered in a box dWidthCm wide.</summary>
        Public Function gdGetHTMLHeight(ByVal sHTML As String, ByVal dWidthCm As Decimal) As Double
            Dim sIn As String = Path.GetTempFileName() & ".htm"
            Dim sOut As String = Path.GetTempFileName() & ".png"
            ' The same pixel width goes to the div and to --width so lines wrap alike, e.g. 10 cm
            ' gives 10 / 2.54 * 96 = 377.95, rounded up to 378 px.
            Dim lWidthPx As Integer = CInt(Math.Ceiling(CDbl(dWidthCm) / 2.54 * cdScreenDPI))
            Try
                File.WriteAllText(sIn, "<html><head><meta charset='utf-8'></head><body style='margin:0'><div style='width:" & lWidthPx & "px'>" & sHTML & "</div></body></html>", Text.Encoding.UTF8)
                ' A failing tool makes the height 0.
                If Not mbRun("wkhtmltoimage", "-q --disable-smart-width --width " & lWidthPx & " -f png """ & sIn & """ """ & sOut & """") Then Return 0
                Using oImage As New FileStream(sOut, FileMode.Open, FileAccess.Read)
                    ' PNG: the height is the big-endian integer at byte 20 of the IHDR chunk
                    Dim abyHeader(23) As Byte
                    oImage.Read(abyHeader, 0, 24)
                    ' The height sits after the 8-byte signature, the chunk length, the type and
                    ' the 4-byte width, read most significant byte first.
                    Dim lHeight As Integer = (CInt(abyHeader(20)) << 24) Or (CInt(abyHeader(21)) << 16) Or (CInt(abyHeader(22)) << 8) Or abyHeader(23)
                    ' E.g. 756 px gives 756 / 96 * 2.54 = 20.0025 cm.
                    Return lHeight / cdScreenDPI * 2.54
                End Using
            Finally
                File.Delete(sIn)
                ' The image may not exist when wkhtmltoimage failed, so it is checked before
                ' deleting.
                If File.Exists(sOut) Then File.Delete(sOut)
            End Try
        End Function

        Private Function mbRender(ByVal sPdfPath As String) As Boolean
            Dim sIn As String = Path.GetTempFileName() & ".htm"
            Dim sArgs As String = "-q --encoding utf-8"
            Try
                File.WriteAllText(sIn, moHTML.ToString(), Text.Encoding.UTF8)
                ' Both sizes must be set; a single one is ignored.
                If dPageWidthCM > 0 AndAlso dPageHeightCM > 0 Then
                    sArgs &= " --page-width " & msCm(dPageWidthCM) & " --page-height " & msCm(dPageHeightCM)
                Else
                    sArgs &= " --page-size A4 --orientation Portrait"
                End If
                sArgs &= " -L " & msCm(dPageLeftMargin) & " -R " & msCm(dPageRightMargin) & " -T " & msCm(dPageTopMargin) & " -B " & msCm(dPageBottomMargin)
                If Not mbRun("wkhtmltopdf", sArgs & " """ & sIn & """ """ & sPdfPath & """") Then Return False
                If bProtect Then
                    Dim sPlain As String = sPdfPath & ".plain"
                    ' qpdf writes to a separate output, so the plain PDF is moved aside under a
                    ' ".plain" name first.
                    File.Move(sPdfPath, sPlain)
                    ' no user password, a random owner password: readable, not changeable
                    mbRun("qpdf", "--encrypt """" " & Guid.NewGuid().ToString("N") & " 256 --modify=none --extract=n -- """ & sPlain & """ """ & sPdfPath & """")
                    ' When qpdf wrote nothing, the plain PDF is moved back so the caller still
                    ' gets a file, unprotected.
                    If File.Exists(sPdfPath) Then File.Delete(sPlain) Else File.Move(sPlain, sPdfPath)
                End If
                ' Success is judged by the output file existing, since mbRun also accepts exit
                ' code 1.
                Return File.Exists(sPdfPath)
            Finally
                File.Delete(sIn)
            End Try
        End Function

        Private Shared Function msCm(ByVal dValue As Decimal) As String
            ' The invariant culture keeps "." as the decimal separator on any server culture: 1.5
            ' gives "1.5cm", 2 gives "2cm", 0.12345 gives "0.123cm".
            Return dValue.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "cm"
        End Function

        Private Shared Function mbRun(ByVal sProgram As String, ByVal sArgs As String) As Boolean
            Dim oStart As New ProcessStartInfo(sProgram, sArgs)
            oStart.UseShellExecute = False
            oStart.RedirectStandardError = True
            oStart.RedirectStandardOutput = True
            ' The Qt-based renderers are told to run without a display.
            oStart.EnvironmentVariables("QT_QPA_PLATFORM") = "offscreen"
            Using oProcess As Process = Process.Start(oStart)
                ' Both redirected streams are read to the end and discarded before waiting for the
                ' exit.
                oProcess.StandardOutput.ReadToEnd()
                oProcess.StandardError.ReadToEnd()
                oProcess.WaitForExit()
                ' Exit codes 0 and 1 both count as success; callers check for the output file
                ' where that matters.
                Return oProcess.ExitCode = 0 OrElse oProcess.ExitCode = 1
            End Using
        End Function

    End Class

End Namespace
