Imports System.Globalization

Namespace Global.dorrador.Sys.Eval

    ''' <summary>
    ''' Evaluates an arithmetic expression in decimal numbers: + - * / ^, unary signs and
    ''' parentheses, with "." as the decimal separator. A malformed expression throws.
    ''' </summary>
    Public Class EvalFunctions
        Private msExpr As String
        ''' <summary>
        ''' Parse state shared by the recursive methods; Evaluate resets both before each run.
        ''' </summary>
        Private mlPos As Integer

        Public Function Evaluate(ByVal sExpression As String) As Object
            msExpr = If(sExpression, "")
            mlPos = 0
            ' Precedence comes from the call chain: mcExpression handles + and -, mcTerm * and /,
            ' mcPower ^, mcFactor signs, parentheses and numbers; "2+3*4" gives 14.
            Dim cResult As Decimal = mcExpression()
            mSkipBlanks()
            ' Input left after a complete expression is an error, e.g. "1 2" stops after 1 and
            ' throws at the 2.
            If mlPos < msExpr.Length Then Throw New FormatException("Unerwartetes Zeichen '" & msExpr(mlPos) & "' an Position " & (mlPos + 1))
            Return cResult
        End Function

        Private Function mcExpression() As Decimal
            Dim cValue As Decimal = mcTerm()
            Do
                mSkipBlanks()
                If mbTake("+"c) Then
                    cValue += mcTerm()
                ElseIf mbTake("-"c) Then
                    cValue -= mcTerm()
                Else
                    Return cValue
                End If
            Loop
        End Function

        Private Function mcTerm() As Decimal
            Dim cValue As Decimal = mcPower()
            Do
                mSkipBlanks()
                If mbTake("*"c) Then
                    cValue *= mcPower()
                ElseIf mbTake("/"c) Then
                    ' Decimal division by zero throws DivideByZeroException.
                    cValue /= mcPower()
                Else
                    Return cValue
                End If
            Loop
        End Function

        Private Function mcPower() As Decimal
            Dim cValue As Decimal = mcFactor()
            mSkipBlanks()
            ' Recursing into mcPower makes ^ right-associative: "2^3^2" is 2^9 = 512. The power is
            ' computed in Double, and a result too large for Decimal makes CDec throw.
            If mbTake("^"c) Then cValue = CDec(Math.Pow(CDbl(cValue), CDbl(mcPower())))
            Return cValue
        End Function

        Private Function mcFactor() As Decimal
            mSkipBlanks()
            ' Signs bind tighter than ^ because they are read in mcFactor: "-2^2" gives 4.
            If mbTake("-"c) Then Return -mcFactor()
            If mbTake("+"c) Then Return mcFactor()
            If mbTake("("c) Then
                Dim cValue As Decimal = mcExpression()
                mSkipBlanks()
                If Not mbTake(")"c) Then Throw New FormatException("')' fehlt")
                Return cValue
            End If
            Dim lStart As Integer = mlPos
            Do While mlPos < msExpr.Length AndAlso (Char.IsDigit(msExpr(mlPos)) OrElse msExpr(mlPos) = "."c)
                mlPos += 1
            Loop
            If lStart = mlPos Then Throw New FormatException("Zahl erwartet an Position " & (mlPos + 1))
            ' Only digits and dots are scanned and parsed with the invariant culture, so "1.5"
            ' parses, "1.2.3" makes Parse throw, and "1e3" reads 1 and then fails on the leftover
            ' "e3".
            Return Decimal.Parse(msExpr.Substring(lStart, mlPos - lStart), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture)
        End Function

        Private Sub mSkipBlanks()
            Do While mlPos < msExpr.Length AndAlso Char.IsWhiteSpace(msExpr(mlPos))
                mlPos += 1
            Loop
        End Sub

        Private Function mbTake(ByVal cWanted As Char) As Boolean
            If mlPos < msExpr.Length AndAlso msExpr(mlPos) = cWanted Then
                mlPos += 1
                Return True
            End If
            Return False
        End Function
    End Class

End Namespace
