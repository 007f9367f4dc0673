' Stand-in replacing SQL Server for this program: the rewrites from T-SQL to SQLite's SQL.
Imports System.Globalization
Imports System.Text

Partial Friend Class Translator

    ' --- statements ----------------------------------------------------------------------------

    Private Sub TranslateStatement(ByVal c As List(Of Tok))
        Dim sFirst As String = If(c(0).Kind = TokKind.Word, c(0).Text.ToUpperInvariant(), "")
        Dim sSecond As String = If(c.Count > 1 AndAlso c(1).Kind = TokKind.Word, c(1).Text.ToUpperInvariant(), "")
        Select Case sFirst
            Case "SET"
                moStmt.msKind = "NOOP"
                ' Only SET NOCOUNT and SET FMTONLY are recorded; every other SET option, such as
                ' ANSI_NULLS or XACT_ABORT, becomes a no-op rather than changing session behaviour
                ' as in SQL Server, and SET @variable raises error 40000 instead of assigning.
                If c.Count > 1 AndAlso c(1).Kind = TokKind.Var Then Throw New SqlError(40000, "Variables are not supported by the SQL Server stand-in.")
                Dim bOn As Boolean = c(c.Count - 1).IsWord("ON")
                If sSecond = "NOCOUNT" Then moStmt.msKind = "NOCOUNT" : moStmt.mbFlag = bOn
                If sSecond = "FMTONLY" Then moStmt.msKind = "FMTONLY" : moStmt.mbFlag = bOn
            Case "BEGIN"
                ' Only BEGIN TRAN and BEGIN TRANSACTION are accepted; BEGIN ... END, BEGIN TRY and
                ' the other BEGIN forms SQL Server runs raise error 40000 here.
                If glFindWord(c, 1, "TRAN", "TRANSACTION") < 0 Then Throw New SqlError(40000, "BEGIN ... END blocks are not supported by the SQL Server stand-in.")
                moStmt.msKind = "BEGINTRAN"
            Case "COMMIT"
                moStmt.msKind = "COMMIT"
            Case "ROLLBACK"
                moStmt.msKind = "ROLLBACK"
            ' SAVE TRANSACTION sets no savepoint and PRINT sends no informational message here,
            ' unlike SQL Server.
            Case "SAVE", "PRINT"
                moStmt.msKind = "NOOP"
            Case "USE"
                moStmt.msKind = "USE" : moStmt.msArg = c(1).Text
            Case "CREATE"
                Select Case sSecond
                    Case "DATABASE"
                        moStmt.msKind = "CREATEDB" : moStmt.msArg = c(2).Text
                    Case "TABLE"
                        CreateTable(c)
                    Case "UNIQUE", "CLUSTERED", "NONCLUSTERED", "INDEX"
                        CreateIndex(c)
                    ' Creating procedures, functions, triggers, defaults and rules succeeds
                    ' without creating any object, where SQL Server would create it; the matching
                    ' DROP forms below likewise do nothing.
                    Case "PROCEDURE", "PROC", "FUNCTION", "TRIGGER", "DEFAULT", "RULE"
                        moStmt.msKind = "NOOP"
                    Case Else
                        Generic(c)
                End Select
            Case "DROP"
                Select Case sSecond
                    Case "DATABASE"
                        moStmt.msKind = "DROPDB" : moStmt.msArg = c(2).Text
                    Case "INDEX"
                        ' DROP INDEX table.name | DROP INDEX name ON table
                        Dim sTable, sIndex As String
                        If c.Count > 4 AndAlso c(3).IsOp(".") Then
                            sTable = c(c.Count - 3).Text : sIndex = c(c.Count - 1).Text
                        Else
                            sIndex = c(2).Text : sTable = c(c.Count - 1).Text
                        End If
                        ' IF EXISTS makes dropping a missing index succeed silently, where SQL
                        ' Server's DROP INDEX reports an error for an index that does not exist.
                        moStmt.msSql = "DROP INDEX IF EXISTS """ & sTable & "__" & sIndex & """"
                    Case "PROCEDURE", "PROC", "FUNCTION", "TRIGGER", "DEFAULT", "RULE"
                        moStmt.msKind = "NOOP"
                    Case Else
                        Generic(c)
                End Select
            Case "ALTER"
                ' Any ALTER other than ALTER TABLE, such as ALTER DATABASE or ALTER PROCEDURE,
                ' does nothing here instead of changing the object; ALTER VIEW is first marked a
                ' no-op and then raises error 40000.
                If sSecond = "TABLE" Then AlterTable(c) Else moStmt.msKind = "NOOP"
                If sSecond = "VIEW" Then Throw New SqlError(40000, "ALTER VIEW is not supported by the SQL Server stand-in.")
            Case "TRUNCATE"
                ' TRUNCATE TABLE becomes DELETE FROM, which in SQLite leaves an AUTOINCREMENT
                ' counter where it was, while SQL Server's TRUNCATE resets an identity column to
                ' its seed.
                c.RemoveRange(0, 2)
                c.InsertRange(0, {W("DELETE"), W("FROM")})
                Generic(c)
            Case "BACKUP"
                moStmt.msKind = "BACKUP" : moStmt.msArg = c(2).Text
                moStmt.msArg2 = gsDiskPath(c)
            Case "RESTORE"
                If sSecond = "DATABASE" Then
                    moStmt.msKind = "RESTORE" : moStmt.msArg = c(2).Text
                Else
                    moStmt.msKind = "RESTORE" & sSecond
                End If
                moStmt.msArg2 = gsDiskPath(c)
            ' These statements, which SQL Server runs, raise error 40000 here; WHILE, GRANT, DENY
            ' and REVOKE reach this only at the start of a batch part or after a semicolon, since
            ' gcSplit does not start a new statement at them.
            Case "DECLARE", "EXEC", "EXECUTE", "IF", "WHILE", "GRANT", "DENY", "REVOKE"
                Throw New SqlError(40000, sFirst & " is not supported by the SQL Server stand-in.")
            Case Else
                Generic(c)
        End Select
    End Sub

    Private Shared Function gsDiskPath(ByVal c As List(Of Tok)) As String
        Dim l As Integer = glFindWord(c, 0, "DISK")
        If l >= 0 AndAlso l + 2 < c.Count AndAlso c(l + 2).Kind = TokKind.Str Then Return c(l + 2).Text
        Return ""
    End Function

    Private Sub Generic(ByVal c As List(Of Tok))
        ' a plain table name means the current database, never one attached for db..table
        mbQualify = c(0).IsWord("SELECT", "INSERT", "UPDATE", "DELETE") OrElse c(0).Kind = TokKind.Group
        c = gcTranslateList(c)
        Dim sFirst As String = If(c(0).Kind = TokKind.Word, c(0).Text.ToUpperInvariant(), "SELECT")
        Select Case sFirst
            Case "SELECT"
                moStmt.mlCurCmd = &HC1
                TypeHints(c)
            Case "INSERT"
                moStmt.mlCurCmd = &HC3
                If Not c(1).IsWord("INTO") Then c.Insert(1, W("INTO"))
                Qualify(c, 2)
            Case "DELETE"
                moStmt.mlCurCmd = &HC4
                c = gcDelete(c)
            Case "UPDATE"
                moStmt.mlCurCmd = &HC5
                c = gcUpdate(c)
        End Select
        moStmt.msSql = gsRender(c)
    End Sub

    ' The result column types of CAST/CONVERT items, which SQLite does not keep.
    Private Sub TypeHints(ByVal c As List(Of Tok))
        Dim p As Integer = 1
        If p < c.Count AndAlso c(p).IsWord("DISTINCT", "ALL") Then p += 1
        Dim lEnd As Integer = glFindWord(c, p, "FROM", "INTO", "UNION", "WHERE", "ORDER", "GROUP", "LIMIT")
        If lEnd < 0 Then lEnd = c.Count
        For Each cItem In gcSplitCommas(c.GetRange(p, lEnd - p))
            If cItem.Exists(Function(x) x.IsOp("*")) AndAlso cItem.Count <= 3 Then moStmt.mcTypeHints.Clear() : Return
            Dim sHint As String = ""
            If cItem.Count >= 2 AndAlso cItem(0).IsWord("tsql_convert") AndAlso cItem(1).Kind = TokKind.Group AndAlso (cItem.Count = 2 OrElse cItem(2).IsWord("AS") OrElse (cItem.Count = 3 AndAlso cItem(2).IsIdent)) Then
                sHint = cItem(1).Children(0).Text.ToUpperInvariant()
            End If
            moStmt.mcTypeHints.Add(sHint)
        Next
    End Sub

    ' DELETE [FROM] t [WHERE ..] | DELETE t FROM t JOIN .. [WHERE ..] | DELETE [FROM] t JOIN .. [WHERE ..]
    Private Function gcDelete(ByVal c As List(Of Tok)) As List(Of Tok)
        Dim p As Integer = 1
        If p < c.Count AndAlso c(p).IsWord("FROM") Then p += 1
        Dim lTargetStart As Integer = p
        p = glSkipName(c, p)
        Dim cTarget As List(Of Tok) = c.GetRange(lTargetStart, p - lTargetStart)
        Dim cFrom As List(Of Tok) = Nothing
        Dim lWhere As Integer = glFindWord(c, p, "WHERE")
        If lWhere < 0 Then lWhere = c.Count
        If p < c.Count AndAlso c(p).IsWord("FROM") Then
            cFrom = c.GetRange(p + 1, lWhere - p - 1)
        ElseIf p < c.Count AndAlso gbIsJoinStart(c, p) Then
            cFrom = c.GetRange(lTargetStart, lWhere - lTargetStart)
        End If
        Dim cOut As New List(Of Tok) From {W("DELETE"), W("FROM")}
        If cFrom Is Nothing Then
            cOut.AddRange(c.GetRange(lTargetStart, c.Count - lTargetStart))
            Qualify(cOut, 2)
            Return cOut
        End If
        Dim cTable As List(Of Tok) = gcTableOfAlias(cFrom, cTarget)
        Dim sTarget As String = cTarget(cTarget.Count - 1).Text
        Dim sRowid As String = If(gbExposeRowid(cFrom, sTarget, cTable, Not ReferenceEquals(cTable, cTarget), sTarget), "rowid__u", "rowid")
        Dim cSub As New List(Of Tok) From {W("SELECT"), New Tok(TokKind.QIdent, sTarget), New Tok(TokKind.Op, "."), New Tok(TokKind.QIdent, sRowid), W("FROM")}
        cSub.AddRange(gcNestJoins(cFrom))
        cSub.AddRange(c.GetRange(lWhere, c.Count - lWhere))
        cOut.AddRange(cTable)
        cOut.Add(W("WHERE")) : cOut.Add(W("rowid")) : cOut.Add(W("IN")) : cOut.Add(G(cSub))
        Return cOut
    End Function

    ' UPDATE t SET .. FROM t JOIN x ON .. WHERE ..: the joined copy of t gets its own alias and is tied
    ' to the updated row through rowid (SQLite's UPDATE .. FROM must not name the target again).
    Private Function gcUpdate(ByVal c As List(Of Tok)) As List(Of Tok)
        Dim lSet As Integer = glFindWord(c, 1, "SET")
        If lSet < 0 Then Return c
        Dim cTarget As List(Of Tok) = c.GetRange(1, lSet - 1)
        Dim lFrom As Integer = glFindWord(c, lSet, "FROM")
        Dim lWhere As Integer = glFindWord(c, If(lFrom < 0, lSet, lFrom), "WHERE")
        Dim lSetEnd As Integer = If(lFrom >= 0, lFrom, If(lWhere >= 0, lWhere, c.Count))
        ' SET a.col = .. -> SET col = ..
        Dim cAssign As List(Of List(Of Tok)) = gcSplitCommas(c.GetRange(lSet + 1, lSetEnd - lSet - 1))
        For Each cA In cAssign
            If cA.Count > 3 AndAlso cA(1).IsOp(".") AndAlso Not cA(0).IsOp("(") Then
                Dim lEq As Integer = cA.FindIndex(Function(x) x.IsOp("="))
                If lEq > 1 Then cA.RemoveRange(0, lEq - 1)
            End If
        Next
        Dim cOut As New List(Of Tok) From {W("UPDATE")}
        If lFrom < 0 Then
            cOut.AddRange(cTarget) : cOut.Add(W("SET")) : cOut.AddRange(gcJoinCommas(cAssign))
            cOut.AddRange(c.GetRange(lSetEnd, c.Count - lSetEnd))
            Qualify(cOut, 1)
            Return cOut
        End If
        Dim lFromEnd As Integer = If(lWhere >= 0, lWhere, c.Count)
        Dim cFrom As List(Of Tok) = c.GetRange(lFrom + 1, lFromEnd - lFrom - 1)
        Dim sTarget As String = cTarget(cTarget.Count - 1).Text
        Dim sCopy As String = sTarget & "__u"
        Dim cTable As List(Of Tok) = gcTableOfAlias(cFrom, cTarget)
        Dim bAlias As Boolean = Not ReferenceEquals(cTable, cTarget)
        Dim bNamed As Boolean = gbExposeRowid(cFrom, sTarget, cTable, bAlias, sCopy)
        RenameRefs(cFrom, sTarget, sCopy)
        If Not bNamed Then
            ' UPDATE t SET .. FROM x WHERE ..: SQLite's own form
            cOut.AddRange(cTarget) : cOut.Add(W("SET")) : cOut.AddRange(gcJoinCommas(cAssign))
            cOut.AddRange(c.GetRange(lSetEnd, c.Count - lSetEnd))
            Return cOut
        End If
        cOut.AddRange(cTable)
        If Not ReferenceEquals(cTable, cTarget) Then cOut.Add(W("AS")) : cOut.Add(New Tok(TokKind.QIdent, sTarget))
        cOut.Add(W("SET")) : cOut.AddRange(gcJoinCommas(cAssign))
        cOut.Add(W("FROM")) : cOut.AddRange(gcNestJoins(cFrom))
        cOut.Add(W("WHERE"))
        cOut.Add(New Tok(TokKind.QIdent, sTarget)) : cOut.Add(New Tok(TokKind.Op, ".")) : cOut.Add(W("rowid"))
        cOut.Add(New Tok(TokKind.Op, "="))
        cOut.Add(New Tok(TokKind.QIdent, sCopy)) : cOut.Add(New Tok(TokKind.Op, ".")) : cOut.Add(New Tok(TokKind.QIdent, "rowid__u"))
        If lWhere >= 0 Then
            cOut.Add(W("AND")) : cOut.Add(G(c.GetRange(lWhere + 1, c.Count - lWhere - 1)))
        End If
        Return cOut
    End Function

    ' The declaration of the target table in a FROM clause becomes (SELECT rowid AS rowid__u, * FROM table) AS
    ' sNewAlias: a joined table shows no rowid in SQLite once joins are nested.
    Private Shared Function gbExposeRowid(ByVal cFrom As List(Of Tok), ByVal sTarget As String, ByVal cTable As List(Of Tok), ByVal bAlias As Boolean, ByVal sNewAlias As String) As Boolean
        For i As Integer = 0 To cFrom.Count - 1
            Dim t As Tok = cFrom(i)
            If Not t.IsIdent OrElse Not String.Equals(t.Text, sTarget, StringComparison.OrdinalIgnoreCase) Then Continue For
            If (i > 0 AndAlso cFrom(i - 1).IsOp(".")) OrElse (i + 1 < cFrom.Count AndAlso cFrom(i + 1).IsOp(".")) Then Continue For
            Dim lStart As Integer = i
            If bAlias Then
                lStart = i - 1
                If cFrom(lStart).IsWord("AS") Then lStart -= 1
                While lStart >= 2 AndAlso cFrom(lStart - 1).IsOp(".")
                    lStart -= 2
                End While
            End If
            Dim cSub As New List(Of Tok) From {W("SELECT"), W("rowid"), W("AS"), New Tok(TokKind.QIdent, "rowid__u"), New Tok(TokKind.Op, ","), New Tok(TokKind.Op, "*"), W("FROM")}
            cSub.AddRange(cTable)
            cFrom.RemoveRange(lStart, i - lStart + 1)
            cFrom.InsertRange(lStart, {G(cSub), W("AS"), New Tok(TokKind.QIdent, sNewAlias)})
            Return True
        Next
        Return False
    End Function

    ' x.col -> copy.col inside nested groups
    Private Shared Sub RenameRefs(ByVal c As List(Of Tok), ByVal sOld As String, ByVal sNew As String)
        For i As Integer = 0 To c.Count - 1
            Dim t As Tok = c(i)
            If t.Kind = TokKind.Group OrElse t.Kind = TokKind.CaseGroup Then
                RenameRefs(t.Children, sOld, sNew)
            ElseIf t.IsIdent AndAlso String.Equals(t.Text, sOld, StringComparison.OrdinalIgnoreCase) AndAlso i + 1 < c.Count AndAlso c(i + 1).IsOp(".") AndAlso (i = 0 OrElse Not c(i - 1).IsOp(".")) Then
                c(i) = New Tok(TokKind.QIdent, sNew)
            End If
        Next
    End Sub

    ' The table tokens behind an alias used in a FROM clause; the target itself when it is no alias.
    Private Shared Function gcTableOfAlias(ByVal cFrom As List(Of Tok), ByVal cTarget As List(Of Tok)) As List(Of Tok)
        If cTarget.Count <> 1 Then Return cTarget
        Dim sAlias As String = cTarget(0).Text
        For i As Integer = 1 To cFrom.Count - 1
            Dim t As Tok = cFrom(i)
            If Not t.IsIdent OrElse Not String.Equals(t.Text, sAlias, StringComparison.OrdinalIgnoreCase) Then Continue For
            If i + 1 < cFrom.Count AndAlso cFrom(i + 1).IsOp(".") Then Continue For
            Dim lEnd As Integer = i - 1
            If cFrom(lEnd).IsWord("AS") Then lEnd -= 1
            If lEnd < 0 OrElse Not (cFrom(lEnd).IsIdent OrElse cFrom(lEnd).Kind = TokKind.Raw) Then Continue For
            Dim lStart As Integer = lEnd
            While lStart >= 2 AndAlso cFrom(lStart - 1).IsOp(".")
                lStart -= 2
            End While
            If lStart > 0 AndAlso cFrom(lStart - 1).IsOp(".") Then Continue For
            Return cFrom.GetRange(lStart, lEnd - lStart + 1)
        Next
        Return cTarget
    End Function

    Private mbQualify As Boolean

    ' name -> main.name at position i (a one-part table name)
    Private Sub Qualify(ByVal c As List(Of Tok), ByVal i As Integer)
        If Not mbQualify OrElse i >= c.Count OrElse Not c(i).IsIdent Then Return
        If i + 1 < c.Count AndAlso c(i + 1).IsOp(".") Then Return
        If i > 0 AndAlso c(i - 1).IsOp(".") Then Return
        c.InsertRange(i, {Raw("main"), New Tok(TokKind.Op, ".")})
    End Sub

    Private Shared Function glSkipName(ByVal c As List(Of Tok), ByVal p As Integer) As Integer
        If p >= c.Count Then Return p
        p += 1
        While p + 1 < c.Count AndAlso c(p).IsOp(".")
            p += 2
        End While
        Return p
    End Function

    ' --- CREATE / ALTER TABLE, indexes ---------------------------------------------------------

    Private Sub CreateTable(ByVal c As List(Of Tok))
        Dim lGroup As Integer = c.FindIndex(Function(x) x.Kind = TokKind.Group)
        If lGroup < 0 Then Generic(c) : Return
        Dim cName As List(Of Tok) = gcMapTokens(c.GetRange(2, lGroup - 2))
        Dim cDefs As New List(Of List(Of Tok))
        Dim sIdentity As String = ""
        For Each cDef In gcSplitCommas(c(lGroup).Children)
            If cDef.Count = 0 Then Continue For
            Dim bIdentity As Boolean = False
            cDefs.Add(gcColumnDef(cDef, bIdentity))
            If bIdentity Then sIdentity = cDef(0).Text
        Next
        If sIdentity <> "" Then
            ' IDENTITY with a primary key constraint on that column: SQLite's INTEGER PRIMARY KEY AUTOINCREMENT
            Dim lPk As Integer = cDefs.FindIndex(Function(d) d.Exists(Function(x) x.IsWord("PRIMARY")) AndAlso d(0).IsWord("CONSTRAINT", "PRIMARY"))
            If lPk >= 0 Then
                Dim oCols As Tok = cDefs(lPk).Find(Function(x) x.Kind = TokKind.Group)
                If oCols IsNot Nothing AndAlso oCols.Children.Count > 0 AndAlso String.Equals(oCols.Children(0).Text, sIdentity, StringComparison.OrdinalIgnoreCase) AndAlso Not oCols.Children.Exists(Function(x) x.IsOp(",")) Then
                    cDefs.RemoveAt(lPk)
                    Dim cCol As List(Of Tok) = cDefs.Find(Function(d) String.Equals(d(0).Text, sIdentity, StringComparison.OrdinalIgnoreCase))
                    cCol(1) = W("INTEGER")
                    cCol.InsertRange(2, {W("PRIMARY"), W("KEY"), W("AUTOINCREMENT")})
                End If
            End If
        End If
        Dim cOut As New List(Of Tok) From {W("CREATE"), W("TABLE")}
        cOut.AddRange(cName)
        cOut.Add(G(gcJoinCommas(cDefs)))
        moStmt.msSql = gsRender(cOut)
    End Sub

    Private Function gcColumnDef(ByVal cDef As List(Of Tok), Optional ByRef bIdentity As Boolean = False) As List(Of Tok)
        Dim cOut As New List(Of Tok)
        Dim bConstraint As Boolean = cDef(0).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX")
        Dim p As Integer = 0
        Dim bText As Boolean = False
        If Not bConstraint Then
            cOut.Add(New Tok(TokKind.QIdent, cDef(0).Text))
            p = 1
            If p < cDef.Count Then
                Dim sType As String = cDef(p).Text.ToUpperInvariant()
                Dim oLen As Tok = If(p + 1 < cDef.Count AndAlso cDef(p + 1).Kind = TokKind.Group, cDef(p + 1), Nothing)
                p += If(oLen Is Nothing, 1, 2)
                ' (max) has no length in SQLite
                If oLen IsNot Nothing AndAlso oLen.Children.Exists(Function(x) x.IsWord("MAX")) Then oLen = Nothing
                Select Case sType
                    Case "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT", "SYSNAME", "XML"
                        cOut.Add(W(sType))
                        If oLen IsNot Nothing Then cOut.Add(oLen)
                        bText = True
                    Case "DATE"
                        cOut.Add(Raw("DATE TEXT"))
                    Case "DATETIME", "SMALLDATETIME", "DATETIME2", "TIME", "DATETIMEOFFSET"
                        cOut.Add(Raw("DATETIME TEXT"))
                    Case "UNIQUEIDENTIFIER"
                        cOut.Add(Raw("NVARCHAR(36)")) : bText = True
                    Case "MONEY", "SMALLMONEY"
                        cOut.Add(Raw("DECIMAL(19,4)"))
                    Case "TIMESTAMP", "ROWVERSION"
                        cOut.Add(Raw("VARBINARY(8)"))
                    Case Else
                        cOut.Add(W(sType))
                        If oLen IsNot Nothing Then cOut.Add(oLen)
                End Select
            End If
        End If
        Dim cRest As New List(Of Tok)
        While p < cDef.Count
            Dim t As Tok = cDef(p)
            If t.IsWord("CLUSTERED", "NONCLUSTERED", "ROWGUIDCOL") Then
                p += 1
            ElseIf t.IsWord("IDENTITY") Then
                bIdentity = True
                ' The seed and increment of IDENTITY(seed, increment) are skipped; when the column
                ' becomes INTEGER PRIMARY KEY AUTOINCREMENT, SQLite numbers from 1 in steps of 1
                ' whatever SQL Server was told.
                p += If(p + 1 < cDef.Count AndAlso cDef(p + 1).Kind = TokKind.Group, 2, 1)
            ElseIf t.IsWord("NOT") AndAlso p + 2 < cDef.Count AndAlso cDef(p + 1).IsWord("FOR") Then
                p += 3
            ElseIf t.IsWord("WITH") AndAlso p + 1 < cDef.Count AndAlso cDef(p + 1).Kind = TokKind.Group Then
                p += 2
            ElseIf t.IsWord("ON") AndAlso p + 1 < cDef.Count AndAlso String.Equals(cDef(p + 1).Text, "PRIMARY", StringComparison.OrdinalIgnoreCase) Then
                p += 2
            ElseIf t.IsWord("DEFAULT") AndAlso p + 2 < cDef.Count AndAlso cDef(p + 1).Kind = TokKind.Word AndAlso cDef(p + 2).Kind = TokKind.Group Then
                cRest.Add(t) : cRest.Add(G(New List(Of Tok) From {cDef(p + 1), cDef(p + 2)}))
                p += 3
            Else
                cRest.Add(t) : p += 1
            End If
        End While
        cRest = gcTranslateList(cRest)
        If bIdentity AndAlso cRest.Exists(Function(x) x.IsWord("PRIMARY")) Then
            bIdentity = False
            cOut(1) = W("INTEGER")
            Dim lKey As Integer = cRest.FindIndex(Function(x) x.IsWord("KEY"))
            cRest.Insert(lKey + 1, W("AUTOINCREMENT"))
        End If
        cOut.AddRange(cRest)
        ' Text columns get SQLite's NOCASE collation unless one is named; NOCASE folds only the
        ' ASCII letters A to Z, so accented and other non-ASCII letters still compare
        ' case-sensitively, unlike SQL Server's case-insensitive collations.
        If bText AndAlso Not cRest.Exists(Function(x) x.IsWord("COLLATE")) Then cOut.Add(W("COLLATE")) : cOut.Add(W("NOCASE"))
        Return cOut
    End Function

    ' CREATE [UNIQUE] [NON]CLUSTERED INDEX ix ON t (cols): index names are per table in SQL Server
    Private Sub CreateIndex(ByVal c As List(Of Tok))
        Dim lIndex As Integer = glFindWord(c, 1, "INDEX")
        Dim lOn As Integer = glFindWord(c, lIndex, "ON")
        Dim lGroup As Integer = c.FindIndex(lOn, Function(x) x.Kind = TokKind.Group)
        Dim cTable As List(Of Tok) = gcMapTokens(c.GetRange(lOn + 1, lGroup - lOn - 1))
        Dim cOut As New List(Of Tok) From {W("CREATE")}
        If c(1).IsWord("UNIQUE") Then cOut.Add(W("UNIQUE"))
        cOut.Add(W("INDEX"))
        cOut.Add(New Tok(TokKind.QIdent, cTable(cTable.Count - 1).Text & "__" & c(lIndex + 1).Text))
        cOut.Add(W("ON")) : cOut.AddRange(cTable) : cOut.Add(c(lGroup))
        moStmt.msSql = gsRender(cOut)
    End Sub

    ' ALTER TABLE t ADD col type [, col type]: one SQLite statement per column
    Private Sub AlterTable(ByVal c As List(Of Tok))
        Dim lAction As Integer = 3
        While lAction < c.Count AndAlso c(lAction).IsOp(".")
            lAction += 2
        End While
        Dim cTable As List(Of Tok) = gcMapTokens(c.GetRange(2, lAction - 2))
        If lAction >= c.Count Then moStmt.msKind = "NOOP" : Return
        Dim cHead As New List(Of Tok) From {W("ALTER"), W("TABLE")}
        cHead.AddRange(cTable)
        ' Only adding columns and DROP COLUMN are carried out; ADD CONSTRAINT, ALTER COLUMN and
        ' the other actions SQL Server applies become no-ops here.
        If c(lAction).IsWord("ADD") AndAlso Not (lAction + 1 < c.Count AndAlso c(lAction + 1).IsWord("CONSTRAINT", "PRIMARY", "FOREIGN", "UNIQUE", "CHECK", "DEFAULT")) Then
            Dim cParts As New List(Of String)
            For Each cDef In gcSplitCommas(c.GetRange(lAction + 1, c.Count - lAction - 1))
                If cDef.Count = 0 Then Continue For
                If cDef(0).IsWord("COLUMN") Then cDef.RemoveAt(0)
                Dim cOne As New List(Of Tok)(cHead)
                ' SQLite adds a NOT NULL column only with a default
                Dim lNot As Integer = cDef.FindIndex(Function(x) x.IsWord("NOT"))
                ' The NOT NULL is dropped, so the new column accepts NULLs afterwards; SQL Server
                ' keeps the constraint and accepts such a column on an empty table.
                If lNot > 0 AndAlso lNot + 1 < cDef.Count AndAlso cDef(lNot + 1).IsWord("NULL") AndAlso Not cDef.Exists(Function(x) x.IsWord("DEFAULT")) Then cDef.RemoveRange(lNot, 2)
                cOne.Add(W("ADD")) : cOne.Add(W("COLUMN")) : cOne.AddRange(gcColumnDef(cDef))
                cParts.Add(gsRender(cOne))
            Next
            moStmt.msSql = String.Join("; ", cParts)
        ElseIf c(lAction).IsWord("DROP") AndAlso lAction + 2 < c.Count AndAlso c(lAction + 1).IsWord("COLUMN") Then
            Dim cOne As New List(Of Tok)(cHead)
            cOne.AddRange(c.GetRange(lAction, c.Count - lAction))
            moStmt.msSql = gsRender(cOne)
        Else
            moStmt.msKind = "NOOP"
        End If
    End Sub

    ' --- expressions -----------------------------------------------------------------------------

    ' Translates one level of tokens (groups first).
    Private Function gcTranslateList(ByVal c As List(Of Tok)) As List(Of Tok)
        For Each t In c
            If t.Kind = TokKind.Group OrElse t.Kind = TokKind.CaseGroup Then t.Children = gcTranslateList(t.Children)
        Next
        c = gcMapTokens(c)
        c = gcRemoveHints(c)
        c = gcArithmetic(c)
        MarkCompared(c)
        c = gcSelects(c)
        Return c
    End Function

    ' Names, variables, literals and built-in functions.
    Private Function gcMapTokens(ByVal c As List(Of Tok)) As List(Of Tok)
        Dim cOut As New List(Of Tok)
        Dim i As Integer = 0
        While i < c.Count
            Dim t As Tok = c(i)
            Dim oNext As Tok = If(i + 1 < c.Count, c(i + 1), Nothing)
            Dim bAfterDot As Boolean = i > 0 AndAlso c(i - 1).IsOp(".")
            Select Case t.Kind
                Case TokKind.Var
                    Select Case t.Text.ToUpperInvariant()
                        ' @@IDENTITY and SCOPE_IDENTITY() both become last_insert_rowid() here, so
                        ' the scope difference SQL Server makes for rows inserted by triggers is
                        ' lost.
                        Case "@@IDENTITY" : cOut.Add(Raw("last_insert_rowid()"))
                        ' SQLite's changes() counts only rows changed by the last INSERT, UPDATE
                        ' or DELETE, while @@ROWCOUNT in SQL Server also counts the rows a SELECT
                        ' returned.
                        Case "@@ROWCOUNT" : cOut.Add(Raw("changes()"))
                        ' @@VERSION gives fixed text, @@SPID is always 51, and @@TRANCOUNT and
                        ' @@ERROR are always 0 here, whatever transactions are open or errors
                        ' occurred.
                        Case "@@VERSION" : cOut.Add(New Tok(TokKind.Str, "Microsoft SQL Server 2014 - 12.0.4000.0 (SQL Server stand-in over SQLite)"))
                        Case "@@SPID" : cOut.Add(Raw("51"))
                        Case "@@TRANCOUNT", "@@ERROR" : cOut.Add(Raw("0"))
                        Case Else
                            Dim sName As String = t.Text.Substring(1).ToLowerInvariant()
                            If Not moStmt.mcVariables.Contains(sName) Then moStmt.mcVariables.Add(sName)
                            cOut.Add(New Tok(TokKind.Var, "@" & sName))
                    End Select
                    i += 1 : Continue While
                Case TokKind.Str
                    cOut.Add(New Tok(TokKind.Str, gsNormalizeDate(t.Text)))
                    i += 1 : Continue While
            End Select
            ' ODBC escapes {d '..'}, {ts '..'}, {t '..'}
            If t.IsOp("{") AndAlso i + 3 < c.Count AndAlso c(i + 1).IsWord("d", "ts", "t") AndAlso c(i + 2).Kind = TokKind.Str AndAlso c(i + 3).IsOp("}") Then
                cOut.Add(New Tok(TokKind.Str, gsNormalizeDate(c(i + 2).Text)))
                i += 4 : Continue While
            End If
            ' #temp tables
            If t.Kind = TokKind.Word AndAlso t.Text.StartsWith("#") Then
                cOut.Add(Raw("temp")) : cOut.Add(New Tok(TokKind.Op, ".")) : cOut.Add(New Tok(TokKind.QIdent, t.Text))
                i += 1 : Continue While
            End If
            If (t.Kind = TokKind.Word OrElse t.Kind = TokKind.QIdent) AndAlso Not bAfterDot Then
                ' db..table, db.dbo.table
                If i + 3 < c.Count AndAlso c(i + 1).IsOp(".") AndAlso c(i + 2).IsOp(".") AndAlso (c(i + 3).Kind = TokKind.Word OrElse c(i + 3).Kind = TokKind.QIdent) Then
                    AddQualified(cOut, t.Text, c(i + 3))
                    i += 4 : Continue While
                End If
                If i + 4 < c.Count AndAlso c(i + 1).IsOp(".") AndAlso String.Equals(c(i + 2).Text, "dbo", StringComparison.OrdinalIgnoreCase) AndAlso c(i + 3).IsOp(".") AndAlso (c(i + 4).Kind = TokKind.Word OrElse c(i + 4).Kind = TokKind.QIdent) Then
                    AddQualified(cOut, t.Text, c(i + 4))
                    i += 5 : Continue While
                End If
                ' [db.]INFORMATION_SCHEMA.view
                If i + 4 < c.Count AndAlso c(i + 1).IsOp(".") AndAlso String.Equals(c(i + 2).Text, "INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) AndAlso c(i + 3).IsOp(".") Then
                    AddQualified(cOut, t.Text, New Tok(TokKind.QIdent, "is_" & c(i + 4).Text))
                    i += 5 : Continue While
                End If
                If i + 2 < c.Count AndAlso String.Equals(t.Text, "INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) AndAlso c(i + 1).IsOp(".") Then
                    AddQualified(cOut, msDatabase, New Tok(TokKind.QIdent, "is_" & c(i + 2).Text))
                    i += 3 : Continue While
                End If
                ' dbo.x
                If String.Equals(t.Text, "dbo", StringComparison.OrdinalIgnoreCase) AndAlso oNext IsNot Nothing AndAlso oNext.IsOp(".") Then
                    i += 2 : Continue While
                End If
                If gbIsCatalog(t.Text) Then
                    AddQualified(cOut, msDatabase, t)
                    i += 1 : Continue While
                End If
            End If
            If t.Kind = TokKind.Word AndAlso Not bAfterDot Then
                Dim sUpper As String = t.Text.ToUpperInvariant()
                If oNext IsNot Nothing AndAlso oNext.Kind = TokKind.Group Then
                    Select Case sUpper
                        Case "ISNULL" : cOut.Add(W("ifnull")) : i += 1 : Continue While
                        Case "SCOPE_IDENTITY", "GETUTCDATE"
                            cOut.Add(Raw(If(sUpper = "GETUTCDATE", "getutcdate()", "last_insert_rowid()"))) : i += 2 : Continue While
                        Case "LEFT" : cOut.Add(W("tsql_left")) : i += 1 : Continue While
                        Case "RIGHT" : cOut.Add(W("tsql_right")) : i += 1 : Continue While
                        Case "CONVERT"
                            Dim cArgs As List(Of List(Of Tok)) = gcSplitCommas(oNext.Children)
                            cArgs(0) = New List(Of Tok) From {New Tok(TokKind.Str, gsRender(cArgs(0)))}
                            cOut.Add(W("tsql_convert")) : cOut.Add(G(gcJoinCommas(cArgs)))
                            i += 2 : Continue While
                        Case "CAST"
                            Dim lAs As Integer = oNext.Children.FindLastIndex(Function(x) x.IsWord("AS"))
                            If lAs > 0 Then
                                Dim cArgs As New List(Of Tok) From {New Tok(TokKind.Str, gsRender(oNext.Children.GetRange(lAs + 1, oNext.Children.Count - lAs - 1))), New Tok(TokKind.Op, ",")}
                                cArgs.AddRange(oNext.Children.GetRange(0, lAs))
                                cOut.Add(W("tsql_convert")) : cOut.Add(G(cArgs))
                                i += 2 : Continue While
                            End If
                        Case "DATEADD", "DATEDIFF", "DATEPART", "DATENAME"
                            If oNext.Children.Count > 0 AndAlso oNext.Children(0).Kind = TokKind.Word Then
                                oNext.Children(0) = New Tok(TokKind.Str, oNext.Children(0).Text.ToLowerInvariant())
                            End If
                    End Select
                End If
                If gcSqliteWords.Contains(sUpper) Then cOut.Add(New Tok(TokKind.QIdent, t.Text)) : i += 1 : Continue While
                If sUpper = "CURRENT_TIMESTAMP" Then cOut.Add(Raw("getdate()")) : i += 1 : Continue While
                If sUpper = "COLLATE" AndAlso oNext IsNot Nothing Then
                    cOut.Add(t)
                    ' Any collation name containing _CS becomes BINARY and any other becomes
                    ' NOCASE, so accent sensitivity and code page in the name are ignored, unlike
                    ' in SQL Server.
                    cOut.Add(W(If(oNext.Text.ToUpperInvariant().Contains("_CS"), "BINARY", "NOCASE")))
                    i += 2 : Continue While
                End If
            End If
            cOut.Add(t)
            i += 1
        End While
        Return cOut
    End Function

    ' words SQLite reserves that SQL Server takes as plain names
    Private Shared ReadOnly gcSqliteWords As New HashSet(Of String) From {"LIMIT", "WINDOW", "NATURAL", "NOTHING", "GLOB", "REGEXP", "INDEXED", "NOTNULL", "RETURNING", "FILTER", "AUTOINCREMENT", "DEFERRABLE"}

    Private Shared Function gbIsCatalog(ByVal s As String) As Boolean
        Select Case s.ToLowerInvariant()
            Case "sysdatabases", "sysobjects", "sysreferences", "syscolumns", "is_tables", "is_columns", "is_table_constraints", "is_key_column_usage" : Return True
        End Select
        Return False
    End Function

    ' schema.table for a name in another database (attached under its own name)
    Private Sub AddQualified(ByVal cOut As List(Of Tok), ByVal sDb As String, ByVal oTable As Tok)
        If gbIsCatalog(oTable.Text) Then
            Dim sCatalog As String = oTable.Text.ToLowerInvariant()
            If sCatalog = "sysdatabases" Then
                moStmt.mbSysDatabases = True
            Else
                If Not moStmt.mcCatalogs.Contains(sDb) Then moStmt.mcCatalogs.Add(sDb)
                sCatalog &= "__" & sDb.ToLowerInvariant()
            End If
            cOut.Add(Raw("temp")) : cOut.Add(New Tok(TokKind.Op, ".")) : cOut.Add(New Tok(TokKind.QIdent, sCatalog))
            Return
        End If
        If String.Equals(sDb, msDatabase, StringComparison.OrdinalIgnoreCase) Then
            cOut.Add(Raw("main"))
        Else
            If Not moStmt.mcDatabases.Contains(sDb) Then moStmt.mcDatabases.Add(sDb)
            cOut.Add(New Tok(TokKind.QIdent, sDb.ToLowerInvariant()))
        End If
        cOut.Add(New Tok(TokKind.Op, ".")) : cOut.Add(oTable)
    End Sub

    ' date literals take the one stored text format
    Private Shared Function gsNormalizeDate(ByVal s As String) As String
        ' A literal of this shape that parses as a date is stored in the one date format, even one
        ' meant as plain text for a character column, which SQL Server would keep unchanged.
        If s.Length < 8 OrElse s.Length > 27 OrElse Not goDateLiteral.IsMatch(s) Then Return s
        Dim dt As DateTime
        If ResultSet.gbParseDate(s, dt) Then Return dt.ToString(ResultSet.gsDateFormat, CultureInfo.InvariantCulture)
        Return s
    End Function

    ' WITH (NOLOCK), (UPDLOCK) after a table name
    Private Shared Function gcRemoveHints(ByVal c As List(Of Tok)) As List(Of Tok)
        Dim cOut As New List(Of Tok)
        Dim i As Integer = 0
        While i < c.Count
            Dim t As Tok = c(i)
            ' Table hints such as NOLOCK, UPDLOCK or INDEX are removed, so their locking and index
            ' choices have no effect here, unlike in SQL Server.
            If t.IsWord("WITH") AndAlso i + 1 < c.Count AndAlso gbIsHintGroup(c(i + 1)) Then
                i += 2 : Continue While
            End If
            If gbIsHintGroup(t) AndAlso i > 0 AndAlso (c(i - 1).IsIdent OrElse c(i - 1).Kind = TokKind.Raw) Then
                i += 1 : Continue While
            End If
            cOut.Add(t)
            i += 1
        End While
        Return cOut
    End Function

    Private Shared Function gbIsHintGroup(ByVal t As Tok) As Boolean
        Return t.Kind = TokKind.Group AndAlso t.Children.Count > 0 AndAlso t.Children(0).Kind = TokKind.Word AndAlso gcHints.Contains(t.Children(0).Text)
    End Function

    ' text literals compared with =, <>, IN (..) or CASE .. WHEN compare case-insensitively even
    ' against expressions (which carry no column collation in SQLite)
    Private Shared Sub MarkCompared(ByVal c As List(Of Tok))
        For i As Integer = 0 To c.Count - 1
            Dim t As Tok = c(i)
            If t.Kind = TokKind.Str Then
                ' The added COLLATE NOCASE on the literal overrides the column's collation in
                ' SQLite, so even a BINARY or _CS column compares case-insensitively against it;
                ' in SQL Server the column's collation wins over a literal's.
                If (i > 0 AndAlso gbIsComparison(c(i - 1))) OrElse (i + 1 < c.Count AndAlso gbIsComparison(c(i + 1))) OrElse (i > 0 AndAlso c(i - 1).IsWord("WHEN")) OrElse (i + 1 < c.Count AndAlso c(i + 1).IsWord("IN", "NOT")) Then t.Collate = True
            ElseIf t.Kind = TokKind.Group AndAlso i > 0 AndAlso c(i - 1).IsWord("IN") Then
                For Each oChild In t.Children
                    If oChild.Kind = TokKind.Str Then oChild.Collate = True
                Next
            End If
        Next
    End Sub

    Private Shared Function gbIsComparison(ByVal t As Tok) As Boolean
        If t.Kind <> TokKind.Op Then Return False
        Select Case t.Text
            Case "=", "<>", "!=", "<", ">", "<=", ">=" : Return True
        End Select
        Return False
    End Function

    ' a + b -> tsql_add(a, b) (text is concatenated, numbers are added, dates move by days)
    Private Shared Function gcArithmetic(ByVal c As List(Of Tok)) As List(Of Tok)
        Dim cOut As New List(Of Tok)
        Dim i As Integer = 0
        While i < c.Count
            Dim lEnd As Integer = glOperand(c, i)
            If lEnd < 0 Then cOut.Add(c(i)) : i += 1 : Continue While
            Dim cTerms As New List(Of List(Of Tok))
            Dim cOps As New List(Of String)
            Dim lTermStart As Integer = i
            Dim j As Integer = lEnd
            Do
                If j < c.Count AndAlso (c(j).IsOp("*") OrElse c(j).IsOp("/") OrElse c(j).IsOp("%")) AndAlso glOperand(c, j + 1) >= 0 Then
                    j = glOperand(c, j + 1)
                    Continue Do
                End If
                cTerms.Add(c.GetRange(lTermStart, j - lTermStart))
                If j < c.Count AndAlso (c(j).IsOp("+") OrElse c(j).IsOp("-")) AndAlso glOperand(c, j + 1) >= 0 Then
                    cOps.Add(c(j).Text)
                    lTermStart = j + 1
                    j = glOperand(c, j + 1)
                    Continue Do
                End If
                Exit Do
            Loop
            If cOps.Count = 0 Then
                cOut.AddRange(c.GetRange(i, j - i))
            Else
                Dim cExpr As List(Of Tok) = cTerms(0)
                For k As Integer = 0 To cOps.Count - 1
                    Dim cArgs As New List(Of Tok)(cExpr)
                    cArgs.Add(New Tok(TokKind.Op, ","))
                    cArgs.AddRange(cTerms(k + 1))
                    cExpr = New List(Of Tok) From {W(If(cOps(k) = "+", "tsql_add", "tsql_sub")), G(cArgs)}
                Next
                cOut.AddRange(cExpr)
            End If
            i = j
        End While
        Return cOut
    End Function

    ' end of the operand starting at i (unary signs, a value, a name, a call, a group), -1 when none
    Private Shared Function glOperand(ByVal c As List(Of Tok), ByVal i As Integer) As Integer
        While i < c.Count AndAlso (c(i).IsOp("-") OrElse c(i).IsOp("+") OrElse c(i).IsOp("~"))
            i += 1
        End While
        If i >= c.Count Then Return -1
        Dim t As Tok = c(i)
        Select Case t.Kind
            Case TokKind.Num, TokKind.Str, TokKind.Var, TokKind.Group, TokKind.CaseGroup, TokKind.Raw
                i += 1
            Case TokKind.QIdent
                i += 1
            Case TokKind.Word
                If gbIsKeyword(t.Text) Then Return -1
                i += 1
                If i < c.Count AndAlso c(i).Kind = TokKind.Group Then Return i + 1
            Case Else
                Return -1
        End Select
        ' dotted names
        While i + 1 < c.Count AndAlso c(i).IsOp(".") AndAlso (c(i + 1).Kind = TokKind.Word OrElse c(i + 1).Kind = TokKind.QIdent OrElse c(i + 1).IsOp("*"))
            i += 2
            If i < c.Count AndAlso c(i).Kind = TokKind.Group AndAlso c(i - 1).Kind = TokKind.Word Then i += 1
        End While
        Return i
    End Function

    ' SELECT [DISTINCT] TOP n .., alias = expr, nested joins
    Private Function gcSelects(ByVal c As List(Of Tok)) As List(Of Tok)
        Dim lStart As Integer = glFindWord(c, 0, "SELECT")
        If lStart < 0 Then Return c
        Dim cOut As New List(Of Tok)(c.GetRange(0, lStart))
        While lStart >= 0
            Dim lEnd As Integer = glFindWord(c, lStart + 1, "UNION", "EXCEPT", "INTERSECT")
            If lEnd < 0 Then lEnd = c.Count
            cOut.AddRange(gcSelect(c.GetRange(lStart, lEnd - lStart)))
            lStart = glFindWord(c, lEnd, "SELECT")
            If lStart < 0 Then lStart = c.Count
            cOut.AddRange(c.GetRange(lEnd, lStart - lEnd))
            If lStart >= c.Count Then Exit While
        End While
        Return cOut
    End Function

    Private Function gcSelect(ByVal c As List(Of Tok)) As List(Of Tok)
        Dim p As Integer = 1
        If p < c.Count AndAlso c(p).IsWord("DISTINCT", "ALL") Then p += 1
        Dim cLimit As Tok = Nothing
        If p + 1 < c.Count AndAlso c(p).IsWord("TOP") Then
            cLimit = c(p + 1)
            Dim lCount As Integer = 2
            ' TOP n PERCENT drops the limit entirely and returns every row, where SQL Server
            ' returns only that percentage of them.
            If p + 2 < c.Count AndAlso c(p + 2).IsWord("PERCENT") Then lCount = 3 : cLimit = Nothing
            c.RemoveRange(p, lCount)
        End If
        Dim lFrom As Integer = glFindWord(c, p, "FROM", "INTO")
        Dim lListEnd As Integer = If(lFrom < 0, c.Count, lFrom)
        Dim cItems As List(Of List(Of Tok)) = gcSplitCommas(c.GetRange(p, lListEnd - p))
        For k As Integer = 0 To cItems.Count - 1
            Dim cItem As List(Of Tok) = cItems(k)
            If cItem.Count > 2 AndAlso cItem(1).IsOp("=") AndAlso (cItem(0).IsIdent OrElse cItem(0).Kind = TokKind.Str) Then
                Dim cNew As List(Of Tok) = cItem.GetRange(2, cItem.Count - 2)
                cNew.Add(W("AS")) : cNew.Add(New Tok(TokKind.QIdent, cItem(0).Text))
                cItems(k) = cNew
            End If
        Next
        Dim cOut As New List(Of Tok)(c.GetRange(0, p))
        cOut.AddRange(gcJoinCommas(cItems))
        If lFrom >= 0 Then
            Dim lFromEnd As Integer = glFindWord(c, lFrom + 1, "WHERE", "GROUP", "ORDER", "HAVING")
            If lFromEnd < 0 Then lFromEnd = c.Count
            cOut.Add(c(lFrom))
            mbQualifyFrom = c(lFrom).IsWord("FROM")
            cOut.AddRange(gcNestJoins(c.GetRange(lFrom + 1, lFromEnd - lFrom - 1)))
            mbQualifyFrom = False
            cOut.AddRange(c.GetRange(lFromEnd, c.Count - lFromEnd))
        End If
        If cLimit IsNot Nothing Then cOut.Add(W("LIMIT")) : cOut.Add(cLimit)
        ' ORDER BY .. OFFSET n ROWS [FETCH NEXT m ROWS ONLY] -> LIMIT m OFFSET n
        Dim lOffset As Integer = glFindWord(cOut, 0, "OFFSET")
        If lOffset > 0 AndAlso lOffset + 2 < cOut.Count AndAlso cOut(lOffset + 2).IsWord("ROWS", "ROW") Then
            Dim oSkip As Tok = cOut(lOffset + 1)
            Dim oTake As Tok = Raw("-1")
            Dim lFetch As Integer = glFindWord(cOut, lOffset, "FETCH")
            If lFetch > 0 AndAlso lFetch + 2 < cOut.Count Then oTake = cOut(lFetch + 2)
            cOut.RemoveRange(lOffset, cOut.Count - lOffset)
            cOut.AddRange({W("LIMIT"), oTake, W("OFFSET"), oSkip})
        End If
        Return cOut
    End Function

    ' --- joins: A JOIN B JOIN C ON c1 ON c2  ->  A JOIN (B JOIN C ON c1) ON c2 ----------------------

    Private mcJ As List(Of Tok)
    Private mbQualifyFrom As Boolean
    Private mlJ As Integer

    Private Function gcNestJoins(ByVal c As List(Of Tok)) As List(Of Tok)
        mcJ = c : mlJ = 0
        Try
            Dim cOut As New List(Of Tok)
            Do
                cOut.AddRange(gcJoined())
                If mlJ < c.Count AndAlso c(mlJ).IsOp(",") Then
                    cOut.Add(c(mlJ)) : mlJ += 1
                    Continue Do
                End If
                Exit Do
            Loop
            If mlJ < c.Count Then cOut.AddRange(c.GetRange(mlJ, c.Count - mlJ))
            Return cOut
        Catch ex As ArgumentException
            Return c
        End Try
    End Function

    Private Function gcJoined() As List(Of Tok)
        Dim cOut As List(Of Tok) = gcPrimary()
        While gbIsJoinStart(mcJ, mlJ)
            cOut.AddRange(gcJoinOp())
            cOut.AddRange(gcRightSide())
            If mlJ < mcJ.Count AndAlso mcJ(mlJ).IsWord("ON") Then
                cOut.Add(mcJ(mlJ)) : mlJ += 1
                cOut.AddRange(gcCondition())
            End If
        End While
        Return cOut
    End Function

    Private Function gcRightSide() As List(Of Tok)
        Dim cPrim As List(Of Tok) = gcPrimary()
        While gbIsJoinStart(mcJ, mlJ)
            Dim cInner As New List(Of Tok)(cPrim)
            cInner.AddRange(gcJoinOp())
            cInner.AddRange(gcRightSide())
            If mlJ < mcJ.Count AndAlso mcJ(mlJ).IsWord("ON") Then
                cInner.Add(mcJ(mlJ)) : mlJ += 1
                cInner.AddRange(gcCondition())
            End If
            cPrim = New List(Of Tok) From {G(cInner)}
        End While
        Return cPrim
    End Function

    Private Function gcPrimary() As List(Of Tok)
        If mlJ >= mcJ.Count Then Throw New ArgumentException("join")
        Dim lStart As Integer = mlJ
        Dim t As Tok = mcJ(mlJ)
        If t.Kind = TokKind.Group Then
            mlJ += 1
        ElseIf t.IsIdent OrElse t.Kind = TokKind.Raw Then
            mlJ = glSkipName(mcJ, mlJ)
        Else
            Throw New ArgumentException("join")
        End If
        If mlJ < mcJ.Count AndAlso mcJ(mlJ).IsWord("AS") Then mlJ += 1
        If mlJ < mcJ.Count AndAlso (mcJ(mlJ).IsIdent OrElse mcJ(mlJ).Kind = TokKind.Str) AndAlso Not gbIsJoinStart(mcJ, mlJ) Then mlJ += 1
        Dim cPrim As List(Of Tok) = mcJ.GetRange(lStart, mlJ - lStart)
        If mbQualifyFrom Then Qualify(cPrim, 0)
        Return cPrim
    End Function

    Private Function gcJoinOp() As List(Of Tok)
        Dim lStart As Integer = mlJ
        While mlJ < mcJ.Count AndAlso Not mcJ(mlJ).IsWord("JOIN")
            mlJ += 1
        End While
        mlJ += 1
        Return mcJ.GetRange(lStart, Math.Min(mlJ, mcJ.Count) - lStart)
    End Function

    Private Function gcCondition() As List(Of Tok)
        Dim lStart As Integer = mlJ
        While mlJ < mcJ.Count AndAlso Not gbIsJoinStart(mcJ, mlJ) AndAlso Not mcJ(mlJ).IsWord("ON") AndAlso Not mcJ(mlJ).IsOp(",")
            mlJ += 1
        End While
        Return mcJ.GetRange(lStart, mlJ - lStart)
    End Function

    Private Shared Function gbIsJoinStart(ByVal c As List(Of Tok), ByVal i As Integer) As Boolean
        If i >= c.Count Then Return False
        Dim t As Tok = c(i)
        If t.IsWord("JOIN", "INNER", "CROSS", "FULL") Then Return True
        If t.IsWord("LEFT", "RIGHT") AndAlso i + 1 < c.Count AndAlso c(i + 1).IsWord("JOIN", "OUTER") Then Return True
        Return False
    End Function

End Class
