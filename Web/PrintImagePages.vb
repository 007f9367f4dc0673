Imports System.Collections.Specialized
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Web

''' <summary>
''' ie50/system/printvariants/getBarcode.aspx, the barcode images of 001's printouts ($BARCODES$..$BARCODEE$,
''' ToolFunctions.gsFillBarcodes): Barcode (the value, drawn as Code 128 with ZXing.Net), Width and Height in
''' pixels (missing: the barcode's own width, 60 pixels high). Answers a PNG image. The printout's images are
''' also fetched without a session (PDF conversion), so no login is asked.
''' </summary>
Public Class BarcodePage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        PrintImages.gWritePng(oContext, gabyRender(oContext.Request.QueryString))
    End Sub

    ''' <summary>The PNG of the barcode that the query values oParams describe.</summary>
    Public Shared Function gabyRender(ByVal oParams As NameValueCollection) As Byte()
        Dim oWriter As New ZXing.BarcodeWriter
        oWriter.Format = ZXing.BarcodeFormat.CODE_128
        oWriter.Options = New ZXing.Common.EncodingOptions With {.Width = PrintImages.glPixels(oParams("Width"), 0), .Height = PrintImages.glPixels(oParams("Height"), 60)}
        Using oBitmap As Bitmap = oWriter.Write(If(oParams("Barcode"), ""))
            Return PrintImages.gabyPng(oBitmap)
        End Using
    End Function
End Class

''' <summary>
''' ie50/system/printvariants/getTextImage.aspx, the text images of 001's printouts ($TEXTIMAGES$..$TEXTIMAGEE$,
''' ToolFunctions.gsFillTextImages): Text in Color (HTML colour, default black) with Font (family) and FontSize
''' (points, default 10) on a transparent image of Width × Heigth pixels (missing: the text's size); Flip turns
''' or mirrors the image (System.Drawing.RotateFlipType: 1 = 90°, 2 = 180°, 3 = 270°, 4-7 mirrored), the
''' size given being that of the turned image. Answers a PNG image; no login is asked (as getBarcode.aspx).
''' </summary>
Public Class TextImagePage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        PrintImages.gWritePng(oContext, gabyRender(oContext.Request.QueryString))
    End Sub

    ''' <summary>The PNG of the text image that the query values oParams describe.</summary>
    Public Shared Function gabyRender(ByVal oParams As NameValueCollection) As Byte()
        Dim sText As String = If(oParams("Text"), "")
        Dim oColor As Color = If(If(oParams("Color"), "") = "", Color.Black, ColorTranslator.FromHtml(oParams("Color")))
        Dim lFlip As Integer = PrintImages.glPixels(oParams("Flip"), 0) Mod 8
        Dim bTurned As Boolean = (lFlip Mod 2 = 1)
        Using oFont As New Font(If(If(oParams("Font"), "") = "", FontFamily.GenericSansSerif.Name, oParams("Font")), PrintImages.glPixels(oParams("FontSize"), 10), GraphicsUnit.Point)
            Dim oSize As SizeF
            Using oMeasure As New Bitmap(1, 1), oGraphics As Graphics = Graphics.FromImage(oMeasure)
                oSize = oGraphics.MeasureString(sText, oFont)
            End Using
            ' Drawn unturned: a turned image's width is the text's height.
            Dim lWidth As Integer = PrintImages.glPixels(oParams(If(bTurned, "Heigth", "Width")), CInt(Math.Ceiling(oSize.Width)))
            Dim lHeight As Integer = PrintImages.glPixels(oParams(If(bTurned, "Width", "Heigth")), CInt(Math.Ceiling(oSize.Height)))
            Using oBitmap As New Bitmap(Math.Max(lWidth, 1), Math.Max(lHeight, 1)), oGraphics As Graphics = Graphics.FromImage(oBitmap), oBrush As New SolidBrush(oColor)
                oGraphics.Clear(Color.Transparent)
                oGraphics.TextRenderingHint = TextRenderingHint.AntiAlias
                oGraphics.DrawString(sText, oFont, oBrush, 0, 0)
                oBitmap.RotateFlip(CType(lFlip, RotateFlipType))
                Return PrintImages.gabyPng(oBitmap)
            End Using
        End Using
    End Function
End Class

''' <summary>What the two image handlers share.</summary>
Friend Module PrintImages

    ''' <summary>The leading number of a size such as "120", "120px" or "12pt"; lDefault when there is none.</summary>
    Friend Function glPixels(ByVal sValue As String, ByVal lDefault As Integer) As Integer
        Dim lValue As Integer = CInt(Val(If(sValue, "")))
        Return If(lValue > 0, lValue, lDefault)
    End Function

    Friend Function gabyPng(ByVal oBitmap As Bitmap) As Byte()
        Using oStream As New IO.MemoryStream
            oBitmap.Save(oStream, ImageFormat.Png)
            Return oStream.ToArray()
        End Using
    End Function

    Friend Sub gWritePng(ByVal oContext As HttpContext, ByVal abyPng As Byte())
        oContext.Response.ContentType = "image/png"
        oContext.Response.BinaryWrite(abyPng)
    End Sub

End Module
