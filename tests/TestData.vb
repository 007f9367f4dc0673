Imports dorrador.Sys.Data

''' <summary>Loads a test data script (tests/data/*.sql) into the customer database once per test run.</summary>
Public Module TestData
    ''' <summary>
    ''' Names of scripts already run, shared by every caller for the life of the process. The set
    ''' compares case-sensitively, so the same file named in two spellings runs twice.
    ''' </summary>
    Private ReadOnly mcolLoaded As New HashSet(Of String)

    Public Sub gLoadOnce(ByVal oClientInfo As ClientInfo, ByVal sScript As String)
        SyncLock mcolLoaded
            If mcolLoaded.Contains(sScript) Then Return
            Dim sText As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", sScript))
            ' Statements end at a semicolon followed by a line break; a semicolon with more text
            ' after it on the same line stays inside its statement.
            For Each sStatement As String In Text.RegularExpressions.Regex.Split(sText, ";\s*\r?\n")
                ' Multiline makes ^ and $ match at each line, so whole comment lines are dropped
                ' before trimming, and a chunk holding only comments is skipped.
                Dim sSql As String = Text.RegularExpressions.Regex.Replace(sStatement, "^\s*--.*$", "", Text.RegularExpressions.RegexOptions.Multiline).Trim()
                If sSql <> "" Then DataMethods2.glDBExecute(oClientInfo, sSql)
            Next
            ' The script is marked only after every statement has run, so a script that throws
            ' partway is run again from the start on the next call.
            mcolLoaded.Add(sScript)
        End SyncLock
    End Sub
End Module
