Imports Microsoft.VisualBasic

Namespace Global.dorrador.Sys.Tools

    ''' <summary>
    ''' String helpers of the framework. Files that import dorrador.Sys.Tools see these members instead of
    ''' the VB runtime functions of the same name, so each one accepts the VB call forms and behaves like
    ''' VB's; the Boolean flag of Replace/InStr/ReplaceFirst means binary comparison as the parts pass it:
    ''' True compares with case, False without; left out, it compares with case as VB does.
    ''' </summary>
    Public Module StringFunctions

        ''' <summary>
        ''' True gives Binary (case-sensitive); False gives Text, which ignores case using the
        ''' current culture's rules.
        ''' </summary>
        Private Function mnCompare(ByVal bBinaryCompare As Boolean) As CompareMethod
            Return If(bBinaryCompare, CompareMethod.Binary, CompareMethod.Text)
        End Function

        Public Function Replace(ByVal sExpression As String, ByVal sFind As String, ByVal sReplacement As String) As String
            Return Replace(sExpression, sFind, sReplacement, CompareMethod.Binary)
        End Function

        Public Function Replace(ByVal sExpression As String, ByVal sFind As String, ByVal sReplacement As String, ByVal bBinaryCompare As Boolean) As String
            Return Replace(sExpression, sFind, sReplacement, mnCompare(bBinaryCompare))
        End Function

        Public Function Replace(ByVal sExpression As String, ByVal sFind As String, ByVal sReplacement As String, ByVal nCompare As CompareMethod) As String
            ' These guards mean the result is "" for a null or empty expression and the expression
            ' unchanged for a null or empty find, so callers never get Nothing back.
            If sExpression Is Nothing OrElse sExpression = "" Then Return ""
            If sFind Is Nothing OrElse sFind = "" Then Return sExpression
            ' Start 1 and count -1 replace every occurrence in the whole string; a null
            ' replacement removes each match.
            Return Strings.Replace(sExpression, sFind, If(sReplacement, ""), 1, -1, nCompare)
        End Function

        ''' <summary>
        ''' As in VB's Replace, the result begins at lStart and drops the text before it, e.g.
        ''' Replace("abcabc", "a", "x", 4) gives "xbc"; lCount -1 means all occurrences.
        ''' </summary>
        Public Function Replace(ByVal sExpression As String, ByVal sFind As String, ByVal sReplacement As String, ByVal lStart As Integer, Optional ByVal lCount As Integer = -1, Optional ByVal nCompare As CompareMethod = CompareMethod.Binary) As String
            If sExpression Is Nothing OrElse sExpression = "" Then Return ""
            If sFind Is Nothing OrElse sFind = "" Then Return sExpression
            Return Strings.Replace(sExpression, sFind, If(sReplacement, ""), lStart, lCount, nCompare)
        End Function

        ''' <summary>Replace with a replacement of any type (numbers as files pass them), as text.</summary>
        Public Function Replace(ByVal sExpression As String, ByVal sFind As String, ByVal vntReplacement As Object) As String
            ' Numbers and other values are turned into text by gsCStr, then replaced with case,
            ' e.g. Replace("n=#", "#", 5) gives "n=5".
            Return Replace(sExpression, sFind, DataTypeFunctions.gsCStr(vntReplacement))
        End Function

        Public Function Replace(ByVal sExpression As String, ByVal sFind As String, ByVal vntReplacement As Object, Optional ByVal bBinaryCompare As Boolean = True) As String
            ' Converts the replacement to text, then takes the Boolean overload, so the flag is
            ' mapped through mnCompare.
            Return Replace(sExpression, sFind, DataTypeFunctions.gsCStr(vntReplacement), bBinaryCompare)
        End Function

        Public Function InStr(ByVal sString1 As String, ByVal sString2 As String) As Integer
            Return InStr(1, sString1, sString2, CompareMethod.Binary)
        End Function

        Public Function InStr(ByVal sString1 As String, ByVal sString2 As String, ByVal nCompare As CompareMethod) As Integer
            Return InStr(1, sString1, sString2, nCompare)
        End Function

        Public Function InStr(ByVal lStart As Integer, ByVal sString1 As String, ByVal sString2 As String, Optional ByVal bBinaryCompare As Boolean = True) As Integer
            Return InStr(lStart, sString1, sString2, mnCompare(bBinaryCompare))
        End Function

        ''' <summary>Like VB's InStr; a start below 1 searches from the beginning.</summary>
        Public Function InStr(ByVal lStart As Integer, ByVal sString1 As String, ByVal sString2 As String, ByVal nCompare As CompareMethod) As Integer
            ' Strings.InStr raises an error for a start below 1, so it is clamped, e.g. InStr(0,
            ' "abc", "b") searches from 1 and gives 2; null strings are searched as "".
            If lStart < 1 Then lStart = 1
            Return Strings.InStr(lStart, If(sString1, ""), If(sString2, ""), nCompare)
        End Function

        Public Function Mid(ByVal sString As String, ByVal lStart As Integer) As String
            ' A null string is read as "", so Mid of Nothing gives "" instead of raising.
            Return Strings.Mid(If(sString, ""), lStart)
        End Function

        Public Function Mid(ByVal sString As String, ByVal lStart As Integer, ByVal lLength As Integer) As String
            Return Strings.Mid(If(sString, ""), lStart, lLength)
        End Function

        Public Function Left(ByVal sString As String, ByVal lLength As Integer) As String
            Return Strings.Left(If(sString, ""), lLength)
        End Function

        Public Function Right(ByVal sString As String, ByVal lLength As Integer) As String
            Return Strings.Right(If(sString, ""), lLength)
        End Function

        ''' <summary>
        ''' Nothing counts as length 0.
        ''' </summary>
        Public Function Len(ByVal sString As String) As Integer
            Return If(sString, "").Length
        End Function

        Public Function Split(ByVal sExpression As String, Optional ByVal sDelimiter As String = " ", Optional ByVal lLimit As Integer = -1, Optional ByVal nCompare As CompareMethod = CompareMethod.Binary) As String()
            ' Splits on a single space unless a delimiter is given; lLimit -1 returns every piece.
            Return Strings.Split(sExpression, sDelimiter, lLimit, nCompare)
        End Function

        Public Function Trim(ByVal sString As String) As String
            Return Strings.Trim(sString)
        End Function

        Public Function UCase(ByVal sString As String) As String
            Return Strings.UCase(If(sString, ""))
        End Function

        Public Function LCase(ByVal sString As String) As String
            Return Strings.LCase(If(sString, ""))
        End Function

        Public Function Format(ByVal vntExpression As Object, Optional ByVal sStyle As String = "") As String
            Return Strings.Format(vntExpression, sStyle)
        End Function

        Public Function vbCrLf() As String
            ' A function rather than a constant, so code that reaches the VB constant through this
            ' module gets the same two characters.
            Return Constants.vbCrLf
        End Function


        ''' <summary>Encodes a text into letters and digits only (e.g. a database name into a folder name); the same text always gives the same result.</summary>
        Public Function gsEncryptString(ByVal sText As String) As String
            ' Each UTF-8 byte is XORed with a fixed byte and written as two uppercase hex digits,
            ' so the result is twice as long as the byte count, e.g. "A" (byte 41) gives "1B".
            Dim oResult As New Global.System.Text.StringBuilder
            For Each bByte As Byte In Global.System.Text.Encoding.UTF8.GetBytes(If(sText, ""))
                oResult.Append((bByte Xor &H5A).ToString("X2"))
            Next
            Return oResult.ToString()
        End Function

        ''' <summary>The text encoded for a URL query string value.</summary>
        Public Function gsEncodeStringURL(ByVal sText As String) As String
            ' HttpUtility.UrlEncode writes spaces as "+" and escapes other reserved characters as
            ' %xx; a null text is encoded as "".
            Return Global.System.Web.HttpUtility.UrlEncode(If(sText, ""))
        End Function

        ''' <summary>Replace for the first occurrence only (bBinaryCompare False: case-insensitive).</summary>
        Public Function ReplaceFirst(ByVal sExpression As String, ByVal sFind As String, ByVal vntReplacement As Object, Optional ByVal bBinaryCompare As Boolean = True) As String
            ' Nothing to search in or for: the expression is returned as is, with null read as "".
            If String.IsNullOrEmpty(sExpression) OrElse String.IsNullOrEmpty(sFind) Then Return If(sExpression, "")
            ' Ordinal comparison, not culture-aware; with bBinaryCompare False,
            ' ReplaceFirst("Abc", "a", "x", False) finds position 0 and gives "xbc".
            Dim lPos As Integer = sExpression.IndexOf(sFind, If(bBinaryCompare, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
            If lPos < 0 Then Return sExpression
            ' Joins the text before the match, the replacement and the rest after the match, e.g.
            ' ReplaceFirst("a-b-c", "-", "+") gives "a+b-c".
            Return sExpression.Substring(0, lPos) & CStr(If(vntReplacement, "")) & sExpression.Substring(lPos + sFind.Length)
        End Function

        ''' <summary>The inverse of gsEncryptString.</summary>
        Public Function gsDecryptString(ByVal sText As String) As String
            ' Every byte takes two hex digits, so an odd length cannot be decoded and gives "".
            If String.IsNullOrEmpty(sText) OrElse sText.Length Mod 2 <> 0 Then Return ""
            Dim abBytes(sText.Length \ 2 - 1) As Byte
            Try
                For i As Integer = 0 To abBytes.Length - 1
                    ' Reads two hex digits per byte and XORs them with the same fixed byte as
                    ' gsEncryptString, which restores the original byte; "1B" gives 41.
                    abBytes(i) = CByte(Convert.ToByte(sText.Substring(i * 2, 2), 16) Xor &H5A)
                Next
            Catch
                ' Any pair that is not valid hex makes the whole result "".
                Return ""
            End Try
            Return Global.System.Text.Encoding.UTF8.GetString(abBytes)
        End Function

    End Module

End Namespace
