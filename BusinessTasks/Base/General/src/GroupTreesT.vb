''' <summary>
''' Maintains a hierarchical path column on the rows of a configured entity table, where each level
''' is a four-digit, dot-terminated segment such as 0001.0003. Both the insert and the delete
''' overloads look up the table, key field, path field and default filter in tsEntities, and both
''' turn keys into SQL literals through msKey2Sql. An insert opens a transaction and walks every row
''' that has a path, in path order, renumbering the rows consecutively and placing the new group
''' where the chosen method says. A delete only clears the paths of a group and its subtree, and the
''' next insert closes the gaps this leaves when it renumbers.
''' </summary>
Public Class GroupTreesT

    'Wird eine GruppenNr. übergeben und kein Baum verwaltet erstellt die Funktion einen neuen Baum
    'Wird eine GruppenNr. übergeben  und ein Baum verwaltet so übernimmt der neue Eintrag den alten
    'Wird keine GruppenNr. übergeben und kein Baum verwaltet wird der neue Eintrag als neue GruppenNr. eingetragen
    'Wird keine GruppenNr. übergeben und ein Baum verwaltet wird der neue Eintrag an den Root angehängt
    'lMethod 1 - Zweig wird fortgeführt
    'lMethod 2 - neuer Constains Zweig
    'lMethod 3 - neuer Zweig wird fortgeführt
    Public Shared Function gbInsertGroupTree(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sEntity As String, ByVal sGroup As String, ByVal sNewGroup As String _
                                             , ByVal lMethod As Integer, ByRef sErrorMsg As String) As Boolean
        ' Forwards with an empty additional clause, so only the entity's default clause filters
        ' rows.
        Return gbInsertGroupTree(oClientInfo, sEntity, sGroup, sNewGroup, lMethod, sErrorMsg, "")

    End Function

    ''' <summary>
    ''' Returns False with no message when the entity is unknown. Returns False with sErrorMsg set
    ''' when a depth or width limit is hit, or when an update does not touch exactly one row.
    ''' Otherwise it returns the result of the commit.
    ''' </summary>
    Public Shared Function gbInsertGroupTree(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sEntity As String, ByVal sGroup As String, ByVal sNewGroup As String _
                                             , ByVal lMethod As Integer, ByRef sErrorMsg As String, ByVal sAdditionalClause As String) As Boolean

        Dim rs As Sys.Data.Recordset
        Dim sWhere As String
        Dim bChar As Boolean
        Dim sSort As String
        Dim sTable As String
        Dim sIndexFld As String
        Dim sDefault As String
        Dim sGroupTree As String
        Dim sSearchedTree As String
        Dim rsTree As Sys.Data.Recordset
        ' Running counters per level, used at indexes 1 to 10 with index 0 unused. sPosition(n)
        ' holds the last number given at level n under the current parent, and no level beyond 10
        ' has a counter.
        Dim sPosition(10) As Integer
        Dim lLevel As Integer
        ' Level of the group named by sGroup, stored once that group is passed in methods 2 and 3.
        ' Zero means no insertion is pending.
        Dim lLastRootLevel As Integer
        Dim i As Integer

        Try

            rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsEntities", "EntityName=" & Sys.Data.DataTools.gsStr2Sql(sEntity))
            If rs.EOF Then
                gbInsertGroupTree = False
                Exit Function
            End If

            sTable = rs("DBTableName").sValue
            sIndexFld = rs("DBIndexField").sValue
            sGroupTree = rs("GroupTreeField").sValue
            sDefault = rs("DBDefaultClause").sValue
            ' Fills the placeholders in the entity's default clause with the session's database,
            ' user, division and language, so the clause can be ANDed into the queries below.
            sDefault = Sys.Tools.StringFunctions.Replace(sDefault, "$Database$", oClientInfo.oClientProperties.sCurrentDatabase(False))
            sDefault = Sys.Tools.StringFunctions.Replace(sDefault, "$User$", oClientInfo.oClientProperties.sCurrentUser)
            sDefault = Sys.Tools.StringFunctions.Replace(sDefault, "$Division$", oClientInfo.oClientProperties.lDivisionNr)
            sDefault = Sys.Tools.StringFunctions.Replace(sDefault, "$Language$", oClientInfo.oClientProperties.sCurrentLanguage)

            If sGroupTree = "" Then
                ' Without a configured path field, the name is built by dropping the entity's last
                ' character and appending Tree, so Groups becomes GroupTree.
                sGroupTree = Sys.Tools.StringFunctions.Left(sEntity, Sys.Tools.StringFunctions.Len(sEntity) - 1) & "Tree"
            End If

            ' Key field type 0 marks a character key that must be quoted. Any other type is
            ' written as a number by msKey2Sql.
            bChar = (rs("DBIndexFieldType").lValue = 0)

            ' $1 is a placeholder that is replaced by whichever key a statement targets, so one
            ' filter serves the parent, the new group and each renumbered row.
            sWhere = sIndexFld & " = $1 "
            If Not bChar Then
                ' An empty group on a numeric key becomes 0 so that msKey2Sql can parse it. Later,
                ' 0 and empty are both treated as having no parent.
                If sGroup = "" Then sGroup = 0
            End If

            sWhere = Sys.Data.DataTools.gsClauseAnd(sWhere, sDefault)
            sWhere = Sys.Data.DataTools.gsClauseAnd(sWhere, sAdditionalClause, (sAdditionalClause <> ""))

            ' Opened only to read the defined size of the path column for the depth check.
            rsTree = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, sGroupTree, sTable)

            sSearchedTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, sGroupTree, sTable, Sys.Tools.StringFunctions.Replace(sWhere, "$1", msKey2Sql(sGroup, bChar)))

            If sSearchedTree <> "" Then

                ' Method 3 adds one more five-character segment under the parent. With a column
                ' size of 50, a parent path of 45 characters still passes, because its child needs
                ' exactly 50, but a path of 46 or more is rejected.
                If lMethod = 3 And Sys.Tools.StringFunctions.Len(sSearchedTree) > (rsTree.Fields(0).Size - 5) Then
                    sErrorMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Maximale Verschachtelungstiefe erreicht!")
                    Exit Function
                End If

                If lMethod = 1 Or lMethod = 2 Then
                    ' Four digits per segment allow at most 9999 entries on a level. The count
                    ' covers every row in the table whose path has the parent's length, not only
                    ' its siblings.
                    If Sys.Data.DataMethods.glGetDBCount(oClientInfo, sTable, "LEN(" & sGroupTree & ")=" & Sys.Tools.StringFunctions.Len(sSearchedTree)) > 9998 Then
                        sErrorMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Maximale Anzahl von Einträgen in dieser Ebene erreicht!")
                        Exit Function
                    End If
                End If

            End If

            ' Everything from here to the commit is one transaction, and any failed update rolls
            ' back all the renumbering done so far.
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

            sSort = sGroupTree & " IS NOT NULL"
            sSort = Sys.Data.DataTools.gsClauseAnd(sSort, sDefault)
            sSort = Sys.Data.DataTools.gsClauseAnd(sSort, sAdditionalClause, (sAdditionalClause <> ""))


            rs.Close()
            ' Ordering by path puts each parent before its descendants, so the loop can number the
            ' tree depth-first.
            rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, sIndexFld & " AS GroupName," & sGroupTree & " AS GroupTree", sTable, _
                                        sSort, "", sGroupTree)

            If rs.EOF Then
                ' When no row has a path yet, the new group becomes the first root, 0001.
                Call Sys.Data.DataMethods2.glDBUpdate(oClientInfo, sTable, sGroupTree & "='0001.'", Sys.Tools.StringFunctions.Replace(sWhere, "$1", msKey2Sql(sNewGroup, bChar)))
                rs.Close()
                rs = Nothing
                oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
                gbInsertGroupTree = True
                Exit Function
            End If
            Do While Not rs.EOF

                ' Every segment is five characters long, so 0001.0003. is level 2.
                lLevel = Sys.Tools.StringFunctions.Len(rs.Fields("GroupTree").sValue) \ 5

                ' A row at or above the marked level means the marked group's subtree has ended,
                ' so the new entry is placed before the current row is numbered. Method 3 raises
                ' the level by one to make it the last child. Method 2 keeps the level to make it
                ' the next sibling after the subtree.
                If lLastRootLevel <> 0 And lLevel <= lLastRootLevel Then  'In Root Level angekommen

                    If lMethod = 3 Then lLastRootLevel = lLastRootLevel + 1
                    ' The counter still holds the last number used at that level. A parent with
                    ' three children leaves 3, so the child gets 0004. A parent without children
                    ' had that counter reset to 0, so the child gets 0001.
                    sPosition(lLastRootLevel) = sPosition(lLastRootLevel) + 1

                    sSearchedTree = ""
                    For i = 1 To lLastRootLevel
                        sSearchedTree = sSearchedTree & Sys.Tools.StringFunctions.Format(sPosition(i), "0000") & "."
                    Next i

                    If Sys.Data.DataMethods2.glDBUpdate(oClientInfo, sTable, sGroupTree & "='" & sSearchedTree & "'", Sys.Tools.StringFunctions.Replace(sWhere, "$1", msKey2Sql(sNewGroup, bChar))) <> 1 _
                    Then
                        sErrorMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten!")
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                        Exit Function
                    End If
                    ' Clearing the mark ensures the new entry is inserted only once.
                    lLastRootLevel = 0
                End If


                ' Keys are compared as text, so a numeric key must match the string form of the
                ' stored value.
                If rs.Fields("GroupName").sValue = sGroup Then

                    ' Method 1 gives the new group the matched group's own number. The increment
                    ' below then shifts the matched group one place on, so a group at 3 ends up at
                    ' 4 with the new group at 3.
                    If lMethod = 1 Then

                        sPosition(lLevel) = sPosition(lLevel) + 1

                        sSearchedTree = ""
                        For i = 1 To lLevel

                            sSearchedTree = sSearchedTree & Sys.Tools.StringFunctions.Format(sPosition(i), "0000") & "."
                        Next i

                        If Sys.Data.DataMethods2.glDBUpdate(oClientInfo, sTable, sGroupTree & "='" & sSearchedTree & "'", Sys.Tools.StringFunctions.Replace(sWhere, "$1", msKey2Sql(sNewGroup, bChar))) <> 1 _
                        Then
                            sErrorMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten!")
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                            Exit Function
                        End If
                    Else
                        ' Methods 2 and 3 only remember the level here. They insert once the
                        ' group's subtree has been passed.
                        lLastRootLevel = lLevel
                    End If
                End If

                ' Numbers the current row as the next one at its level and zeroes all deeper
                ' counters, because a new branch starts its children again from 1. For example,
                ' after 0002.0005. a row at level 1 becomes 0003.
                sPosition(lLevel) = sPosition(lLevel) + 1
                For i = (lLevel + 1) To 10
                    sPosition(i) = Nothing
                Next i

                sSearchedTree = ""
                For i = 1 To lLevel
                    sSearchedTree = sSearchedTree & Sys.Tools.StringFunctions.Format(sPosition(i), "0000") & "."
                Next i

                ' Only rows whose path actually changes are written, and each write must affect
                ' exactly one row.
                If sSearchedTree <> rs.Fields("GroupTree").sValue Then
                    If Sys.Data.DataMethods2.glDBUpdate(oClientInfo, sTable, sGroupTree & "='" & sSearchedTree & "'", Sys.Tools.StringFunctions.Replace(sWhere, "$1", msKey2Sql(rs.Fields("GroupName").sValue, bChar))) <> 1 _
                    Then
                        sErrorMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten!")
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                        Exit Function
                    End If
                End If
                rs.MoveNext()
            Loop

            rs.Close()
            rs = Nothing

            ' Covers two cases: a marked group whose subtree runs to the end of the table, and
            ' method 3 with no parent. In the second case the level goes from 0 to 1 and the group
            ' is appended after the last root. And binds tighter than Or here. When neither case
            ' applies and no row matched, the commit runs without giving the new group a path.
            If lLastRootLevel <> 0 Or (sGroup = "" Or sGroup = "0") And lMethod = 3 Then

                If lMethod = 3 Then lLastRootLevel = lLastRootLevel + 1
                sPosition(lLastRootLevel) = sPosition(lLastRootLevel) + 1

                sSearchedTree = ""
                For i = 1 To lLastRootLevel
                    sSearchedTree = sSearchedTree & Sys.Tools.StringFunctions.Format(sPosition(i), "0000") & "."
                Next i

                If Sys.Data.DataMethods2.glDBUpdate(oClientInfo, sTable, sGroupTree & "='" & sSearchedTree & "'", Sys.Tools.StringFunctions.Replace(sWhere, "$1", msKey2Sql(sNewGroup, bChar))) <> 1 _
                Then
                    sErrorMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten!")
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                    Exit Function
                End If
                lLastRootLevel = 0
            End If

            gbInsertGroupTree = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
        Catch ee As Exception
            oClientInfo.LogSysEvent("Error in gbInsertGroupTree: " & ee.Message)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            ' Rolls back before rethrowing so partial renumbering is undone, and the caller still
            ' receives the exception.
            Throw ee
        Finally
            ' Closes the recordset used for the column size on every exit, once it has been
            ' opened.
            If Not rsTree Is Nothing Then rsTree.Close()
        End Try

    End Function

    Public Shared Function gbDeleteGroupTree(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sEntity As String, ByVal sGroup As String, _
                                             ByRef sErrorMsg As String) As Boolean
        Return gbDeleteGroupTree(oClientInfo, sEntity, sGroup, sErrorMsg, "")
    End Function

    Public Shared Function gbDeleteGroupTree(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sEntity As String, ByVal sGroup As String, _
                                             ByRef sErrorMsg As String, ByVal sAdditionalClause As String) As Boolean
       
        ' Treats sGroup as a key value, not as a path.
        return gbDeleteGroupTree(oClientInfo, sEntity, sGroup, sErrorMsg, sAdditionalClause, false) 
    End Function

    ''' <summary>
    ''' Takes a group and its descendants out of the tree by setting their paths to Null, while the
    ''' rows themselves stay. Returns True once a path was found and the update was issued, whatever
    ''' row count it returned. Returns False when the entity or the group's path is not found.
    ''' </summary>
    Public Shared Function gbDeleteGroupTree(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sEntity As String, ByVal sGroup As String, _
                                             ByRef sErrorMsg As String, ByVal sAdditionalClause As String, ByVal bGroupIsTreeValue as Boolean) As Boolean

        Dim rs As Sys.Data.Recordset
        Dim sWhere As String
        Dim sUpdateCrit As String
        Dim bChar As Boolean
        Dim sTable As String
        Dim sIndexFld As String
        Dim sDefault As String
        Dim sGroupTree As String
        Dim sSearchedTree As String

        Try

            rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsEntities", "EntityName=" & Sys.Data.DataTools.gsStr2Sql(sEntity))
            If rs.EOF Then
                gbDeleteGroupTree = False
                Exit Function
            End If

            sTable = rs("DBTableName").sValue
            sIndexFld = rs("DBIndexField").sValue
            sGroupTree = rs("GroupTreeField").sValue
            sDefault = rs("DBDefaultClause").sValue
            sDefault = Sys.Tools.StringFunctions.Replace(sDefault, "$Database$", oClientInfo.oClientProperties.sCurrentDatabase(False))
            sDefault = Sys.Tools.StringFunctions.Replace(sDefault, "$User$", oClientInfo.oClientProperties.sCurrentUser)
            sDefault = Sys.Tools.StringFunctions.Replace(sDefault, "$Division$", oClientInfo.oClientProperties.lDivisionNr)
            sDefault = Sys.Tools.StringFunctions.Replace(sDefault, "$Language$", oClientInfo.oClientProperties.sCurrentLanguage)


            If sGroupTree = "" Then
                sGroupTree = Sys.Tools.StringFunctions.Left(sEntity, Sys.Tools.StringFunctions.Len(sEntity) - 1) & "Tree"
            End If


            ' When a path is passed in directly, the key lookup is skipped and bChar and sWhere
            ' are never set.
            if (not bGroupIsTreeValue) then
            
            bChar = (rs("DBIndexFieldType").lValue = 0)

            sWhere = sIndexFld & " = " & msKey2Sql(sGroup, bChar)

            sWhere = Sys.Data.DataTools.gsClauseAnd(sWhere, sDefault)
            sWhere = Sys.Data.DataTools.gsClauseAnd(sWhere, sAdditionalClause, (sAdditionalClause <> ""))

            sSearchedTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, sGroupTree, sTable, sWhere)
            else
                sSearchedTree = sGroup
             end if
            
            If sSearchedTree <> "" Then

                ' Prefix match that includes the trailing dot: 0001. matches 0001. and 0001.0002.
                ' but not 0010.
                sUpdateCrit = sGroupTree & " like " & Sys.Data.DataTools.gsStr2Sql(sSearchedTree & "%")

                sUpdateCrit = Sys.Data.DataTools.gsClauseAnd(sUpdateCrit, sDefault)
                sUpdateCrit = Sys.Data.DataTools.gsClauseAnd(sUpdateCrit, sAdditionalClause, (sAdditionalClause <> ""))

                ' Siblings after the removed subtree keep their numbers until gbInsertGroupTree
                ' renumbers them.
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, sTable, sGroupTree & " = Null", sUpdateCrit)


                gbDeleteGroupTree = True

            End If

        Catch ee As Exception
            oClientInfo.LogSysEvent("Error in gbDeleteGroupTree: " & ee.Message)
            Throw ee
        Finally
            If Not rs Is Nothing Then rs.Close()
        End Try


    End Function

    ''' <summary>
    ''' Character keys are quoted by gsStr2Sql. Other keys are parsed as a decimal with the
    ''' invariant culture and written back the same way, so 1e3 becomes 1000. Text that is not a
    ''' number raises a FormatException.
    ''' </summary>
    Private Shared Function msKey2Sql(ByVal sValue As String, ByVal bChar As Boolean) As String
        If bChar Then
            Return Sys.Data.DataTools.gsStr2Sql(sValue)
        End If
        Return Decimal.Parse(sValue, Global.System.Globalization.NumberStyles.Float, Global.System.Globalization.CultureInfo.InvariantCulture) _
            .ToString(Global.System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
