' Stand-in replacing SQL Server for this program: translates the T-SQL the program sends into
' SQLite's SQL (tokens, statement splitting, and the rewrites SQL Server's dialect needs).
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Friend Enum TokKind
    Word        ' identifier or keyword
    QIdent      ' [name] or "name"
    Str         ' 'text' or N'text'
    Num
    Var         ' @name, @@name
    Op
    Group       ' ( ... )
    CaseGroup   ' CASE ... END
    Raw         ' emitted as is
End Enum

Friend Class Tok

    Public Kind As TokKind
    Public Text As String
    Public Children As List(Of Tok)
    Public Collate As Boolean   ' a text literal compared under SQL Server's collation

    Public Sub New(ByVal lKind As TokKind, ByVal sText As String, Optional ByVal cChildren As List(Of Tok) = Nothing)
        Kind = lKind : Text = sText : Children = cChildren
    End Sub

    Public Function IsWord(ByVal ParamArray asWords() As String) As Boolean
        If Kind <> TokKind.Word Then Return False
        If asWords.Length = 0 Then Return True
        For Each s In asWords
            If String.Equals(Text, s, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function IsOp(ByVal s As String) As Boolean
        Return Kind = TokKind.Op AndAlso Text = s
    End Function

    ' name of an identifier token (word or quoted)
    Public ReadOnly Property IsIdent As Boolean
        Get
            Return Kind = TokKind.QIdent OrElse (Kind = TokKind.Word AndAlso Not Translator.gbIsKeyword(Text))
        End Get
    End Property

End Class

' One translated statement of a batch.
Friend Class Statement
    Public msKind As String = "SQL"
    Public msSql As String = ""
    Public msArg As String = ""
    Public msArg2 As String = ""
    Public mbFlag As Boolean
    Public mlCurCmd As Integer
    Public mcDatabases As New List(Of String)
    Public mcVariables As New List(Of String)
    Public mbSysDatabases As Boolean
    Public mcCatalogs As New List(Of String)
    Public mcTypeHints As New List(Of String)   ' per result column: the type of a CAST/CONVERT item
End Class

Partial Friend Class Translator

    Private Shared ReadOnly gcKeywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "AS", "ON", "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS",
        "IS", "IN", "LIKE", "BETWEEN", "ESCAPE", "EXISTS", "WHEN", "THEN", "ELSE", "END", "CASE", "ORDER", "GROUP", "BY",
        "HAVING", "SET", "VALUES", "INTO", "UNION", "ALL", "DISTINCT", "TOP", "ASC", "DESC", "LIMIT", "INSERT", "UPDATE",
        "DELETE", "WITH", "PERCENT", "COLLATE", "DEFAULT", "PRIMARY", "KEY", "REFERENCES", "CONSTRAINT", "UNIQUE", "CHECK",
        "FOREIGN", "EXCEPT", "INTERSECT", "CREATE", "DROP", "ALTER", "TABLE", "INDEX", "VIEW", "USE", "BEGIN", "COMMIT",
        "ROLLBACK", "DECLARE", "EXEC", "EXECUTE", "PRINT", "BACKUP", "RESTORE", "IF", "TRUNCATE", "GO", "OFFSET", "OVER"}
    Private Shared ReadOnly gcHints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "NOLOCK", "UPDLOCK", "ROWLOCK", "READPAST", "HOLDLOCK", "TABLOCK", "TABLOCKX", "PAGLOCK", "XLOCK", "READUNCOMMITTED",
        "READCOMMITTED", "REPEATABLEREAD", "SERIALIZABLE", "NOWAIT", "INDEX", "FASTFIRSTROW", "NOEXPAND", "FORCESEEK"}
    Private Shared ReadOnly gcStarters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "USE", "SET", "BEGIN", "COMMIT", "ROLLBACK", "SAVE",
        "DECLARE", "EXEC", "EXECUTE", "PRINT", "BACKUP", "RESTORE", "IF", "TRUNCATE"}
    Private Shared ReadOnly goDateLiteral As New Regex("^(\d{4}-\d{2}-\d{2}|(17|18|19|20|21)\d{2}(0[1-9]|1[0-2])(0[1-9]|[12]\d|3[01]))([ T]\d{2}:\d{2}(:\d{2}(\.\d{1,7})?)?)?$")

    Private msDatabase As String
    Private moStmt As Statement

    Public Shared Function gbIsKeyword(ByVal s As String) As Boolean
        Return gcKeywords.Contains(s)
    End Function

    ' Splits a batch into statements and translates each.
    Public Shared Function gcTranslate(ByVal sBatch As String, ByVal sDatabase As String) As List(Of Statement)
        Dim cResult As New List(Of Statement)
        ' Lines holding only GO split the batch into parts here, while SQL Server itself gives a
        ' syntax error on GO, which only client tools treat as a separator.
        For Each sPart In Regex.Split(sBatch, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim cTokens As List(Of Tok) = gcBuildTree(gcTokenize(sPart))
            For Each cStmt In gcSplit(cTokens)
                Dim oT As New Translator()
                oT.msDatabase = sDatabase
                oT.moStmt = New Statement()
                oT.TranslateStatement(cStmt)
                cResult.Add(oT.moStmt)
            Next
        Next
        Return cResult
    End Function

    ' --- tokens ----------------------------------------------------------------------------------

    Private Shared Function gcTokenize(ByVal s As String) As List(Of Tok)
        Dim c As New List(Of Tok)
        Dim i As Integer = 0
        Dim n As Integer = s.Length
        While i < n
            Dim ch As Char = s(i)
            If Char.IsWhiteSpace(ch) Then
                i += 1
            ElseIf ch = "-"c AndAlso i + 1 < n AndAlso s(i + 1) = "-"c Then
                While i < n AndAlso s(i) <> vbLf(0) : i += 1 : End While
            ElseIf ch = "/"c AndAlso i + 1 < n AndAlso s(i + 1) = "*"c Then
                Dim lEnd As Integer = s.IndexOf("*/", i + 2)
                i = If(lEnd < 0, n, lEnd + 2)
            ElseIf ch = "'"c OrElse ((ch = "N"c OrElse ch = "n"c) AndAlso i + 1 < n AndAlso s(i + 1) = "'"c) Then
                If ch <> "'"c Then i += 1
                Dim sb As New StringBuilder()
                i += 1
                While i < n
                    If s(i) = "'"c Then
                        If i + 1 < n AndAlso s(i + 1) = "'"c Then sb.Append("'"c) : i += 2 : Continue While
                        Exit While
                    End If
                    sb.Append(s(i)) : i += 1
                End While
                i += 1
                c.Add(New Tok(TokKind.Str, sb.ToString()))
            ElseIf ch = "["c Then
                ' The name ends at the first ], so an escaped ]] inside brackets, which SQL Server
                ' reads as one ], splits the name here; an unclosed bracket takes the rest of the
                ' text instead of raising an error.
                Dim lEnd As Integer = s.IndexOf("]"c, i + 1)
                If lEnd < 0 Then lEnd = n
                c.Add(New Tok(TokKind.QIdent, s.Substring(i + 1, lEnd - i - 1)))
                i = lEnd + 1
            ElseIf ch = """"c Then
                Dim lEnd As Integer = s.IndexOf(""""c, i + 1)
                If lEnd < 0 Then lEnd = n
                c.Add(New Tok(TokKind.QIdent, s.Substring(i + 1, lEnd - i - 1)))
                i = lEnd + 1
            ElseIf Char.IsDigit(ch) OrElse (ch = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(s(i + 1)) AndAlso (c.Count = 0 OrElse c(c.Count - 1).Kind = TokKind.Op)) Then
                Dim j As Integer = i
                While j < n AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
                If j + 1 < n AndAlso (s(j) = "e"c OrElse s(j) = "E"c) AndAlso (Char.IsDigit(s(j + 1)) OrElse ((s(j + 1) = "-"c OrElse s(j + 1) = "+"c) AndAlso j + 2 < n AndAlso Char.IsDigit(s(j + 2)))) Then
                    j += 2
                    While j < n AndAlso Char.IsDigit(s(j)) : j += 1 : End While
                End If
                c.Add(New Tok(TokKind.Num, s.Substring(i, j - i)))
                i = j
            ElseIf Char.IsLetter(ch) OrElse ch = "_"c OrElse ch = "#"c OrElse ch = "@"c OrElse ch = "$"c Then
                Dim j As Integer = i + 1
                While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c OrElse s(j) = "#"c OrElse s(j) = "@"c OrElse s(j) = "$"c) : j += 1 : End While
                Dim sWord As String = s.Substring(i, j - i)
                c.Add(New Tok(If(ch = "@"c, TokKind.Var, TokKind.Word), sWord))
                i = j
            Else
                Dim sOp As String = ch
                If i + 1 < n Then
                    Dim s2 As String = s.Substring(i, 2)
                    If s2 = "<>" OrElse s2 = "<=" OrElse s2 = ">=" OrElse s2 = "!=" OrElse s2 = "!<" OrElse s2 = "!>" OrElse s2 = "||" Then sOp = s2
                End If
                If sOp = "!<" Then sOp = ">="
                If sOp = "!>" Then sOp = "<="
                c.Add(New Tok(TokKind.Op, sOp))
                i += sOp.Length
            End If
        End While
        Return c
    End Function

    ' Nests ( ... ) and CASE ... END.
    Private Shared Function gcBuildTree(ByVal cFlat As List(Of Tok)) As List(Of Tok)
        Dim oStack As New Stack(Of Tok)
        Dim oRoot As New Tok(TokKind.Group, "", New List(Of Tok))
        oStack.Push(oRoot)
        For Each t In cFlat
            If t.IsOp("(") Then
                Dim g As New Tok(TokKind.Group, "", New List(Of Tok))
                oStack.Peek().Children.Add(g) : oStack.Push(g)
            ElseIf t.IsOp(")") Then
                If oStack.Count > 1 Then
                    While oStack.Count > 1 AndAlso oStack.Peek().Kind = TokKind.CaseGroup : oStack.Pop() : End While
                    If oStack.Count > 1 Then oStack.Pop()
                End If
            ElseIf t.IsWord("CASE") Then
                Dim g As New Tok(TokKind.CaseGroup, "", New List(Of Tok))
                oStack.Peek().Children.Add(g) : oStack.Push(g)
            ElseIf t.IsWord("END") AndAlso oStack.Peek().Kind = TokKind.CaseGroup Then
                oStack.Pop()
            Else
                oStack.Peek().Children.Add(t)
            End If
        Next
        Return oRoot.Children
    End Function

    ' Splits the top level into statements (T-SQL needs no semicolons between them).
    Private Shared Function gcSplit(ByVal cTokens As List(Of Tok)) As List(Of List(Of Tok))
        Dim cList As New List(Of List(Of Tok))
        Dim cCur As New List(Of Tok)
        For i As Integer = 0 To cTokens.Count - 1
            Dim t As Tok = cTokens(i)
            If t.IsOp(";") AndAlso Not (cCur.Count > 1 AndAlso cCur(0).IsWord("CREATE", "ALTER") AndAlso cCur(1).IsWord("PROCEDURE", "PROC", "FUNCTION", "TRIGGER")) Then
                If cCur.Count > 0 Then cList.Add(cCur)
                cCur = New List(Of Tok)
                Continue For
            End If
            ' CREATE PROCEDURE / FUNCTION / TRIGGER / VIEW takes the rest of the batch
            Dim bModule As Boolean = cCur.Count > 1 AndAlso cCur(0).IsWord("CREATE", "ALTER") AndAlso cCur(1).IsWord("PROCEDURE", "PROC", "FUNCTION", "TRIGGER", "VIEW")
            If cCur.Count > 0 AndAlso Not bModule AndAlso t.Kind = TokKind.Word AndAlso gcStarters.Contains(t.Text) Then
                Dim sFirst As String = cCur(0).Text.ToUpperInvariant()
                Dim oPrev As Tok = cCur(cCur.Count - 1)
                Dim bContinue As Boolean = False
                Select Case t.Text.ToUpperInvariant()
                    Case "SELECT"
                        bContinue = oPrev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT")
                        If sFirst = "INSERT" AndAlso Not cCur.Exists(Function(x) x.IsWord("SELECT", "VALUES")) Then bContinue = True
                    Case "SET"
                        bContinue = sFirst = "UPDATE" OrElse sFirst = "ALTER"
                    Case "DROP"
                        bContinue = sFirst = "ALTER"
                    Case "DELETE", "UPDATE"
                        bContinue = oPrev.IsWord("ON")
                    Case "INSERT"
                        bContinue = False
                End Select
                If oPrev.IsWord("WITH") Then bContinue = True
                If Not bContinue Then
                    cList.Add(cCur)
                    cCur = New List(Of Tok)
                End If
            End If
            cCur.Add(t)
        Next
        If cCur.Count > 0 Then cList.Add(cCur)
        Return cList
    End Function

    ' --- rendering -----------------------------------------------------------------------------

    Private Shared Function gsRender(ByVal c As List(Of Tok)) As String
        Dim sb As New StringBuilder()
        Dim oPrev As Tok = Nothing
        For Each t In c
            If oPrev IsNot Nothing AndAlso Not t.IsOp(".") AndAlso Not oPrev.IsOp(".") AndAlso Not (t.Kind = TokKind.Group AndAlso oPrev.Kind = TokKind.Word AndAlso Not gbIsKeyword(oPrev.Text)) Then sb.Append(" "c)
            Select Case t.Kind
                Case TokKind.Str
                    sb.Append("'"c).Append(t.Text.Replace("'", "''")).Append("'"c)
                    If t.Collate Then sb.Append(" COLLATE NOCASE")
                Case TokKind.QIdent : sb.Append(""""c).Append(t.Text.Replace("""", """""")).Append(""""c)
                Case TokKind.Group : sb.Append("("c).Append(gsRender(t.Children)).Append(")"c)
                Case TokKind.CaseGroup : sb.Append("CASE ").Append(gsRender(t.Children)).Append(" END")
                Case Else : sb.Append(t.Text)
            End Select
            oPrev = t
        Next
        Return sb.ToString()
    End Function

    Private Shared Function W(ByVal s As String) As Tok
        Return New Tok(TokKind.Word, s)
    End Function

    Private Shared Function Raw(ByVal s As String) As Tok
        Return New Tok(TokKind.Raw, s)
    End Function

    Private Shared Function G(ByVal c As List(Of Tok)) As Tok
        Return New Tok(TokKind.Group, "", c)
    End Function

    ' comma-separated parts of a list
    Private Shared Function gcSplitCommas(ByVal c As List(Of Tok)) As List(Of List(Of Tok))
        Dim cList As New List(Of List(Of Tok))
        Dim cCur As New List(Of Tok)
        For Each t In c
            If t.IsOp(",") Then cList.Add(cCur) : cCur = New List(Of Tok) Else cCur.Add(t)
        Next
        cList.Add(cCur)
        Return cList
    End Function

    Private Shared Function gcJoinCommas(ByVal cParts As List(Of List(Of Tok))) As List(Of Tok)
        Dim c As New List(Of Tok)
        For i As Integer = 0 To cParts.Count - 1
            If i > 0 Then c.Add(New Tok(TokKind.Op, ","))
            c.AddRange(cParts(i))
        Next
        Return c
    End Function

    Private Shared Function glFindWord(ByVal c As List(Of Tok), ByVal lFrom As Integer, ByVal ParamArray asWords() As String) As Integer
        For i As Integer = lFrom To c.Count - 1
            If c(i).IsWord(asWords) Then Return i
        Next
        Return -1
    End Function

End Class
