' Replaces the wfPrintTools COM component: a DHTML edit control on the server that the print engine
' asks how high a piece of HTML text renders in a given width. Here the HTML is laid out by
' wkhtmltoimage (through the framework's PDFDocument) at screen resolution.

Namespace Global.wfPrintTools

    Public Enum wfEnumMetric
        mtPixel = 0
        mtCentimeter = 1
        mtInch = 2
    End Enum

    Public Interface DHTMLEditTools
        Function bInitControl() As Boolean
        Function lGetDPI() As Short
        Function dCalculateTextHeight(ByVal sHTML As String, ByVal sWidth As String, ByVal nDPI As Short, ByVal nMetric As wfEnumMetric) As Double
    End Interface

    Public Class DHTMLEditToolsClass
        Implements DHTMLEditTools

        Private Const cnDPI As Short = 96
        Private moPdf As dorrador.Sys.Print.PdfDocument.PDFDocument

        Public Function bInitControl() As Boolean Implements DHTMLEditTools.bInitControl
            moPdf = New dorrador.Sys.Print.PdfDocument.PDFDocument
            Return True
        End Function

        Public Function lGetDPI() As Short Implements DHTMLEditTools.lGetDPI
            Return cnDPI
        End Function

        ''' <summary>Height of sHTML in a box sWidth wide ("12.5cm", "300px", "3in"), given back in nMetric.</summary>
        Public Function dCalculateTextHeight(ByVal sHTML As String, ByVal sWidth As String, ByVal nDPI As Short, ByVal nMetric As wfEnumMetric) As Double Implements DHTMLEditTools.dCalculateTextHeight
            Dim dWidthCm As Double
            Dim sValue As String = sWidth.Trim().ToLowerInvariant()
            If nDPI <= 0 Then nDPI = cnDPI
            If moPdf Is Nothing Then bInitControl()
            If sValue.EndsWith("cm") Then
                dWidthCm = mdNumber(sValue.Substring(0, sValue.Length - 2))
            ElseIf sValue.EndsWith("in") Then
                dWidthCm = mdNumber(sValue.Substring(0, sValue.Length - 2)) * 2.54
            Else
                dWidthCm = mdNumber(sValue.Replace("px", "")) / nDPI * 2.54
            End If
            Dim dHeightCm As Double = moPdf.gdGetHTMLHeight(sHTML, CDec(dWidthCm))
            Select Case nMetric
                Case wfEnumMetric.mtCentimeter : Return dHeightCm
                Case wfEnumMetric.mtInch : Return dHeightCm / 2.54
                Case Else : Return dHeightCm / 2.54 * nDPI
            End Select
        End Function

        Private Shared Function mdNumber(ByVal sValue As String) As Double
            Return Double.Parse(sValue.Trim().Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
