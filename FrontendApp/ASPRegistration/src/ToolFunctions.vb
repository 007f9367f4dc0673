Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Email
Imports dorrador.Sys.FileObjects

Public Class ToolFunctions


Public Shared bDebugMode As Boolean = False


#Region "####################### Database Creation and Handling ###########################"

    ''' <summary>
    ''' Backing field for sServer. Because it is Shared, one server name is in effect for the whole
    ''' process, and changing it redirects every later database call in this class, including
    ''' gbSetProperties, which reads the field directly.
    ''' </summary>
    Private Shared msServer As String = ""

    Public Shared Property sServer() As String
        Get
            Return msServer
        End Get
        Set(ByVal Value As String)
            msServer = Value
        End Set
    End Property

    ''' <summary>
    ''' Turns a name into a bracket-quoted SQL Server identifier by doubling each closing bracket,
    ''' so "a]b" becomes "[a]]b]". It is used wherever a database name is spliced into ALTER,
    ''' RESTORE, BACKUP, CREATE, DROP or USE text, and for the $1$/$2$ placeholders in the update
    ''' and table queries.
    ''' </summary>
    Private Shared Function msQuoteName(ByVal sName As String) As String
        Return "[" & Replace(sName, "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Loads the database server name from the "SysDBServer" option of the given application
    ''' instance. sServer changes only when the option is non-empty; an empty option returns False
    ''' and keeps the previous server.
    ''' </summary>
    Public Shared Function gbInitfromRegistry(ByVal sAppInstance As String) As Boolean
        Dim sServer As String
        sServer = SysOptions.sOption("SysDBServer", sAppInstance)
        If sServer <> "" Then
            ' Qualified with the class name because the local variable sServer hides the shared
            ' property inside this method.
            ToolFunctions.sServer = sServer
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Restores sDatabaseName from a backup file on the current server, replacing any existing
    ''' database of that name. lFileID selects the backup set inside the file, which matters when
    ''' gbBackupDatabase appended several sets to one file. When data or log target paths are given,
    ''' the logical file names are first read from the backup through gsGetLogicalDBName and MOVE
    ''' clauses are added. Any exception is logged and turned into False.
    ''' </summary>
    Public Shared Function gbRestoreDatabase(ByVal oAdminInfo As AdminInfo, ByVal sDatabaseName As String, ByVal sSrcFilePath As String, Optional ByVal sDestPathData As String = "", Optional ByVal sDestPathLog As String = "", Optional ByVal bForce As Boolean = False, Optional ByVal lFileID As Integer = 1) As Boolean
        Dim oDatabase As Database
        Dim sSql As String
        Try
            ' Backup set positions start at 1, so a file ID of 0 is rejected before any connection
            ' is opened.
            If lFileID = 0 Then
                Return False
            End If

            oDatabase = oAdminInfo.oMasterDB(sServer)
            If Not oDatabase.bConnect() Then
                oAdminInfo.LogSysEvent("Es konnte keine Verbindung zum Server hergestellt werden:" & sServer)
                Return False
            End If
            If bForce Then

            End If
            ' ROLLBACK IMMEDIATE disconnects other sessions and rolls back their open
            ' transactions, giving the restore the exclusive access that REPLACE over an existing
            ' database needs.
            sSql = "ALTER DATABASE " & msQuoteName(sDatabaseName) & " SET SINGLE_USER    WITH ROLLBACK IMMEDIATE"
            oDatabase.lExecute(sSql)

            ' The source path goes inside a single-quoted literal and is read by the SQL Server
            ' service, so it must be a path that machine can see. REPLACE lets the restore
            ' overwrite an existing database of the same name.
            sSql = "RESTORE DATABASE " & msQuoteName(sDatabaseName) & " FROM DISK ='" & sSrcFilePath & "' WITH File=" & lFileID & ", unload, Replace"

            ' Each MOVE clause triggers its own FILELISTONLY query through gsGetLogicalDBName,
            ' with "D" selecting the data file and "L" the log file of the same backup set. If
            ' that lookup fails it returns an empty string, and the clause then names an empty
            ' logical file.
            If sDestPathData <> "" Then
                sSql = sSql & ", MOVE '" & gsGetLogicalDBName(oAdminInfo, sSrcFilePath, "D", lFileID) & "' TO '" & sDestPathData & "' "
            End If
            If sDestPathLog <> "" Then
                sSql = sSql & ", MOVE '" & gsGetLogicalDBName(oAdminInfo, sSrcFilePath, "L", lFileID) & "' TO '" & sDestPathLog & "' "
            End If
            oDatabase.lExecute(sSql)

            Return True

        Catch ex As Exception
            oAdminInfo.LogSysEvent("Die Datenbank konnte nicht wiederhergestellt werden:" & sDatabaseName & vbCrLf() & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs RESTORE FILELISTONLY against the backup set and returns the LogicalName of the row
    ''' whose upper-cased Type equals sNameType. Only the row value is upper-cased, so sNameType has
    ''' to be passed in upper case. When the set holds several files of that type, the last matching
    ''' row wins. A failed connection or any exception gives an empty string.
    ''' </summary>
    Public Shared Function gsGetLogicalDBName(ByVal oAdminInfo As AdminInfo, ByVal sSrcFilePath As String, Optional ByVal sNameType As String = "D", Optional ByVal lFileID As Integer = 1) As String
        Dim rsTemp As dorrador.Sys.Data.Recordset
        Dim sSql As String
        Dim sTemp As String = ""

        Try
            Dim oDatabase As Database
            oDatabase = oAdminInfo.oMasterDB(sServer)
            If Not oDatabase.bConnect() Then
                oAdminInfo.LogSysEvent("Es konnte keine Verbindung zum Server hergestellt werden:" & sServer)
                Return ""
            End If
            sSql = "RESTORE FileListOnly  FROM DISK ='" & sSrcFilePath & "'  WITH File=" & lFileID
            rsTemp = oAdminInfo.oMasterDB(sServer).rsOpenRecordset(sSql)
            Do While Not rsTemp.EOF
                If UCase(rsTemp.Item("Type").sValue) = sNameType Then
                    sTemp = rsTemp.Item("LogicalName").sValue
                End If
                rsTemp.MoveNext()
            Loop
        Catch ex As Exception
            oAdminInfo.LogSysEvent("Error in  gsGetLogicalDBName:" & vbCrLf() & ex.Message)
            Return ""
        End Try
        Return sTemp
    End Function

    ''' <summary>
    ''' Backs up sDatabaseName into sDestFilePath on the current server. BACKUP without INIT adds a
    ''' new set to an existing file, so the file is deleted first unless bAppendToMedium is set;
    ''' with appending, the new set's position is the file ID gsGetLogicalDBName and
    ''' gbRestoreDatabase later need.
    ''' </summary>
    Public Shared Function gbBackupDatabase(ByVal oAdminInfo As AdminInfo, ByVal sDatabaseName As String, ByVal sDestFilePath As String, Optional ByVal bAppendToMedium As Boolean = False) As Boolean
        Dim oDatabase As Database
        Dim sSql As String
        Try

            ' The existence test and deletion run in this process's file system while BACKUP
            ' writes on the SQL Server machine, so the deletion reaches the backup file only when
            ' both see the same path.
            If dorrador.Sys.FileObjects.FileSystem.FileExists(sDestFilePath) And Not bAppendToMedium Then
                dorrador.Sys.FileObjects.FileSystem.DeleteFile(sDestFilePath, True)
            End If
            oDatabase = oAdminInfo.oMasterDB(sServer)
            If Not oDatabase.bConnect() Then
                oAdminInfo.LogSysEvent("Es konnte keine Verbindung zum Server hergestellt werden:" & sServer)
                Return False
            End If
            sSql = "BACKUP DATABASE " & msQuoteName(sDatabaseName) & " TO DISK ='" & sDestFilePath & "' WITH Nounload "
            oDatabase.lExecute(sSql)


            Return True

        Catch ex As Exception
            oAdminInfo.LogSysEvent("Die Datenbank konnte nicht gesichert werden:" & sDatabaseName & vbCrLf() & ex.Message)
            Return False
        End Try

    End Function


#End Region


#Region "####################### File Handling  ###########################"

    Function gbTransferFile(ByVal sSource As String) As Boolean

        Dim sDestination As String = ""
        Dim oFileSystem As New dorrador.Sys.FileObjects.FileSystem
        Dim sLogError As String = sDestination
    End Function


    ''' <summary>
    ''' Reads only the first line of a script file and, when it contains the header that
    ''' gfsGetInsertFromDataBase writes, returns the database name, creation date and table count as
    ''' three labelled lines. Files without the header give an empty string.
    ''' </summary>
    Public Shared Function gsGetScriptBackupInfo(ByVal oAdminInfo As AdminInfo, ByVal sPath As String) As String
        Dim sTemp As String = ""
        Try
            Dim lIndex As Integer
            Dim sBuffer As String
            Dim sParts As String

            sBuffer = gfsReadFromFile(oAdminInfo, sPath, 1).sString

            ' InStr is 1-based: for the line "-- MF-BACKUPINFO:Sales;D;12" the marker starts at
            ' position 4, and since the marker is 14 characters long, Mid from position 18 yields
            ' "Sales;D;12".
            lIndex = InStr(1, sBuffer, "MF-BACKUPINFO:")

            If lIndex <> 0 Then
                ' The length test requires at least two characters after the marker. If the
                ' remainder has fewer than three parts, the Split index raises, the exception is
                ' logged, and whatever lines were already placed in sTemp are returned.
                If Len(sBuffer) > lIndex + 14 Then
                    sParts = Mid(sBuffer, lIndex + 14)
                    sTemp = "Original Name:" & Split(sParts, ";")(0) & vbCrLf
                    sTemp = sTemp & "Created:" & Split(sParts, ";")(1) & vbCrLf
                    sTemp = sTemp & "Tables:" & Split(sParts, ";")(2) & vbCrLf
                    Return sTemp
                End If

            End If


        Catch ex As Exception
            oAdminInfo.LogSysEvent("Error in gfsReadFromFile: " & vbCrLf() & ex.Message)
        End Try
        Return sTemp
    End Function

    ''' <summary>
    ''' Returns the file contents as a FastString: the whole file when lRows is -1, otherwise that
    ''' many ReadLine results. A missing file gives an empty FastString without logging. After an
    ''' exception the function ends without a Return and yields Nothing, so callers that use
    ''' .sString on the result fail inside their own exception handlers.
    ''' </summary>
    Public Shared Function gfsReadFromFile(ByVal oAdminInfo As AdminInfo, ByVal sPath As String, Optional ByVal lRows As Integer = -1) As dorrador.Sys.Tools.FastString
        Dim fsTemp As New dorrador.Sys.Tools.FastString
        Try
            Dim oFile As dorrador.Sys.FileObjects.FileReader
            If dorrador.Sys.FileObjects.FileSystem.FileExists(sPath) Then
                oFile = dorrador.Sys.FileObjects.FileSystem.OpenTextFile(sPath)
            Else
                Return fsTemp
            End If
            If lRows = -1 Then
                fsTemp.bAppend(oFile.ReadAll)
            Else
                ' ReadLine drops the line break and bAppend adds none, so several requested lines
                ' are joined into one string with no separators.
                For i As Integer = 1 To lRows
                    fsTemp.bAppend(oFile.ReadLine)
                Next
            End If
            oFile.Close()
            Return fsTemp
        Catch ex As Exception
            oAdminInfo.LogSysEvent("Error in gfsReadFromFile: " & vbCrLf() & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes the FastString's text to sPath through CreateTextFile and returns True. On an
    ''' exception it logs and falls out of the function, which returns the Boolean default False.
    ''' </summary>
    Public Shared Function gbWriteToFile(ByVal oAdminInfo As AdminInfo, ByVal sPath As String, ByRef ofsData As dorrador.Sys.Tools.FastString) As Boolean
        Try
            Dim oFile As dorrador.Sys.FileObjects.FileWriter
            oFile = dorrador.Sys.FileObjects.FileSystem.CreateTextFile(sPath, True)
            oFile.Write(ofsData.sString)
            oFile.Close()
            Return True
        Catch ex As Exception
            oAdminInfo.LogSysEvent("Error in gbWriteToFile: " & vbCrLf() & ex.Message)
        End Try
    End Function


#End Region


#Region "####################### Sql Scripts  ###########################"


    ''' <summary>
    ''' Erzeugt ein Script aus allen INSERT-Statements einer Datenbank
    ''' </summary>
    ''' <param name="oAdminInfo">AdminInfo-Objekt</param>
    ''' <param name="sDataBaseName">Name der Datenbank</param>
    ''' <param name="bWithDeleteStmt">Gibt an ob DELETE-Statements erzeugt werden sollen</param>
    ''' <param name="bNullToString">Gibt an ob bei NULL stattdessen '' geschrieben werden soll</param>
    ''' <param name="bWithDBName">Gibt an ob der Datenbankname in den Namen der Tabelle einbezogen werden soll</param>
    ''' <returns></returns>    
    Public Shared Function gfsGetInsertFromDataBase(ByVal oAdminInfo As AdminInfo, ByVal sDataBaseName As String, Optional ByVal bWithDeleteStmt As Boolean = True, Optional ByVal bNullToString As Boolean = False, Optional ByVal bWithDBName As Boolean = False, Optional ByVal bSplitStatements As Boolean = True) As FastString
        ' Builds a data-only script for a whole database: a header line, DELETE statements for
        ' every user table, then one INSERT block per table, each block closed with GO so
        ' gcsGetSqlCommands can split it again. The table order comes from mbGetTables, where
        ' referenced tables precede the tables that reference them; deleting in reverse order
        ' removes child rows before their parents, and inserting in forward order loads parents
        ' first. The result of bConnect is not checked here.
        Dim colTables As New Collection
        Dim i As Integer
        Dim oDatabase As Database
        Dim fsTemp As New FastString
        Dim StrTableName As String

        oDatabase = oAdminInfo.oMasterDB(sServer)
        oDatabase.bConnect()

        ' An empty start table makes mbGetTables walk all user tables of the database, filling
        ' colTables in dependency order. The header written next is the line gsGetScriptBackupInfo
        ' parses, in the form name;date;table count.
        mbGetTables(oDatabase, sDataBaseName, "", colTables)

        ' Bau Header
        fsTemp.bAppend("-- MF-BACKUPINFO:" & sDataBaseName & ";" & gsCStr(Date.Today) & ";" & gsCStr(colTables.Count()) & vbCrLf)

        If bWithDeleteStmt Then
            fsTemp.bAppend("-- //////// DELETE /////////" & vbCrLf)
            ' Iterates the collection backwards so that tables referencing others are deleted
            ' before the tables they point to.
            For i = colTables.Count() - 1 To 0 Step -1
                fsTemp.bAppend("DELETE " & colTables(i) & vbCrLf)
            Next i

        End If
        ' This GO closes the DELETE batch; gcsGetSqlCommands only recognises the capital letters
        ' GO directly followed by CR LF.
        fsTemp.bAppend("GO" & vbCrLf)
        fsTemp.bAppend("-- //////// INSERT /////////" & vbCrLf)

        For i = 0 To colTables.Count() - 1
            StrTableName = colTables(i)
            fsTemp.bAppend("-- ////////" & StrTableName & "////////////" & vbCrLf)
            ' Passes False for the delete flag because the deletes were already written above, and
            ' no WHERE clause, so every row of the table is exported. A table whose export fails
            ' contributes an empty string and the loop continues with the next table.
            fsTemp.bAppend(gsGetInsertFromTable(oAdminInfo, sDataBaseName, StrTableName, bNullToString, bWithDBName, False, "", bSplitStatements) & vbCrLf)
            fsTemp.bAppend("GO" & vbCrLf)
        Next i

        Return fsTemp
    End Function


    ''' <summary>
    ''' Erzeugt ein Script für alle INSERT-Statements einer Tabelle
    ''' </summary>
    ''' <param name="oAdminInfo">AdminInfo-Objekt</param>
    ''' <param name="sDataBaseName">Name der Datenbank</param>
    ''' <param name="chkNullToString">Gibt an ob bei NULL stattdessen '' geschrieben werden soll</param>
    ''' <param name="chkWithDBName">Gibt an ob der Datenbankname in den Namen der Tabelle einbezogen werden soll</param>
    ''' <param name="bWithDeleteStmt">Gibt an ob DELETE-Statements erzeugt werden sollen</param>
    ''' <returns></returns>
    Public Shared Function gsGetInsertFromTable(ByVal oAdminInfo As AdminInfo, ByVal sDataBaseName As String, ByVal sTableName As String, ByVal chkNullToString As Boolean, ByVal chkWithDBName As Boolean, Optional ByVal bWithDeleteStmt As Boolean = True, Optional ByVal sClause As String = "", Optional ByVal bSplitStatements As Boolean = True) As String
        ' Exports the rows of one table as INSERT statements. It switches the master connection to
        ' sDataBaseName with USE, reads all rows (optionally filtered by sClause), builds the
        ' column list once from the field metadata and then one VALUES list per row. Strings go
        ' through gsStr2Sql, date/time values through gsDateTime2Sql and other types through Str.
        ' The connection is closed at the end; any exception is logged and gives an empty string.
        Dim sField As String = ""
        Dim sValue As String
        Dim sInsert As String
        Dim oDatabase As Database
        Dim fsTemp As FastString
        Dim i As Integer
        Dim lCount As Integer
        ' Batch size for the optional GO lines: with 450 rows, GO follows the 200th and 400th
        ' INSERT, and the last 50 rows are left for the caller's own GO.
        Const lMaxRecord As Integer = 200
        Dim rsRecordset As Recordset
        Dim sSql As String

        Try
            fsTemp = New FastString
            oDatabase = oAdminInfo.oMasterDB(sServer)
            oDatabase.bConnect()
            ' Select Database
            sSql = "USE " & msQuoteName(sDataBaseName)
            oDatabase.lExecute(sSql)

            ' sTableName and sClause are used exactly as given, so the caller must pass a form the
            ' server resolves in the selected database.
            sSql = "Select * from " & sTableName & IIf(sClause <> "", " WHERE " & sClause, "")
            rsRecordset = oDatabase.rsOpenRecordset(sSql)

            ' Auto-increment columns are left out of both the column list and the values, so the
            ' target table assigns new identity values when the script runs.
            For i = 0 To rsRecordset.Fields.Count - 1
                If Not rsRecordset.Fields(i).IsAutoIncrement Then
                    sField = sField & IIf(sField <> "", ",", "") & rsRecordset.Fields(i).Name
                End If
            Next i

            ' Only used when called directly; gfsGetInsertFromDataBase passes False because it
            ' writes all deletes in dependency order itself.
            If bWithDeleteStmt Then
                fsTemp.bAppend("DELETE " & sTableName & vbCrLf())
            End If

            lCount = 0


            Do While Not rsRecordset.EOF
                sInsert = ""
                For i = 0 To rsRecordset.Fields.Count - 1
                    If Not rsRecordset.Fields(i).IsAutoIncrement Then

                        ' For string and date/time columns a database NULL becomes '' when
                        ' chkNullToString is set and NULL otherwise; other column types always
                        ' write NULL.
                        If rsRecordset.Fields(i).Type = DataTypeFunctions.wfEnumDataTypes.wfDataTypeString Then
                            If IsDBNull(rsRecordset.Fields(i)) Then
                                sInsert = sInsert & IIf(Len(sInsert) > 0, ",", "") & IIf(chkNullToString, "''", "NULL")
                            Else
                                sValue = rsRecordset.Fields(i).sValue
                                sInsert = sInsert & IIf(Len(sInsert) > 0, ",", "") & gsStr2Sql(sValue)
                            End If
                        ElseIf rsRecordset.Fields(i).Type = DataTypeFunctions.wfEnumDataTypes.wfDataTypeDateTime Then
                            If IsDBNull(rsRecordset.Fields(i)) Then
                                sInsert = sInsert & IIf(Len(sInsert) > 0, ",", "") & IIf(chkNullToString, "''", "NULL")
                            Else
                                sInsert = sInsert & IIf(Len(sInsert) > 0, ",", "") & gsDateTime2Sql(rsRecordset.Fields(i).Value)
                            End If
                        Else
                            If IsDBNull(rsRecordset.Fields(i)) Then
                                sInsert = sInsert & IIf(Len(sInsert) > 0, ",", "") & "NULL"
                            Else
                                ' Str formats numbers with a period as decimal separator
                                ' regardless of culture and puts a leading space before
                                ' non-negative values, so 3.5 becomes " 3.5", which SQL accepts.
                                sInsert = sInsert & IIf(Len(sInsert) > 0, ",", "") & Str(rsRecordset.Fields(i).Value)
                            End If
                        End If

                    End If
                Next i

                ' The column list and the values list are built with the same skip rule for
                ' auto-increment fields, so positions line up: columns A,B with values x and 5
                ' give "INSERT T (A,B) VALUES ( <x as SQL>, 5 )".
                sInsert = "INSERT " & sTableName & " (" & sField & ") VALUES ( " & sInsert & " )"
                lCount = lCount + 1

                ' lCount is reset when it reaches the batch size, so GO is placed after rows 200,
                ' 400, 600 and so on when splitting is enabled.
                If lCount = lMaxRecord Then
                    If bSplitStatements Then
                        sInsert = sInsert & vbCrLf() & "GO" & vbCrLf
                    End If
                    lCount = 0
                End If
                fsTemp.bAppend(sInsert & vbCrLf)
                rsRecordset.MoveNext()
            Loop
            rsRecordset.Close()
            ' Closes the shared master connection; the other methods in this class call bConnect
            ' again before using it.
            oDatabase.bCloseConnection()


            Return fsTemp.sString

        Catch ex As Exception
            oAdminInfo.LogSysEvent(oAdminInfo.sGetTerm("Error in gsGetInsertFromTableDie:" & vbCrLf() & ex.Message))

            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Runs a script against sDataBaseName batch by batch. It returns False for a missing script, a
    ''' failed connection or a database that sysdatabases does not list; otherwise it splits the
    ''' text with gcsGetSqlCommands, switches to the target database and executes the non-empty
    ''' batches. If no exception escapes, it returns True once it gets past the existence check,
    ''' whether or not single batches failed. With bIgnoreErrors False the batches run in one
    ''' transaction that the first failure rolls back.
    ''' </summary>
    Public Shared Function gbExecuteDBScript(ByVal oAdminInfo As AdminInfo, ByVal sDataBaseName As String, ByRef ofsScript As dorrador.Sys.Tools.FastString, Optional ByVal bIgnoreErrors As Boolean = True) As Boolean
        Dim bError As Boolean
        Dim colSqls As Collection
        Dim sCommand As String
        Dim sDesc As String
        Dim i As Integer
        Dim oDatabase As Database
        Dim rsRecordset As Recordset
        Dim sSql As String
        Dim bAborted As Boolean = False

        If IsNull(ofsScript) Then
            Return False
        End If

        oDatabase = oAdminInfo.oMasterDB(sServer)
        If Not oDatabase.bConnect() Then
            Return False
        End If


        ' Switching to master first makes the unqualified sysdatabases name refer to the
        ' server-wide database list.
        sSql = "USE Master"
        oDatabase.lExecute(sSql)

        sSql = "SELECT * FROM sysdatabases WHERE Name=" & DataTools.gsStr2Sql(sDataBaseName)
        rsRecordset = oDatabase.rsOpenRecordset(sSql)
        If rsRecordset.RecordCount = 0 Then
            Return False
        End If

        ' Splitting happens before the USE so a script that cannot be cut still leaves the
        ' connection on master.
        colSqls = gcsGetSqlCommands(oAdminInfo, ofsScript)

        sSql = "USE " & msQuoteName(sDataBaseName)
        oDatabase.lExecute(sSql)

        i = 1

        ' Transactions are opened only when errors matter; in ignore mode each batch stands on its
        ' own and earlier batches stay applied after a later one fails.
        If Not bIgnoreErrors Then
            oDatabase.bBeginTrans()
        End If


        For Each sCommand In colSqls

            Try
                ' full command
                If Trim(Replace(sCommand, vbCrLf(), "")) <> "" Then
                    If InStr(1, sCommand, "--") > 0 Then
                        sDesc = Replace(Left(sCommand, InStr(1, sCommand, vbCrLf())), "/", "")
                    Else
                        sDesc = Left(sCommand, 50)
                    End If
                    oDatabase.lExecute(sCommand)
                End If
            Catch ex As Exception
                bError = True
                If Not bIgnoreErrors Then
                    oDatabase.bRollbackTrans()
                    bAborted = True
                    Exit For
                End If
            End Try
            i = i + 1
        Next

        ' Commits only when a transaction was opened and not already rolled back by a failing
        ' batch.
        If Not bIgnoreErrors And Not bAborted Then
            oDatabase.bCommitTrans()
        End If

        gbExecuteDBScript = True
        oDatabase.bCloseConnection()

    End Function

    ''' <summary>
    ''' Delegates to gbCopyDatabase with the current server and target name first, then the
    ''' template's server and name and the instance name. An empty sTemplateServer makes the
    ''' template come from the same server as the target.
    ''' </summary>
    Public Shared Function gbApplyTemplate(ByVal oAppInstance As AppInstance, ByVal sDataBaseName As String, ByVal sTemplateName As String, Optional ByVal sTemplateServer As String = "") As Boolean

        If sTemplateServer = "" Then
            gbApplyTemplate = gbCopyDatabase(sServer, sDataBaseName, sServer, sTemplateName, oAppInstance.sName)
        Else
            gbApplyTemplate = gbCopyDatabase(sServer, sDataBaseName, sTemplateServer, sTemplateName, oAppInstance.sName)
        End If

    End Function

    ''' <summary>
    ''' Creates sDataBaseName on the current server and fills it from a create script and an
    ''' optional data script. When no create script is passed and a database type is given, the
    ''' script is read from the system database's tsSysConstants entries NewDBScript and SPScript
    ''' and handed back through the ByRef parameter. An existing database is dropped first only with
    ''' bOverwrite. Global databases are also registered in tsDatabases; template databases are
    ''' created empty. The user-count and package arguments are used only for that registration.
    ''' </summary>
    Public Shared Function gbCreateDatabase(ByVal oAppInstance As AppInstance, ByVal sDataBaseName As String, ByVal sDatabaseDesc As String, Optional ByRef ofsScriptCreate As dorrador.Sys.Tools.FastString = Nothing, Optional ByRef ofsScriptData As dorrador.Sys.Tools.FastString = Nothing, Optional ByVal AdminDatabaseType As wfEnumAdminDatabaseTypes = wfEnumAdminDatabaseTypes.wfDatabaseTypeNone, Optional ByVal sSqlServerPath As String = "", Optional ByVal bOverwrite As Boolean = False, Optional ByVal nMaxUserCount As Integer = 0, Optional ByVal nUserCount1 As Integer = 0, Optional ByVal nUserCount3 As Integer = 0, Optional ByVal nUserCount5 As Integer = 0, Optional ByVal nUserCount10 As Integer = 0, Optional ByVal nPackageID As Integer = 0) As Boolean
        Dim bOK As Boolean
        Dim oAdminInfo As AdminInfo = Nothing
        Dim oDatabase As Database
        Dim rsRecordset As Recordset
        Dim sSqlCreate As String
        Dim sSql As String
        Try

            ' Without sSqlServerPath the server's default file locations are used.
            sSqlCreate = "CREATE DATABASE " & msQuoteName(sDataBaseName)

            ' With a path, slashes become backslashes and one backslash is added if missing: path
            ' "D:/sql/data" and name "Acme" give files D:\sql\data\Acme.mdf and
            ' D:\sql\data\Acme.ldf with logical names Acme_dat and Acme_log. Single quotes in the
            ' name are doubled for the string literals.
            If sSqlServerPath <> "" Then
                Dim sNameLiteral As String = Replace(sDataBaseName, "'", "''")
                sSqlServerPath = Replace(sSqlServerPath, "/", "\")
                sSqlCreate = sSqlCreate & " ON (NAME='" & sNameLiteral & "_dat',FILENAME = '" & sSqlServerPath & IIf(Right(sSqlServerPath, 1) = "\", "", "\") & sNameLiteral & ".mdf') LOG ON (NAME='" & sNameLiteral & "_log',FILENAME = '" & sSqlServerPath & IIf(Right(sSqlServerPath, 1) = "\", "", "\") & sNameLiteral & ".ldf')"
            End If

            oAdminInfo = oAppInstance.oAdminInfo
            oDatabase = oAdminInfo.oMasterDB(sServer)
            If Not oDatabase.bConnect() Then
                Return False
            End If

            ' An existing database without bOverwrite is refused before any script is loaded or
            ' anything is changed.
            If gbCheckDBExists(oAdminInfo, sDataBaseName) And Not bOverwrite Then
                Return False
            End If
            ' This branch builds the create script itself; the Else branch runs whatever script
            ' the caller supplied.
            If ofsScriptCreate Is Nothing And AdminDatabaseType <> wfEnumAdminDatabaseTypes.wfDatabaseTypeNone Then
                ' complete DB is dropped and created new

                ' *** Create Global DB Script and execute
                If Not gbCheckDBExists(oAdminInfo, oAppInstance.oSystemDB.sDBName) Then
                    Return False
                End If

                sSql = "Use " & msQuoteName(oAppInstance.oSystemDB.sDBName)
                oDatabase.lExecute(sSql)
                sSql = "SELECT ConstantValue FROM tsSysConstants WHERE ConstantName='NewDBScript'"
                rsRecordset = oDatabase.rsOpenRecordset(sSql)
                If rsRecordset.EOF Then
                    Return False
                End If
                ' Because ofsScriptCreate is ByRef, the loaded script replaces the caller's
                ' Nothing and can be reused by the caller.
                ofsScriptCreate = New FastString
                ofsScriptCreate.bAppend(rsRecordset.Item("ConstantValue").sValue)
                rsRecordset.Close()
                sSql = "SELECT ConstantValue FROM tsSysConstants WHERE ConstantName='SPScript'"
                rsRecordset = oDatabase.rsOpenRecordset(sSql)
                If Not rsRecordset.EOF Then
                    ' The stored-procedure script is optional and is joined with a line break so
                    ' its first line does not merge with the last line of the create script.
                    ofsScriptCreate.bAppend(vbCrLf)
                    ofsScriptCreate.bAppend(rsRecordset.Item("ConstantValue").sValue)
                    rsRecordset.Close()
                End If


                If gbCheckDBExists(oAdminInfo, sDataBaseName) Then
                    If bOverwrite Then
                        ' Datenbank löschen
                        sSql = "ALTER DATABASE " & msQuoteName(sDataBaseName) & " SET SINGLE_USER    WITH ROLLBACK IMMEDIATE"
                        oDatabase.lExecute(sSql)
                        sSql = "DROP DATABASE " & msQuoteName(sDataBaseName)
                        oDatabase.lExecute(sSql)
                    Else
                        Return False
                    End If
                End If

                'Create Database
                oDatabase.lExecute(sSqlCreate)

                ' By this point the empty database already exists; the case decides what is put
                ' into it. An unknown type returns False and leaves that empty database in place.
                Select Case AdminDatabaseType
                    Case wfEnumAdminDatabaseTypes.wfDatabaseTypeGlobal


                        '********* Execute Global DB script
                        If Not gbCheckDBExists(oAdminInfo, oAppInstance.oGlobalDB.sDBName) Then
                            Return False
                        End If

                        bOK = gbExecuteDBScript(oAdminInfo, sDataBaseName, ofsScriptCreate)
                        If Not ofsScriptData Is Nothing Then
                            ' bOK is overwritten by the data script's result, so the returned
                            ' value reflects the last script executed, not both.
                            bOK = gbExecuteDBScript(oAdminInfo, sDataBaseName, ofsScriptData)
                        End If

                        ' Register database 
                        gbRegDatabase(oAppInstance, sDataBaseName, sDatabaseDesc, "", nMaxUserCount, nUserCount1, nUserCount3, nUserCount5, nUserCount10, nPackageID)

                    Case wfEnumAdminDatabaseTypes.wfDatabaseTypeUser

                        ' ****** user database created
                        bOK = gbExecuteDBScript(oAdminInfo, sDataBaseName, ofsScriptCreate)
                        If Not ofsScriptData Is Nothing Then
                            bOK = gbExecuteDBScript(oAdminInfo, sDataBaseName, ofsScriptData)
                        End If

                    Case wfEnumAdminDatabaseTypes.wfDatabaseTypeTemplate
                        ' Template databases are left empty here; gbApplyTemplate is the path that
                        ' fills databases from a template.
                        bOK = True
                    Case Else
                        Return False
                End Select


            Else
                ' Database is only completed; therefore an existing database must first be dropped

                'Check if db exists
                If gbCheckDBExists(oAdminInfo, sDataBaseName) Then
                    If bOverwrite Then
                        ' Datenbank löschen
                        sSql = "ALTER DATABASE " & msQuoteName(sDataBaseName) & " SET SINGLE_USER    WITH ROLLBACK IMMEDIATE"
                        oDatabase.lExecute(sSql)
                        sSql = "DROP DATABASE " & msQuoteName(sDataBaseName)
                        oDatabase.lExecute(sSql)
                    Else
                        Return False
                    End If
                End If
                ' Creates the database from the prepared statement and runs the supplied scripts;
                ' as in the global case, the data script's result replaces the create script's.
                oDatabase.lExecute(sSqlCreate)
                bOK = gbExecuteDBScript(oAdminInfo, sDataBaseName, ofsScriptCreate)
                If Not ofsScriptData Is Nothing Then
                    bOK = gbExecuteDBScript(oAdminInfo, sDataBaseName, ofsScriptData)
                End If
            End If
            ' The early Return statements above leave without reaching this close.
            oDatabase.bCloseConnection()

            Return bOK
        Catch ex As Exception
            gbCreateDatabase = False
            oAdminInfo.LogSysEvent("Error in gbCreateDatabase:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Splits a script into batches at the separator "GO" plus CR LF, ignoring separators inside
    ''' single-quoted literals. o is the in-literal flag; a doubled quote '' toggles it twice, so
    ''' escaped quotes leave the state unchanged. An empty script gives an empty collection. The
    ''' text is expected to end with "GO" and CR LF: the final batch is cut four characters short of
    ''' the end, which removes exactly that separator.
    ''' </summary>
    Public Shared Function gcsGetSqlCommands(ByVal oAdminInfo As AdminInfo, ByVal ofsScript As FastString) As Collection
        Dim i, o, l As Integer
        Dim colScripts As New Collection
        Dim sScript As String

        sScript = ofsScript.sString()
        l = sScript.Length

        i = 0
        o = 0
        Do Until i = l
            ' Überprüfe auf Hochkommata
            If sScript.ToCharArray(i, 1) = "'" Then
                If o = 1 Then
                    o = 0
                ElseIf o = 0 Then
                    o = 1
                End If
            Else
                ' Überprüfe auf GO mit Cariage Return
                If i < l - 4 Then
                    If sScript.ToCharArray(i, 4) = ("GO" & vbCrLf()) And o = 0 Then
                        ' Mid is 1-based, so Mid(sScript, 1, i) takes the i characters before the
                        ' GO at zero-based position i. The remainder starts at 1-based i + 4,
                        ' which is the line feed of the separator, so each following batch begins
                        ' with that line feed.
                        colScripts.Add(Mid(sScript, 1, i), , , )
                        sScript = Mid(sScript, i + 4)
                        ' Set to -1 because the increment at the end of the loop brings it to 0,
                        ' restarting the scan at the beginning of the shortened text.
                        i = -1
                        l = sScript.Length
                    End If
                Else
                    ' Tracing "X", CR, LF, "G", "O", CR, LF (length 7): no separator is matched
                    ' before i reaches 3, and this call adds the first three characters; i is then
                    ' set so the loop ends.
                    colScripts.Add(Mid(sScript, 1, l - 4), , , )
                    i = l - 1
                End If
            End If
            i = i + 1
        Loop


        Return colScripts

    End Function


    ''' <summary>
    ''' Reports whether a database of that name is listed in master's sysdatabases. A failed
    ''' connection also returns False, so callers cannot tell an unreachable server from a missing
    ''' database. As a side effect the master connection is left on the master database.
    ''' </summary>
    Public Shared Function gbCheckDBExists(ByVal oAdminInfo As AdminInfo, ByVal sDataBaseName As String) As Boolean
        Dim oDatabase As Database = oAdminInfo.oMasterDB(sServer)
        Dim rsRecordset As Recordset
        Dim sSql As String

        If Not oDatabase.bConnect Then
            Return False
        End If


        sSql = "USE Master"
        oDatabase.lExecute(sSql)

        sSql = "SELECT * FROM sysdatabases WHERE Name=" & DataTools.gsStr2Sql(sDataBaseName)
        rsRecordset = oDatabase.rsOpenRecordset(sSql)
        If rsRecordset.RecordCount = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Records a database in tsDatabases of the global database, first deleting any row with the
    ''' same name so that registering twice replaces the entry. ServerName is the current sServer
    ''' and DBName equals the database name. An empty description becomes the database name. The
    ''' Edition column comes from gsDetermineEdition, so the default package 0 stores the edition
    ''' string of the default case. With sUserInitials set, the user is linked through
    ''' gbRegDatabaseUser.
    ''' </summary>
    Public Shared Function gbRegDatabase(ByVal oAppInstance As AppInstance, ByVal sDataBaseName As String, Optional ByVal sDatabaseDesc As String = "", Optional ByVal sUserInitials As String = "", Optional ByVal nMaxUserCount As Integer = 0, Optional ByVal nUserCount1 As Integer = 0, Optional ByVal nUserCount3 As Integer = 0, Optional ByVal nUserCount5 As Integer = 0, Optional ByVal nUserCount10 As Integer = 0, Optional ByVal nPackageID As Integer = 0) As Boolean
        Dim oDatabase As Database
        Dim oAdminInfo As AdminInfo = oAppInstance.oAdminInfo
        Dim sSql As String
        Try
            oDatabase = oAdminInfo.oMasterDB(sServer)
            If Not oDatabase.bConnect() Then
                Return False
            End If
            If Not oAppInstance.oGlobalDB.bConnect() Then
                Return False
            End If

            If sDatabaseDesc = "" Then
                sDatabaseDesc = sDataBaseName
            End If

            sSql = "DELETE tsDatabases WHERE DatabaseName=" & DataTools.gsStr2Sql(sDataBaseName)

            oAppInstance.oGlobalDB.lExecute(sSql)
            ' MF-1584: Aufnehmen der Edition in die Datenbank registrierung
            sSql = "INSERT INTO tsDatabases (DatabaseName, ServerName,DBName,DatabaseDesc,MaxUserCount,UserCount1,UserCount3,UserCount5,UserCount10,PackageID,Edition) " & "VALUES (" & DataTools.gsStr2Sql(sDataBaseName) & "," & DataTools.gsStr2Sql(sServer) & "," & DataTools.gsStr2Sql(sDataBaseName) & "," & DataTools.gsStr2Sql(sDatabaseDesc) & "," & CStr(nMaxUserCount) & "," & CStr(nUserCount1) & "," & CStr(nUserCount3) & "," & CStr(nUserCount5) & "," & CStr(nUserCount10) & "," & CStr(nPackageID) & "," & DataTools.gsStr2Sql(gsDetermineEdition(nPackageID)) & ")"

            oAppInstance.oGlobalDB.lExecute(sSql)

            If sUserInitials <> "" Then
                gbRegDatabaseUser(oAppInstance, sDataBaseName, sUserInitials)
            End If

            Return True

        Catch ex As Exception
            gbRegDatabase = False
            oAdminInfo.LogSysEvent("Error in gbRegDatabase:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Removes the tsDatabases row and then, through gbDeRegDatabaseUser with no initials, all user
    ''' links of the database. gbDeRegDatabaseUser returns without deleting when the database is no
    ''' longer on the server, so this must run before the database is dropped for the links to be
    ''' removed.
    ''' </summary>
    Public Shared Function gbDeRegDatabase(ByVal oAppInstance As AppInstance, ByVal sDataBaseName As String) As Boolean
        Dim oAdminInfo As AdminInfo = oAppInstance.oAdminInfo
        Try

            If Not oAppInstance.oGlobalDB.bConnect() Then
                Return False
            End If

            Dim sSql As String

            sSql = "DELETE tsDatabases WHERE DatabaseName=" & DataTools.gsStr2Sql(sDataBaseName)
            oAppInstance.oGlobalDB.lExecute(sSql)

            ' MF-1584 entfernen der Einträge für das Registrieren von Updates
            gbDeRegDatabaseUser(oAppInstance, sDataBaseName)

            Return True

        Catch ex As Exception
            gbDeRegDatabase = False
            oAdminInfo.LogSysEvent("Error in gbDeRegDatabase:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Links one user to a database in tsUserDatabases. The database must exist on the current
    ''' server; the delete before the insert keeps a repeated call from creating a second row for
    ''' the same pair.
    ''' </summary>
    Public Shared Function gbRegDatabaseUser(ByVal oAppInstance As AppInstance, ByVal sDataBaseName As String, Optional ByVal sUserInitials As String = "SY001") As Boolean
        Dim oDatabase As Database
        Dim oAdminInfo As AdminInfo = oAppInstance.oAdminInfo
        Dim sSql As String
        Try
            oDatabase = oAdminInfo.oMasterDB(sServer)
            If Not oDatabase.bConnect() Then
                Return False
            End If

            If Not oAppInstance.oGlobalDB.bConnect() Then
                Return False
            End If

            If Not gbCheckDBExists(oAdminInfo, sDataBaseName) Then
                Return False
            End If

            sSql = "DELETE tsUserDatabases WHERE DatabaseName=" & DataTools.gsStr2Sql(sDataBaseName) & " AND UserID=" & DataTools.gsStr2Sql(sUserInitials)
            oAppInstance.oGlobalDB.lExecute(sSql)

            sSql = "INSERT INTO tsUserDatabases (UserID,DatabaseName) VALUES (" & DataTools.gsStr2Sql(sUserInitials) & "," & DataTools.gsStr2Sql(sDataBaseName) & " )"
            oAppInstance.oGlobalDB.lExecute(sSql)
            Return True

        Catch ex As Exception
            gbRegDatabaseUser = False
            oAdminInfo.LogSysEvent("Error in gbRegDatabaseUser:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes user links of a database from tsUserDatabases: only the given user's link when
    ''' sUserInitials is set, otherwise the links of all users. Returns False without deleting when
    ''' the database does not exist on the server.
    ''' </summary>
    Public Shared Function gbDeRegDatabaseUser(ByVal oAppInstance As AppInstance, ByVal sDataBaseName As String, Optional ByVal sUserInitials As String = "") As Boolean
        Dim oDatabase As Database
        Dim oAdminInfo As AdminInfo = oAppInstance.oAdminInfo
        Dim sSql As String

        Try
            oDatabase = oAdminInfo.oMasterDB(sServer)
            If Not oDatabase.bConnect() Then
                Return False
            End If

            If Not oAppInstance.oGlobalDB.bConnect() Then
                Return False
            End If

            If Not gbCheckDBExists(oAdminInfo, sDataBaseName) Then
                Return False
            End If

            sSql = "DELETE tsUserDatabases WHERE DatabaseName=" & DataTools.gsStr2Sql(sDataBaseName) & " "
            If sUserInitials <> "" Then
                ' The previous text ends with a space, so the AND clause attaches cleanly.
                sSql = sSql & "AND UserID=" & DataTools.gsStr2Sql(sUserInitials)
            End If
            oAppInstance.oGlobalDB.lExecute(sSql)


            Return True

        Catch ex As Exception
            gbDeRegDatabaseUser = False
            oAdminInfo.LogSysEvent("Error in gbDeRegDatabaseUser:" & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Applies update scripts stored in the system database's tsDBversions to oDataBase. The
    ''' database type selects the DataSource value (1 global, 2 user, 3 template; other types leave
    ''' 0). With bExecAllUpdates the candidates are the versions for that source that the target's
    ''' own tsDBversions does not list yet; otherwise they are the IDs in sVersionIDList, ordered by
    ''' VersionIndex. Each UpdateCommand is run through gbExecuteDBScript. An empty ID list in list
    ''' mode returns False; an exception is logged and yields False.
    ''' </summary>
    Public Shared Function gbExecuteUpdates(ByVal oDataBase As Database, Optional ByVal bExecAllUpdates As Boolean = False, Optional ByVal sVersionIDList As String = "", Optional ByVal bIgnoreErrors As Boolean = True) As Boolean
        Dim oAdminInfo As AdminInfo = oDataBase.oAppInstance.oAdminInfo
        Dim oDatabaseConn As Database
        Dim rsVersions As Recordset
        Dim sSql As String
        Dim lDataSource As Integer
        Dim fsScript As New FastString
        Dim sVersionID As String
        Dim sIDList As String = ""
        Try

            oDatabaseConn = oDataBase
            oDatabaseConn.bConnect()

            Select Case oDataBase.lDatabaseType
                Case wfEnumAdminDatabaseTypes.wfDatabaseTypeGlobal
                    lDataSource = 1
                Case wfEnumAdminDatabaseTypes.wfDatabaseTypeUser
                    lDataSource = 2
                Case wfEnumAdminDatabaseTypes.wfDatabaseTypeTemplate
                    lDataSource = 3
            End Select


            If bExecAllUpdates Then
                ' *** Erzeugt Liste von DBVersions, die noch nicht in der Datenbank ausgeführt wurden
                '     mit Kriterien: 1.Reihenfolge, 2. Datum, 3. ID
                sSql = " SELECT VersionIndex,VersionID,VersionDesc,VersionDate,UpDateCommand FROM $1$..tsDBversions as t1 " _
                  & " WHERE " _
                  & " NOT EXISTS (SELECT VersionID FROM $2$..tsDBversions WHERE VersionID $3$ = t1.VersionID $3$ ) " _
                  & " AND DataSource=" & CStr(lDataSource)
                ' $1$ is the system database holding the catalogue of versions and $2$ the target
                ' database, both bracket-quoted, so the query compares the two tsDBversions tables
                ' across databases.
                sSql = Replace(sSql, "$1$", msQuoteName(oDataBase.oAppInstance.oSystemDB.sDBName), True)
                sSql = Replace(sSql, "$2$", msQuoteName(oDataBase.sDBName), True)
                ' When the server's @@VERSION text contains " 8.0", the VersionID comparison is
                ' made case-sensitive by an explicit collation; in every other case the $3$
                ' placeholders are removed.
                rsVersions = oDatabaseConn.rsOpenRecordset("SELECT @@Version")
                If Not rsVersions.EOF Then
                    If rsVersions.Item(0).sValue.IndexOf(" 8.0") > 0 Then
                        sSql = Replace(sSql, "$3$", "COLLATE Latin1_General_cs_as", True)
                    End If
                End If
                sSql = Replace(sSql, "$3$", "", True)
            Else
                ' *** Erzeugt Liste von DBVersions, die für die Datenbank freigegeben wurden
                '     mit Kriterien: 1.Reihenfolge, 2. Datum, 3. ID
                If sVersionIDList <> "" Then
                    ' Semicolons are accepted as separators too; "V1;V2" becomes two IDs, each
                    ' passed through gsStr2Sql and joined with commas into the IN list.
                    sVersionIDList = Replace(sVersionIDList, ";", ",")
                    For Each sVersionID In Split(sVersionIDList, ",")
                        If sIDList <> "" Then
                            sIDList = sIDList & ","
                        End If
                        sIDList = sIDList & DataTools.gsStr2Sql(sVersionID)

                    Next
                    sSql = " SELECT VersionIndex,VersionID,VersionDesc,UpDateCommand FROM $1$..tsDBversions " _
                      & " WHERE VersionID IN ( " & sIDList & ")" _
                      & "    AND DataSource=" & CStr(lDataSource) _
                      & " ORDER BY VersionIndex"

                    sSql = Replace(sSql, "$1$", msQuoteName(oDataBase.oAppInstance.oSystemDB.sDBName), True)
                Else
                    Return False
                End If
            End If

            rsVersions = oDatabaseConn.rsOpenRecordset(sSql)

            ' Each version's command text is run as its own script, so one version's GO batches
            ' never mix with the next version's.
            Do While Not rsVersions.EOF
                ' Script generieren und ausführen
                fsScript.bClear()
                fsScript.bAppend(rsVersions.Item("UpdateCommand").sValue)
                ' The entry marking the version (UpdateState 2 with today's date) is written in
                ' the Else branch, that is, only when gbExecuteDBScript returns False.
                If gbExecuteDBScript(oAdminInfo, oDataBase.sDBName, fsScript, bIgnoreErrors) Then
                Else
                    Try
                        ' *** Schreibe Eintrag in DBVersions
                        sSql = " DELETE $1$..tsDBVersions WHERE VersionID=" & DataTools.gsStr2Sql(rsVersions.Item("VersionID").sValue) & " " _
                              & " INSERT INTO $1$..tsDBVersions (VersionID,UpdateState,UpdateDate) " _
                              & " VALUES (" & DataTools.gsStr2Sql(rsVersions.Item("VersionID").sValue) & ",2," & gsDateTime2Sql(Date.Today.ToString()) & ")"

                        ' Here $1$ is the target database, unlike the selection query where $1$
                        ' named the system database.
                        sSql = Replace(sSql, "$1$", msQuoteName(oDataBase.sDBName), True)
                        oDatabaseConn.lExecute(sSql)
                    Catch ex As Exception
                        oAdminInfo.LogSysEvent("Error in gExecuteUpdates, creating dbVersion entry:" & ex.Message)

                    End Try
                End If
                rsVersions.MoveNext()
            Loop

            Return True

        Catch ex As Exception
            oAdminInfo.LogSysEvent("Error in gbExecuteUpdates:" & ex.Message)
            Exit Try
        End Try
    End Function

    ''' <summary>
    ''' Drops sDataBaseName from the current server after forcing single-user mode, so connected
    ''' sessions do not block the DROP. A database that does not exist gives False; exceptions are
    ''' logged and also give False.
    ''' </summary>
    Public Shared Function gbDropDatabase(ByVal oAdminInfo As AdminInfo, ByVal sDataBaseName As String) As Boolean
        Dim oDatabase As Database
        Dim sSql As String
        Try
            oDatabase = oAdminInfo.oMasterDB(sServer)
            If Not oDatabase.bConnect() Then
                Return False
            End If

            If gbCheckDBExists(oAdminInfo, sDataBaseName) Then
                sSql = "ALTER DATABASE " & msQuoteName(sDataBaseName) & " SET SINGLE_USER    WITH ROLLBACK IMMEDIATE"
                oDatabase.lExecute(sSql)
                sSql = "DROP DATABASE " & msQuoteName(sDataBaseName)
                oDatabase.lExecute(sSql)
            Else
                Return False
            End If
            Return True

        Catch ex As Exception
            gbDropDatabase = False
            oAdminInfo.LogSysEvent("Error in gbDropDatabase:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Collects table names into colTables in dependency order by depth-first recursion: before a
    ''' table is added, every table it references through a foreign key is visited and added. If
    ''' Orders references Customers, Customers is added first, then Orders. With an empty
    ''' sStartTable it lists all user tables by name and starts the walk from each; the table
    ''' dtproperties is skipped. The collection is keyed by table name, which is how visited tables
    ''' are recognised.
    ''' </summary>
    Private Shared Function mbGetTables(ByVal oDatabase As Database, ByVal sDatabaseName As String, ByVal sStartTable As String, ByVal colTables As Collection) As Boolean
        Dim rsRecordset As Recordset
        Dim sSql, sTable As String
        sTable = ""

        If sStartTable = "" Then
            'Retrieve all independent Tables
            sSql = "SELECT name FROM $1$sysobjects WHERE xtype='U' ORDER BY name"

            ' The placeholder becomes [db].dbo. so the catalogue views of the target database are
            ' read regardless of the connection's current database.
            sSql = Replace(sSql, "$1$", msQuoteName(sDatabaseName) & ".dbo.", True)

            rsRecordset = oDatabase.rsOpenRecordset(sSql)

            Do While Not rsRecordset.EOF
                If LCase(rsRecordset.Item(0).sValue) <> "dtproperties" Then
                    mbGetTables(oDatabase, sDatabaseName, rsRecordset.Item(0).sValue, colTables)
                End If
                rsRecordset.MoveNext()
            Loop
            rsRecordset.Close()
            Return True
        End If
        Try
            ' A name not yet in the collection makes Item raise; the exception is swallowed and
            ' sTable stays empty, meaning the table has not been visited.
            sTable = colTables.Item(sStartTable)
        Catch ex As Exception
        End Try
        If sTable = sStartTable Then Return True

        ' Prüfe ob Abhängige Tabellen bestehen
        sSql = "SELECT o2.name FROM $1$sysreferences " _
             & " INNER JOIN $1$sysobjects o1 ON fkeyid=o1.id " _
             & " INNER JOIN $1$sysobjects o2 on rkeyid=o2.id " _
             & " WHERE o1.name=" & DataTools.gsStr2Sql(sStartTable) _
             & " ORDER BY o2.name "
        sSql = Replace(sSql, "$1$", msQuoteName(sDatabaseName) & ".dbo.", True)


        rsRecordset = oDatabase.rsOpenRecordset(sSql)
        Do While Not rsRecordset.EOF
            If LCase(rsRecordset.Item(0).sValue) <> "dtproperties" Then
                mbGetTables(oDatabase, sDatabaseName, rsRecordset.Item(0).sValue, colTables)
            End If
            rsRecordset.MoveNext()
        Loop

        rsRecordset.Close()

        Try
            ' A duplicate key raises here; the exception is swallowed, so a table reached through
            ' several paths is stored once at its first position.
            colTables.Add(sStartTable, sStartTable)
        Catch ex As Exception
        End Try
        Return True
    End Function


#End Region


#Region "####################### Package Handling  ###########################"

    ''' <summary>
    ''' Maps a package ID to the comma-separated edition string stored in tsDatabases.Edition and
    ''' tsUserEditions. IDs 1, 2, 3, 4 and 10 have their own strings; any other ID, including 0,
    ''' gets the longest string from the default case.
    ''' </summary>
    Public Shared Function gsDetermineEdition(ByVal lPackageID As Integer) As String
        Select Case lPackageID
            Case 1
                Return "CRM503,BAS511"
            Case 2
                Return "WWS8191,CRM511,MIS511,BAS511"
            Case 3
                Return "WWS8191,CRM511,ECO511,CMS511,MIS511,BAS511"
            Case 4
                Return "WWS8191,CRM511,PPS511,ECO511,CMS511,MIS511,BAS511"
            Case 10
                Return "WWS17,CRM7,MIS5"
            Case Else
                Return "WWS8191,CRM511,PPS511,ECO511,CMS511,MIS511,HRM511,BAS511,FMS511"
        End Select
    End Function

    ''' <summary>
    ''' Display name for a package ID; IDs other than 1, 2, 3, 4 and 10 give an empty string.
    ''' </summary>
    Public Shared Function gsGetPackageName(ByVal lPackageID As Integer) As String
        Dim sTemp As String = ""
        Select Case lPackageID
            Case 1
                sTemp = "Team.ON!"
            Case 2
                sTemp = "Business.ON!"
            Case 3
                sTemp = "Global.ON!"
            Case 4
                sTemp = "Factory.ON!"
            Case 10
                sTemp = "dorrador.example - SaaS"
            Case Else
                sTemp = ""
        End Select
        Return sTemp
    End Function

    ''' <summary>
    ''' Display name for an edition string, matched exactly, so the order of the codes matters. It
    ''' recognises the strings gsDetermineEdition returns for IDs 1 to 4 and for the default case;
    ''' the string for ID 10 and any other text give an empty string.
    ''' </summary>
    Public Shared Function gsGetPackageName(ByVal sEdition As String) As String
        Dim sTemp As String
        Select Case sEdition
            Case "CRM503,BAS511"
                sTemp = "Team.ON!"
            Case "WWS8191,CRM511,MIS511,BAS511"
                sTemp = "Business.ON!"
            Case "WWS8191,CRM511,ECO511,CMS511,MIS511,BAS511"
                sTemp = "Global.ON!"
            Case "WWS8191,CRM511,PPS511,ECO511,CMS511,MIS511,BAS511"
                sTemp = "Factory.ON!"
            Case "WWS8191,CRM511,PPS511,ECO511,CMS511,MIS511,HRM511,BAS511,FMS511"
                sTemp = "Business.World"
            Case Else
                sTemp = ""
        End Select
        Return sTemp
    End Function

    ''' <summary>
    ''' Formats the monthly total from mlGetPriceCalc. A total of 0 becomes a word for "free" or,
    ''' with bShowValue, the text "0,- €"; anything else is the number followed by " €". Package 2
    ''' with 0, 1, 2 and 0 bundles of 1, 3, 5 and 10 users gives 149 + 2 × 249 = 647.
    ''' </summary>
    Public Shared Function gsGetPriceCalc(ByVal lPackageID As Integer, ByVal lCount1 As Integer, ByVal lCount3 As Integer, ByVal lCount5 As Integer, ByVal lCount10 As Integer, Optional ByVal bShowValue As Boolean = False) As String
        Dim lCalc As Integer = mlGetPriceCalc(lPackageID, lCount1, lCount3, lCount5, lCount10)
        If lCalc = 0 And Not bShowValue Then
            Return "kostenlos"
        ElseIf lCalc = 0 And bShowValue Then
            Return "0,- €"
        Else
            Return DataTypeFunctions.gsCStr(lCalc) & " €"
        End If
    End Function

    ''' <summary>
    ''' Monthly total in whole euros: the number of bundles of each size times the package's price
    ''' for that size. Package 1 with two 3-user bundles and one 5-user bundle gives 2 × 59 + 99 =
    ''' 217. Only package 1 has a 1-user price, which is 0; other packages ignore lCount1. Package
    ''' IDs without a case, such as 10, fall through the Select and return 0, which gsGetPriceCalc
    ''' shows as free.
    ''' </summary>
    Private Shared Function mlGetPriceCalc(ByVal lPackageID As Integer, ByVal lCount1 As Integer, ByVal lCount3 As Integer, ByVal lCount5 As Integer, ByVal lCount10 As Integer) As Integer
        Select Case lPackageID
            Case 1
                'CRM503/BAS511
                Return lCount10 * 189 _
                    + lCount5 * 99 _
                    + lCount3 * 59 _
                    + lCount1 * 0
            Case 2
                'WWS8191/CRM511/MIS511/BAS511
                Return lCount10 * 449 _
                    + lCount5 * 249 _
                    + lCount3 * 149
            Case 3
                'WWS8191/CRM511/ECO511/CMS511/MIS511/BAS511
                Return lCount10 * 499 _
                    + lCount5 * 299 _
                    + lCount3 * 199
            Case 4
                'WWS8191/CRM511/PPS511/ECO511/CMS511/MIS511/BAS511
                Return lCount10 * 799 _
                    + lCount5 * 449 _
                    + lCount3 * 299
        End Select
    End Function

    ''' <summary>
    ''' Public form that always appends the currency sign.
    ''' </summary>
    Public Shared Function gsGetPrice(ByVal lPackageID As Integer, ByVal lUserCount As Integer, Optional ByVal bShowValue As Boolean = False) As String
        Return msGetPrice(lPackageID, lUserCount, bShowValue, True)
    End Function

    ''' <summary>
    ''' Price text of a single bundle size for a package, matching the unit prices in
    ''' mlGetPriceCalc. Only package 1 knows the 1-user size, shown as "0" with bShowValue and as
    ''' the word for free otherwise. Unknown packages or sizes give an empty string. The mail
    ''' builders call it without the currency sign and append their own " Euro" text.
    ''' </summary>
    Private Shared Function msGetPrice(ByVal lPackageID As Integer, ByVal lUserCount As Integer, Optional ByVal bShowValue As Boolean = False, Optional ByVal bAddCurrency As Boolean = False) As String
        Dim sTemp As String = ""
        Dim sCurr As String = ""
        If bAddCurrency Then
            sCurr = " €"
        End If
        Select Case lPackageID
            Case 1
                'CRM503/BAS511
                Select Case lUserCount
                    Case 1
                        If bShowValue Then
                            sTemp = "0" & sCurr
                        Else
                            sTemp = "kostenlos"
                        End If
                    Case 3
                        sTemp = "59" & sCurr
                    Case 5
                        sTemp = "99" & sCurr
                    Case 10
                        sTemp = "189" & sCurr
                    Case Else
                        sTemp = ""
                End Select
            Case 2
                'WWS8191/CRM511/MIS511/BAS511
                Select Case lUserCount
                    Case 3
                        sTemp = "149" & sCurr
                    Case 5
                        sTemp = "249" & sCurr
                    Case 10
                        sTemp = "449" & sCurr
                    Case Else
                        sTemp = ""
                End Select
            Case 3
                'WWS8191/CRM511/ECO511/CMS511/MIS511/BAS511
                Select Case lUserCount
                    Case 3
                        sTemp = "199" & sCurr
                    Case 5
                        sTemp = "299" & sCurr
                    Case 10
                        sTemp = "499" & sCurr
                    Case Else
                        sTemp = ""
                End Select
            Case 4
                'WWS8191/CRM511/PPS511/ECO511/CMS511/MIS511/BAS511
                Select Case lUserCount
                    Case 3
                        sTemp = "299" & sCurr
                    Case 5
                        sTemp = "449" & sCurr
                    Case 10
                        sTemp = "799" & sCurr
                    Case Else
                        sTemp = ""
                End Select
            Case Else
                sTemp = ""
        End Select
        Return sTemp
    End Function

#End Region


#Region "####################### String Handling  ###########################"

    ''' <summary>
    ''' Reduces a text to ASCII letters and digits: code ranges 65–90, 48–57 and 97–122 are kept,
    ''' German umlauts become two-letter forms and ß becomes "ss", and everything else is dropped.
    ''' "Müller &amp; Söhne GmbH" gives "MuellerSoehneGmbH".
    ''' </summary>
    Public Shared Function sTrimALL(ByVal sText As String) As String
        Dim sTemp As String

        Dim i As Integer

        sTemp = ""
        For i = 0 To sText.Length - 1

            ' Accept all numbers and letters
            Select Case Asc(sText.Chars(i))
                Case 65 To 90, 48 To 57, 97 To 122
                    sTemp = sTemp & sText.Chars(i)

                Case Else
                    Select Case sText.Chars(i).ToString
                        Case "Ä"
                            sTemp = sTemp & "Ae"
                        Case "Ö"
                            sTemp = sTemp & "Oe"
                        Case "Ü"
                            sTemp = sTemp & "Ue"

                        Case "ä"
                            sTemp = sTemp & "ae"
                        Case "ü"
                            sTemp = sTemp & "ue"
                        Case "ö"
                            sTemp = sTemp & "oe"
                        Case "ß"
                            sTemp = sTemp & "ss"
                        ' Spaces, punctuation and other accented letters fall through here and are
                        ' omitted from the result.
                        Case Else

                    End Select
            End Select
        Next
        Return sTemp
    End Function

    ''' <summary>
    ''' Truncates after transliteration, so the limit counts the expanded forms: "Übersee" with
    ''' length 4 gives "Uebe".
    ''' </summary>
    Public Shared Function sTrimALL(ByVal sText As String, ByVal lMaxlength As Integer) As String
        sTrimALL = sTrimALL(sText)
        If sTrimALL.Length() > lMaxlength Then
            sTrimALL = sTrimALL.Substring(0, lMaxlength)
        End If
    End Function

#End Region


#Region "####################### DatabaseUser  ###########################"

    ''' <summary>
    ''' Copies a registering user's data into a user database as property rows. It opens its own
    ''' user-type Database object on msServer, writes company, address, contact, bank and package
    ''' values into tdGeneralProperties through mbSetProperty, and stores the admin user through
    ''' mbSetBaseData. Country is fixed to "DE", and PackageIDNew receives the same value as
    ''' PackageID. The bConnect result is not checked; an exception is logged and the function
    ''' returns False.
    ''' </summary>
    Public Shared Function gbSetProperties(ByVal oAppInstance As AppInstance, ByVal sDatabaseName As String, ByVal oUser As DatabaseUser) As Boolean
        Dim oDatabase As Database
        Dim oAdminInfo As AdminInfo = oAppInstance.oAdminInfo
        Try

            ' Create Database Object
            oDatabase = New Database(oAdminInfo, wfEnumAdminDatabaseTypes.wfDatabaseTypeUser, sDatabaseName, msServer)
            oDatabase.bConnect()

            ' Set Company
            mbSetProperty(oDatabase, "DatabaseDesc", oUser.sCompany)

            ' Set FullAdress

            mbSetProperty(oDatabase, "AddressLine", oUser.sCompany & ", " & oUser.sStreet & ", " & oUser.sPostalCode & " " & oUser.sCity)
            mbSetProperty(oDatabase, "Street", oUser.sStreet)
            mbSetProperty(oDatabase, "Country", "DE")
            mbSetProperty(oDatabase, "PostalCode", oUser.sPostalCode)
            mbSetProperty(oDatabase, "City", oUser.sCity)
            mbSetProperty(oDatabase, "EMail", oUser.sCompanyEmail)

            ' Set Contact
            mbSetProperty(oDatabase, "ContactAddrTitle", oUser.sAddrTitle)
            mbSetProperty(oDatabase, "ContactFirstName", oUser.sFirstName)
            mbSetProperty(oDatabase, "ContactLastName", oUser.sLastName)
            mbSetProperty(oDatabase, "ContactPhoneNr", oUser.sUserPhone)
            mbSetProperty(oDatabase, "ContactMobilePhone", oUser.sUserMobile)
            mbSetProperty(oDatabase, "ContactEMail", oUser.sUserEmail)

            ' Set Bank
            mbSetProperty(oDatabase, "Bank", oUser.sBank)
            mbSetProperty(oDatabase, "BankNumber", oUser.sBankNumber)
            mbSetProperty(oDatabase, "BankAccountNumber", oUser.sBankAccountNumber)
            mbSetProperty(oDatabase, "BankAccountOwner", oUser.sBankAccountOwner)

            ' RegConfig updaten
            mbSetProperty(oDatabase, "UserCount", gsCStr(oUser.lUserCount))
            mbSetProperty(oDatabase, "PackageID", gsCStr(oUser.lPackageID))
            ' Set PackageIDNew
            mbSetProperty(oDatabase, "PackageIDNew", gsCStr(oUser.lPackageID))
            mbSetProperty(oDatabase, "HostingID", gsCStr(oUser.lHostingID))
            mbSetProperty(oDatabase, "AdminUser", gsCStr(oUser.sUserInitials))
            ' MF-1501: Daten für die Basis setzen
            mbSetBaseData(oDatabase, gsCStr(oUser.sUserInitials))

            oDatabase.bCloseConnection()
            Return True

        Catch ex As Exception
            oAdminInfo.LogSysEvent("Error in gbSetProperties:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Stores the admin user in tsSecBaseData under PropertyName 'AdminUser': the row is updated
    ''' when a count finds one or more, otherwise a new row is inserted.
    ''' </summary>
    Private Shared Function mbSetBaseData(ByVal oDatabase As Database, ByVal sUserInitials As String) As Boolean
        Dim rsRecordset As Recordset
        Dim sSql As String
        Dim lMaxCount As Integer

        ' Check if Base Entry exists
        sSql = "SELECT COUNT(*) AS MaxCount FROM tsSecBaseData WHERE PropertyName='AdminUser'"
        rsRecordset = oDatabase.rsOpenRecordset(sSql)
        lMaxCount = rsRecordset.Fields("MaxCount").lValue
        rsRecordset.Close()

        If lMaxCount > 0 Then
            ' Update
            oDatabase.lExecute("UPDATE tsSecBaseData SET PropertyValue=" & DataTools.gsStr2Sql(sUserInitials) & "WHERE PropertyName='AdminUser'")
        Else
            'Insert
            oDatabase.lExecute("INSERT INTO tsSecBaseData (PropertyName,PropertyValue) VALUES('AdminUser'," & DataTools.gsStr2Sql(sUserInitials) & ")")
        End If
    End Function

    ''' <summary>
    ''' Upsert for one property in tdGeneralProperties, keyed by name with FiscalYear 0 and
    ''' DivisionNr 0, the same key msGetProperty reads. A count decides between UPDATE, which
    ''' changes every matching row, and INSERT.
    ''' </summary>
    Private Shared Function mbSetProperty(ByVal oDatabase As Database, ByVal sPropertyName As String, ByVal sPropertyValue As String) As Boolean
        Dim rsRecordset As Recordset
        Dim sSql As String
        Dim lMaxCount As Integer

        sSql = "SELECT COUNT(*) AS MaxCount FROM tdGeneralProperties WHERE PropertyName=" & DataTools.gsStr2Sql(sPropertyName) & "AND FiscalYear=0 AND DivisionNr=0"
        rsRecordset = oDatabase.rsOpenRecordset(sSql)
        lMaxCount = rsRecordset.Fields("MaxCount").lValue
        rsRecordset.Close()

        If lMaxCount > 0 Then
            sSql = "UPDATE tdGeneralProperties SET PropertyValue=" & DataTools.gsStr2Sql(sPropertyValue) & " WHERE PropertyName=" & DataTools.gsStr2Sql(sPropertyName) & "AND FiscalYear=0 AND DivisionNr=0"
            oDatabase.lExecute(sSql)
        Else
            sSql = "INSERT INTO tdGeneralProperties (PropertyName, PropertyValue, FiscalYear,DivisionNr) VALUES (" & DataTools.gsStr2Sql(sPropertyName) & "," & DataTools.gsStr2Sql(sPropertyValue) & ",0,0)"
            oDatabase.lExecute(sSql)
        End If
        Return True
    End Function


    ''' <summary>
    ''' Reads a property written by mbSetProperty from the client's user database; a missing
    ''' property gives an empty string.
    ''' </summary>
    Private Shared Function msGetProperty(ByVal oClientInfo As ClientInfo, ByVal sPropertyName As String) As String
        Dim sTemp As String
        sTemp = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "FiscalYear=0 AND DivisionNr=0 AND PropertyName=" & gsStr2Sql(sPropertyName), "", wfEnumDataSources.wfUserDB)
        Return sTemp
    End Function


#End Region


#Region "######################SENDEN - E-MAILS ##################################"

    ''' <summary>
    ''' Issues a new password for sUserName and mails it. The recipient address comes from tsUsers
    ''' in the global database and the password from gsCreatePassword(6). The body is HTML with
    ''' translated labels. Before sending, the "DatabaseUser"/"SendPassword" event receives From,
    ''' To, Subject and Body together with Server, Username and Password; only the first four are
    ''' read back, so handlers can change the mail but not the password that is stored.
    ''' </summary>
    Public Shared Function gbSendNewPassword(ByVal oClientInfo As ClientInfo, ByVal sUserName As String, ByVal sFrom As String) As Boolean
        Dim oMail As New EmailClient
        Dim sTo As String
        Dim sBody As String
        Dim sSubject As String
        Dim bOK As Boolean
        Dim sPass As String
        ' Local name hiding the shared database server property; here it holds the web root name
        ' shown in the mail.
        Dim sServer As String
        Dim oArgs As DynamicObject

        sTo = DataMethods.gsGetDBValue(oClientInfo, "UserEMail", "tsUsers", "UserName=" & DataTools.gsStr2Sql(sUserName), "", wfEnumDataSources.wfGlobalDB)
        sPass = gsCreatePassword(6)

        sServer = SysOptions.sWebRootName(, oClientInfo.sAppName)

        sSubject = Dictionary.gsTranslate(oClientInfo, "Ihre neuen Zugangsdaten")
        sBody = Dictionary.gsTranslate(oClientInfo, "Sie haben neue Zugangsdaten angefordert.") & "<br><br>" _
              & Dictionary.gsTranslate(oClientInfo, "Hier sind Ihre Zugangsdaten: ") & "<br><br>" _
              & Dictionary.gsTranslate(oClientInfo, "Server: ") & sServer & "<br>" _
              & Dictionary.gsTranslate(oClientInfo, "Benutzername: ") & sUserName & "<br>" _
              & Dictionary.gsTranslate(oClientInfo, "Kennwort: ") & sPass & "<br><br><br>"

        With oMail
            .lMailFormat = wfEnumBodyFormat.wfFormatHTML

            'Add event which allows to modify From, To and Subject via .vb file
            oArgs = New DynamicObject()
            oArgs.Prop("From") = sFrom
            oArgs.Prop("To") = sTo
            oArgs.Prop("Subject") = sSubject
            oArgs.Prop("Body") = sBody
            oArgs.Prop("Server") = sServer
            oArgs.Prop("Username") = sUserName
            oArgs.Prop("Password") = sPass
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DatabaseUser", "SendPassword", "", oArgs)

            ' Values left by event handlers replace the locally built ones before they are put on
            ' the mail client.
            sFrom = oArgs.sProp("From")
            sTo = oArgs.sProp("To")
            sSubject = oArgs.sProp("Subject")
            sBody = oArgs.sProp("Body")

            .sFrom = sFrom
            .sTo = sTo
            .sSubject = sSubject
            .sBody = sBody
            bOK = .bSend(oClientInfo)

        End With

        ' The stored password is changed only after the mail went out, so a failed send leaves the
        ' old password valid. The plain password is sent, while the encrypted form is written to
        ' tsUsers.UserPwd.
        If bOK Then
            'das passwort gib nicht encrypted zurück!
            'ändere das passwort in der Datenbank zu einem verschlüsselten
            DataMethods2.glDBUpdate(oClientInfo, "tsUsers", "UserPwd=" & DataTools.gsStr2Sql(StringFunctions.gsEncryptString(sPass)), "UserName=" & DataTools.gsStr2Sql(sUserName), wfEnumDataSources.wfGlobalDB)
        End If

        Return bOK
    End Function

    ''' <summary>
    ''' Uses the EMail_Support setting from tsSettings as sender, or the built-in default when the
    ''' setting is missing.
    ''' </summary>
    Public Shared Function gbSendNewPassword(ByVal oClientInfo As ClientInfo, ByVal sUserName As String) As Boolean
        Dim sFrom As String = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='EMail_Support'", "support@dorrador.example", wfEnumDataSources.wfGlobalDB)
        Return gbSendNewPassword(oClientInfo, sUserName, sFrom)
    End Function

    ''' <summary>
    ''' Direction of a subscription mail: to the accounting address with the current user as sender,
    ''' or to the current user with the accounting address as sender.
    ''' </summary>
    Private Enum wfEnumEMailReceiver
        wfReceiverAccounting = 1
        wfReceiverAdminUser = 2
    End Enum

    ''' <summary>
    ''' Selects the raise or the lower wording of the user-count mail.
    ''' </summary>
    Private Enum wfEnumUserCountAction
        wfUserCountRaise = 1
        wfUserCountLower = 2
    End Enum

    ''' <summary>
    ''' Builds and sends one user-count change mail for the current database. sOptionString holds
    ''' four bundle counts as "n1;n3;n5;n10", as produced by gbChangeUserCount; all four positions
    ''' are read. The package comes from tsDatabases. The body lists the new counts with unit prices
    ''' from msGetPrice, a user total, and the monthly total from mlGetPriceCalc, followed by a
    ''' fixed footer. The "SendChangeUserCount" before-event may replace sender, recipient, subject
    ''' and body.
    ''' </summary>
    Private Shared Function mbSendChangeUserCount(ByVal oClientInfo As ClientInfo, ByVal nReceiver As wfEnumEMailReceiver, ByVal nAction As wfEnumUserCountAction, Optional ByVal sOptionString As String = "") As Boolean

        Dim oMail As New EmailClient
        Dim sTo As String = ""
        Dim sBody As String = "" 'Inhalt des E-Mails
        Dim sBodyHead As String
        Dim sFrom As String = "" 'Absender
        Dim sSubject As String = "" 'Betreff

        Dim sTempUser As String
        Dim lPackageept As Integer
        Dim bOK As Boolean = False
        Dim sTitel As String

        Dim sNewUserCount() As String
        Dim lNewUserCount As Integer

        ' Current user's initials; depending on the receiver, their tsUsers address is used as
        ' sender or as recipient.
        sTempUser = oClientInfo.oClientProperties.sCurrentUser

        sBodyHead = "<font size='2' face='arial'><b>dorrador Abo-Verwaltung</b><br><br>dorrador International GmbH<br>" _
                    & "Musterstrasse 1<br>10115 Musterstadt<br>Internet: <a href='http://www.dorrador.example'>www.dorrador.example</a><br>" _
                    & "E-Mail : <a href='mailto:abo@dorrador.example'>abo@dorrador.example</a> <br>" _
                    & "Telefon: +49(0)30 1234 5670<br>" _
                    & "Telefax: +49(0)30 1234 56799</font><br>" _
                    & "<font face='arial' size='1'><u>Geschäftsführung:</u><br>Max Mustermann<br>AG Musterstadt - HR B 00000<br>" _
                    & "USt-ID: DE 000 000 000<br></font><font size='1' face='arial' color='red'>dorrador.my software</font><br>"
        sBody = "<!DOCTYPE HTML PUBLIC ""-//IETF//DTD HTML//EN""><html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">" _
            & "<title>Anmeldebestätigung</title></head><body><font size='2' face='arial'>"

        'Bestimme die aktuellen Benutzerzahlen
        sNewUserCount = Split(sOptionString, ";")

        'Bestimme das aktuelle Package
        lPackageept = DataMethods.glGetDBValue(oClientInfo, "PackageID", "tsDatabases", "DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase), 0, wfEnumDataSources.wfGlobalDB)
        ' When the accounting address setting is missing, the built-in default address is used; a
        ' missing user address gives an empty string.
        Select Case nReceiver
            Case wfEnumEMailReceiver.wfReceiverAccounting
                'user kommt vom Kunden, E-Mail geht an Abonnementsadministration.
                sTo = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSEMail_Accounting'", "abo@dorrador.example", wfEnumDataSources.wfGlobalDB)
                sFrom = DataMethods.gsGetDBValue(oClientInfo, "UserEMail", "tsUsers", "UserInitials=" & DataTools.gsStr2Sql(sTempUser), "", wfEnumDataSources.wfGlobalDB)
                sBody = sBody & "KOPIE DER E-MAIL, BETRIFFT KUNDENDATENBANK " & oClientInfo.oClientProperties.sCurrentDatabase & "<br><br>"

            Case wfEnumEMailReceiver.wfReceiverAdminUser
                'user kommt von Abonnementsadministration, E-Mail geht an Kunden.
                sTo = DataMethods.gsGetDBValue(oClientInfo, "UserEMail", "tsUsers", "UserInitials=" & DataTools.gsStr2Sql(sTempUser), "", wfEnumDataSources.wfGlobalDB)
                sFrom = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSEMail_Accounting'", "abo@dorrador.example", wfEnumDataSources.wfGlobalDB)
        End Select


        ' Only the exact values "Frau" and "Herr" select a personal salutation with the contact's
        ' last name; anything else gives the general form.
        sTitel = msGetProperty(oClientInfo, "ContactAddrTitle")
        If sTitel = "Frau" Then
            sBody = sBody & "Sehr geehrte Frau " & msGetProperty(oClientInfo, "ContactLastName") & ",<br><br>"
        ElseIf sTitel = "Herr" Then
            sBody = sBody & "Sehr geehrter Herr " & msGetProperty(oClientInfo, "ContactLastName") & ",<br><br>"
        Else
            sBody = sBody & "Sehr geehrte Damen und Herren,<br><br>"
        End If

        Select Case nAction
            Case wfEnumUserCountAction.wfUserCountRaise

                sSubject = Dictionary.gsTranslate(oClientInfo, "dorrador.com – das System wächst mit Ihren Bedürfnissen")

                sBody = sBody & "wir freuen uns sehr, dass Sie mit dorrador.example zufrieden sind und dass Sie Ihr Abonnement erweitern möchten. " _
                    & "Sie sehen, dorrador.example richtet sich nach Ihren Bedürfnissen und Sie können das System jederzeit und ohne weitere " _
                    & "Investition an Ihrer Geschäftsentwicklung ausrichten.<br><br>Wir haben Ihren Auftrag, die Anzahl " _
                    & "der registrierten Benutzer in Ihrer Datenbank zu erhöhen, wie folgt, ausgeführt.<br><br>"

                'Benutzeranzahl
                sBody = sBody & "<table><font size='2' face='arial'>"
                sBody = sBody & "<tr><td colspan ='2'><font size='2' face='arial'>Als neue Benutzeranzahl wurde gewählt:</font></td></tr>"
                ' The 1-user bundle row appears only for package 1, the one package for which
                ' msGetPrice has a 1-user price.
                If lPackageept = 1 Then
                    sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 3 User kostenlos: " & sNewUserCount(0) & " zu " & msGetPrice(lPackageept, 1, True) & " Euro</font></td></tr>"
                End If
                sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 3 User: " & sNewUserCount(1) & " zu " & msGetPrice(lPackageept, 3, True) & " Euro</font></td></tr>"
                sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 5 User: " & sNewUserCount(2) & " zu " & msGetPrice(lPackageept, 5, True) & " Euro</font></td></tr>"
                sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 10 User: " & sNewUserCount(3) & " zu " & msGetPrice(lPackageept, 10, True) & " Euro</font></td></tr>"
                ' The user total weights the first count by 3 like the second, then 5 and 10:
                ' "1;0;2;0" gives 3 + 0 + 10 + 0 = 13 users, and for package 1 the monthly total
                ' is 2 × 99 = 198.
                lNewUserCount = 3 * DataTypeFunctions.glCInt(sNewUserCount(0)) + 3 * DataTypeFunctions.glCInt(sNewUserCount(1)) + 5 * DataTypeFunctions.glCInt(sNewUserCount(2)) + 10 * DataTypeFunctions.glCInt(sNewUserCount(3))

                sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Benutzeranzahl gesamt: " & lNewUserCount.ToString() & "</font></td></tr>"
                sBody = sBody & "</font></table>"

                'Monatliche Gebühr berechnet nach Paket und Anzahl User desselben
                sBody = sBody & "<br><br><font size='2' face='arial'>Die monatliche Gebühr für die gewünschte Benutzeranzahl beträgt jetzt nach der Änderung " & mlGetPriceCalc(lPackageept, DataTypeFunctions.glCInt(sNewUserCount(0)), DataTypeFunctions.glCInt(sNewUserCount(1)), DataTypeFunctions.glCInt(sNewUserCount(2)), DataTypeFunctions.glCInt(sNewUserCount(3))) & " Euro zuzüglich Mehrwertsteuer. Wir werden diesen Betrag automatisch ab dem nächsten Monat einziehen."
                sBody = sBody & "<br><br>Viel Erfolg mit Ihrem erweiterten Service wünscht Ihnen Ihre<br><br>"

            Case wfEnumUserCountAction.wfUserCountLower

                sSubject = Dictionary.gsTranslate(oClientInfo, "dorrador.com – sehr fair, diese Software im Abo.")

                sBody = sBody & "wahrscheinlich haben Sie gute Gründe, Ihr Abonnement von dorrador.example zu reduzieren. " _
                    & "Unsere Zusage steht: Ihre Flexibilität steht im Fordergrund.<br><br>" _
                    & "Wir haben Ihren Auftrag, die Anzahl der registrierten Benutzer " _
                    & "in Ihrer Datenbank zu reduzieren, wie folgt, ausgeführt.<br><br>"

                'Benutzeranzahl
                sBody = sBody & "<table><font size='2' face='arial'>"
                sBody = sBody & "<tr><td colspan ='2'><font size='2' face='arial'>Als neue Benutzeranzahl wurde gewählt:</font></td></tr>"
                If lPackageept = 1 Then
                    sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 3 User kostenlos: " & sNewUserCount(0) & " zu " & msGetPrice(lPackageept, 1, True) & " Euro</font></td></tr>"
                End If
                sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 3 User: " & sNewUserCount(1) & " zu " & msGetPrice(lPackageept, 3, True) & " Euro</font></td></tr>"
                sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 5 User: " & sNewUserCount(2) & " zu " & msGetPrice(lPackageept, 5, True) & " Euro</font></td></tr>"
                sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 10 User: " & sNewUserCount(3) & " zu " & msGetPrice(lPackageept, 10, True) & " Euro</font></td></tr>"
                lNewUserCount = 3 * DataTypeFunctions.glCInt(sNewUserCount(0)) + 3 * DataTypeFunctions.glCInt(sNewUserCount(1)) + 5 * DataTypeFunctions.glCInt(sNewUserCount(2)) + 10 * DataTypeFunctions.glCInt(sNewUserCount(3))
                sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Benutzeranzahl gesamt: " & lNewUserCount.ToString() & "</font></td></tr>"
                sBody = sBody & "</font></table>"

                'Monatliche Gebühr berechnet nach Paket und Anzahl User desselben
                sBody = sBody & "<br><br><font size='2' face='arial'>Die monatliche Gebühr für die gewünschte Benutzeranzahl beträgt jetzt nach der Änderung " & mlGetPriceCalc(lPackageept, DataTypeFunctions.glCInt(sNewUserCount(0)), DataTypeFunctions.glCInt(sNewUserCount(1)), DataTypeFunctions.glCInt(sNewUserCount(2)), DataTypeFunctions.glCInt(sNewUserCount(3))) & " Euro zuzüglich Mehrwertsteuer." _
                    & " Die Änderungen werden nach 6 Monaten automatisch berücksichtigt und wir werden nach der Änderungsfrist den verminderten Betrag monatlich einziehen."

                'Zufriedenheit erfragen
                sBody = sBody & "<br><br>Sollten Sie mit unserem Service nicht zufrieden sein und ist dies der Grund für die Reduzierung des Abonnements, " _
                    & "so möchten wir Sie bitten, uns darüber zu informieren. Wir sind bestrebt, unser Handeln optimal an Ihren Bedürfnissen auszurichten.<br><br>" _
                    & "Weiterhin viel Erfolg mit Ihrem Service wünscht Ihnen Ihre<br><br>"
        End Select

        ' The company footer is appended after the closing text of either action.
        sBody = sBody & sBodyHead

        With oMail
            .lMailFormat = wfEnumBodyFormat.wfFormatHTML

            'Add event which allows to modify From, To and Subject via .vb file
            Dim oArgs As DynamicObject
            oArgs = New DynamicObject()
            oArgs.Prop("From") = sFrom
            oArgs.Prop("To") = sTo
            oArgs.Prop("Subject") = sSubject
            oArgs.Prop("Body") = sBody
            ' No local variable of that name exists here, so the event receives the shared
            ' database server name.
            oArgs.Prop("Server") = sServer
            oArgs.Prop("Receiver") = nReceiver
            oArgs.Prop("Action") = nAction
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DatabaseUser", "SendChangeUserCount", "", oArgs)

            sFrom = oArgs.sProp("From")
            sTo = oArgs.sProp("To")
            sSubject = oArgs.sProp("Subject")
            sBody = oArgs.sProp("Body")

            .sFrom = sFrom
            .sTo = sTo
            .sSubject = sSubject
            .sBody = sBody
            bOK = .bSend(oClientInfo)
        End With
        ' A failed send is logged here and also reported to gbChangeUserCount through the return
        ' value.
        If Not bOK Then
            oClientInfo.LogSysEvent("Error sending eMail mbSendChangeUserCount")
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Handles a package change for the current database. It sends the customer an HTML mail with
    ''' the new bundle prices (recipient from the ContactEMail property), then a plain-text mail to
    ''' the address configured in tsSettings. Only when that second mail succeeds are the records
    ''' changed: for an upgrade the package and edition are written to tsDatabases,
    ''' tdGeneralProperties and tsUserEditions, and when leaving package 1 the bundle counts are
    ''' adjusted. The return value is the result of the second mail, or of the package-1 check when
    ''' that runs.
    ''' </summary>
    Public Shared Function bChangePackage(ByVal oClientInfo As ClientInfo, ByVal lOldPackageID As Integer, ByVal lNewPackageID As Integer) As Boolean
        Dim oMailTo As New EmailClient
        Dim oMailFrom As New EmailClient
        Dim sTempDB As String
        Dim lUserCount1, lUserCount3, lUserCount5, lUserCount10 As Integer
        Dim sTo As String
        Dim sFrom As String
        Dim sBody As String
        Dim sSubject As String
        Dim bOK As Boolean
        Dim sNewPackage As String
        Dim sOldPackage As String
        Dim sTitle As String

        ' Already a SQL literal, so it is appended directly to the WHERE clauses below.
        sTempDB = DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase)
        bOK = False

        sOldPackage = gsGetPackageName(lOldPackageID)
        sNewPackage = gsGetPackageName(lNewPackageID)

        lUserCount1 = DataMethods.glGetDBValue(oClientInfo, "UserCount1", "tsDatabases", "DatabaseName=" & sTempDB, 0, wfEnumDataSources.wfGlobalDB)
        lUserCount3 = DataMethods.glGetDBValue(oClientInfo, "UserCount3", "tsDatabases", "DatabaseName=" & sTempDB, 0, wfEnumDataSources.wfGlobalDB)
        lUserCount5 = DataMethods.glGetDBValue(oClientInfo, "UserCount5", "tsDatabases", "DatabaseName=" & sTempDB, 0, wfEnumDataSources.wfGlobalDB)
        lUserCount10 = DataMethods.glGetDBValue(oClientInfo, "UserCount10", "tsDatabases", "DatabaseName=" & sTempDB, 0, wfEnumDataSources.wfGlobalDB)

        sTo = msGetProperty(oClientInfo, "ContactEMail")
        sFrom = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSChangePackageEMailFrom'", "abo@dorrador.example", wfEnumDataSources.wfGlobalDB)
        sSubject = Dictionary.gsTranslate(oClientInfo, "Ihr Unternehmen wächst, dorrador.com wächst mit")


        sBody = "<!DOCTYPE HTML PUBLIC ""-//IETF//DTD HTML//EN""><html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">" _
            & "<title>Anmeldebestätigung</title></head><body> <font face='arial' size='2'>"

        sTitle = msGetProperty(oClientInfo, "ContactAddrTitle")
        If sTitle = "Frau" Then
            sBody = sBody & "Sehr geehrte Frau " & msGetProperty(oClientInfo, "ContactLastName") & ",<br><br>"
        ElseIf sTitle = "Herr" Then
            sBody = sBody & "Sehr geehrter Herr " & msGetProperty(oClientInfo, "ContactLastName") & ",<br><br>"
        Else
            sBody = sBody & "Sehr geehrte Damen und Herren,<br><br>"
        End If

        sBody = sBody & "wir haben Ihren Auftrag zur Änderung Ihres Abonnements erhalten.<br><br>"

        ' The direction is decided by comparing the numeric IDs alone, so moving from 4 to 10
        ' counts as an upgrade.
        If lOldPackageID > lNewPackageID Then
            'Fall Migration nach unten
            sBody = sBody & "Bitte beachten Sie beim Wechsel Ihres Abonnements die vertraglich vereinbarte Kündigungsfrist. Nach Ablauf der Kündigungsfrist werden wir die Anpassungen an Ihrem Abonnement vornehmen.<br><br>"
        Else
            'Fall Migration nach oben
            sBody = sBody & "Die notwendigen Arbeiten werden in Kürze vorgenommen, Ihr neues Abonnement steht Ihnen umgehend zur Verfügung.<br><br>"
        End If

        'Ausgabe der Pakete
        sBody = sBody & "<table><font size='2' face='arial'>"

        sBody = sBody & "<tr><td colspan ='2'><font size='2' face='arial'>Durch das neue Abonnement ändern sich die Preise der gewählten Pakete wie folgt:</font></td></tr>"
        If lNewPackageID = 1 Then
            sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 3 User kostenlos: " & lUserCount1 & " zu " & msGetPrice(lNewPackageID, 1, True) & " Euro</font></td></tr>"
        End If

        ' Coming from package 1, its 1-user bundles are shown merged into the 3-user row and
        ' priced at the new package's 3-user rate, since only package 1 has a 1-user price. Old
        ' counts 1, 2, 0, 0 moving to package 2 show three 3-user bundles at 149, and the monthly
        ' total becomes 3 × 149 = 447.
        If lOldPackageID = 1 Then
            sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 3 User: " & (lUserCount1 + lUserCount3) & " zu " & msGetPrice(lNewPackageID, 3, True) & " Euro</font></td></tr>"
            sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 5 User: " & lUserCount5 & " zu " & msGetPrice(lNewPackageID, 5, True) & " Euro</font></td></tr>"
            sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 10 User: " & lUserCount10 & " zu " & msGetPrice(lNewPackageID, 10, True) & " Euro</font></td></tr>"
            ' The user total keeps the original counts with the same 3, 3, 5, 10 weighting: 1, 2,
            ' 0, 0 gives 9.
            sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Benutzeranzahl gesamt: " & (3 * lUserCount1 + 3 * lUserCount3 + 5 * lUserCount5 + 10 * lUserCount10).ToString() & "</font></td></tr>"
        Else
            sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 3 User: " & lUserCount3 & " zu " & msGetPrice(lNewPackageID, 3, True) & " Euro</font></td></tr>"
            sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 5 User: " & lUserCount5 & " zu " & msGetPrice(lNewPackageID, 5, True) & " Euro</font></td></tr>"
            sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Paket 10 User: " & lUserCount10 & " zu " & msGetPrice(lNewPackageID, 10, True) & " Euro</font></td></tr>"
            sBody = sBody & "<tr><td width='50px'></td><td><font size='2' face='arial'>Benutzeranzahl gesamt: " & (3 * lUserCount1 + 3 * lUserCount3 + 5 * lUserCount5 + 10 * lUserCount10).ToString() & "</font></td></tr>"
        End If

        sBody = sBody & "</font></table>"

        If lOldPackageID = 1 Then
            sBody = sBody & "<br><br><font size='2' face='arial'>Die monatliche Gebühr für die gewünschte Benutzeranzahl beträgt jetzt nach dem Wechsel des Abonnements " & mlGetPriceCalc(lNewPackageID, 0, lUserCount1 + lUserCount3, lUserCount5, lUserCount10) & " Euro zuzüglich Mehrwertsteuer."
        Else
            sBody = sBody & "<br><br><font size='2' face='arial'>Die monatliche Gebühr für die gewünschte Benutzeranzahl beträgt jetzt nach dem Wechsel des Abonnements " & mlGetPriceCalc(lNewPackageID, lUserCount1, lUserCount3, lUserCount5, lUserCount10) & " Euro zuzüglich Mehrwertsteuer."
        End If

        If lOldPackageID > lNewPackageID Then
            sBody = sBody & " Die Änderungen werden nach 6 Monaten automatisch berücksichtigt und wir werden nach der Änderungsfrist den verminderten Betrag monatlich einziehen<br><br>" _
            & "Viel Erfolg mit Ihrem neuen Abonnement wünscht Ihnen Ihre<br><br>"
        Else
            sBody = sBody & " Wir werden diesen Betrag automatisch ab dem nächsten Monat einziehen.<br><br>" _
            & "Viel Erfolg mit Ihrem erweiterten Service wünscht Ihnen Ihre<br><br>"
        End If
        sBody = sBody & "<b>dorrador Abo-Verwaltung</b><br><br><br>dorrador International GmbH<br>" _
            & "Musterstrasse 1<br>10115 Musterstadt<br>Internet: <a href='http://www.dorrador.example'>www.dorrador.example</a><br>" _
            & "E-Mail : <a href='mailto:abo@dorrador.example'>Abo@dorrador.example</a> <br>" _
            & "Telefon: +49(0)30 1234 5670<br>" _
            & "Telefax: +49(0)30 1234 56799<br></font><font face='arial' size='1'>" _
            & "<u>Geschäftsführung:</u><br>" _
            & "Max Mustermann<br>" _
            & "AG Musterstadt - HR B 00000<br>" _
            & "USt-ID: DE 000 000 000<br>" _
            & "</font><font size='1' face='arial' color='red'>dorrador.my software</font><br>"

        With oMailTo
            .lMailFormat = wfEnumBodyFormat.wfFormatHTML

            'Add event which allows to modify From, To and Subject via .vb file
            Dim oArgs As DynamicObject
            oArgs = New DynamicObject()
            oArgs.Prop("From") = sFrom
            oArgs.Prop("To") = sTo
            oArgs.Prop("Subject") = sSubject
            oArgs.Prop("Body") = sBody
            ' sServer here is the shared database server property, passed only for event handlers
            ' to read.
            oArgs.Prop("Server") = sServer
            oArgs.Prop("OldPackage") = lOldPackageID
            oArgs.Prop("NewPackage") = lNewPackageID
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DatabaseUser", "SendChangePackage", "", oArgs)

            sFrom = oArgs.sProp("From")
            sTo = oArgs.sProp("To")
            sSubject = oArgs.sProp("Subject")
            sBody = oArgs.sProp("Body")

            .sFrom = sFrom
            .sTo = sTo
            .sSubject = sSubject
            .sBody = sBody
            bOK = .bSend(oClientInfo)
        End With
        ' A failed customer mail is only logged; the internal mail and the database changes still
        ' follow.
        If Not bOK Then
            oClientInfo.LogSysEvent("Error on sending ChangePackage-Mail to:" & sTo)
        End If


        'E-Mail to Accounting and DB Admin
        sTo = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSChangePackageEMailTo'", "abo@dorrador.example", wfEnumDataSources.wfGlobalDB)
        ' The internal notice goes to the SaaSChangePackageEMailTo setting, falling back to the
        ' built-in address, and is not passed through the before-event.
        sFrom = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSChangePackageEMailFrom'", "abo@dorrador.example", wfEnumDataSources.wfGlobalDB)
        sSubject = Dictionary.gsTranslate(oClientInfo, "Abonnement geändert")
        ' The placeholders $1 and $2 are replaced after translation, so translated texts must keep
        ' them; they receive the display names of the old and new package.
        sBody = Replace(Replace(Dictionary.gsTranslate(oClientInfo, "In nachfolgender Datenbank wurde das Abonnement von $1 zu $2 gewechselt."), "$1", sOldPackage), "$2", sNewPackage) _
            & vbCrLf() & vbCrLf() _
            & "Datenbank :" & oClientInfo.oClientProperties.sCurrentDatabase & vbCrLf() _
            & "Server :" & sServer & vbCrLf() _
            & "Kunde :" & msGetProperty(oClientInfo, "DatabaseDesc") & vbCrLf() _
            & "Straße :" & msGetProperty(oClientInfo, "Street") & vbCrLf() _
            & "PLZ/Ort :" & msGetProperty(oClientInfo, "PostalCode") & " " & msGetProperty(oClientInfo, "City") & vbCrLf() _
            & "Ansprechpartner :" & msGetProperty(oClientInfo, "ContactFirstName") & " " & msGetProperty(oClientInfo, "ContactLastName") & vbCrLf() _
            & "Telefon :" & msGetProperty(oClientInfo, "ContactPhoneNr") & vbCrLf() _
            & "Mobiltelefon :" & msGetProperty(oClientInfo, "ContactMobilePhone") & vbCrLf() _
            & "e-Mail :" & msGetProperty(oClientInfo, "ContactEMail") & vbCrLf()

        With oMailFrom
            ' Plain format, matching the CR LF line breaks of this body.
            .lMailFormat = wfEnumBodyFormat.wfFormatUnknown
            .sFrom = sFrom
            .sTo = sTo
            .sSubject = sSubject
            .sBody = sBody
            bOK = .bSend(oClientInfo)
        End With

        ' The records are changed only after the internal notice went out, so the responsible
        ' staff have been informed before any edition changes.
        If bOK Then
            'Change Database

            If lOldPackageID < lNewPackageID Then
                ' Upgrade Database
                DataMethods2.glDBUpdate(oClientInfo, "tsDatabases", "PackageID=" & lNewPackageID & ",Edition=" & DataTools.gsStr2Sql(gsDetermineEdition(lNewPackageID)), "DatabaseName=" & sTempDB, wfEnumDataSources.wfGlobalDB)
                ' These two updates on tdGeneralProperties pass no data source, unlike the
                ' tsDatabases updates that name the global database.
                DataMethods2.glDBUpdate(oClientInfo, "tdGeneralProperties", "PropertyValue=" & lNewPackageID, "PropertyName='PackageID' And FiscalYear = 0 And DivisionNr = 0")
                ' Set PackageIDNew
                DataMethods2.glDBUpdate(oClientInfo, "tdGeneralProperties", "PropertyValue=" & lNewPackageID, "PropertyName='PackageIDNew' And FiscalYear = 0 And DivisionNr = 0")
                Dim sEdition As String = gsDetermineEdition(lNewPackageID)
                DataMethods2.glDBUpdate(oClientInfo, "tsDatabases", "Edition=" & DataTools.gsStr2Sql(sEdition), "DBName=" & sTempDB, wfEnumDataSources.wfGlobalDB)
                ' phase static permissions from neutral 3-users version to all users
                Dim sSql As String
                ' From package 1 every edition row of the database's users is switched; for other
                ' packages only rows still holding the old package's edition string are changed,
                ' so users with a different edition keep it.
                If lOldPackageID = 1 Then
                    sSql = "UPDATE tsUserEditions SET Edition=" & DataTools.gsStr2Sql(sEdition) _
                                  & "FROM tsUserEditions INNER JOIN tsUsers ON tsUserEditions.UserName=tsUsers.UserInitials " _
                                  & "WHERE tsUsers.AspDatabaseName=" & sTempDB
                Else
                    sSql = "UPDATE tsUserEditions SET Edition=" & DataTools.gsStr2Sql(sEdition) _
                                  & "FROM tsUserEditions INNER JOIN tsUsers ON tsUserEditions.UserName=tsUsers.UserInitials " _
                                  & "WHERE tsUsers.AspDatabaseName=" & sTempDB _
                                  & " AND tsUserEditions.Edition=" & DataTools.gsStr2Sql(gsDetermineEdition(lOldPackageID))
                End If
                DataMethods2.glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfGlobalDB)

            End If

            ' MF-1584: Reduzierung der Benutzeranzahl auf 1 und Wechsel des Packages.
            If lOldPackageID = 1 Then
                ' The sum of the four bundle counts is compared with 3; only then is UserCount3
                ' set to 1. Its outcome becomes the return value, so leaving package 1 with a
                ' different sum returns False even though the mails were sent and any upgrade
                ' records were written.
                bOK = (3 = DataMethods.glGetDBValue(oClientInfo, "UserCount1+UserCount3+UserCount5+UserCount10", "tsDatabases", "DatabaseName=" & sTempDB, 0, wfEnumDataSources.wfGlobalDB))
                If bOK Then
                    Dim sCriteria As String = "UserCount3=1"
                    DataMethods2.glDBUpdate(oClientInfo, "tsDatabases", sCriteria, "DatabaseName=" & sTempDB, wfEnumDataSources.wfGlobalDB)
                End If
            End If

        Else
            oClientInfo.LogSysEvent("Error sending E-Mail ChangePackage" & oClientInfo.oClientProperties.sCurrentDatabase)
        End If

        Return bOK
    End Function
#End Region

#Region "#################### Hosting Link Eval ##################################"

    ' erzeugt einen Lead
    Public Shared Function lCreateLead(ByVal oClientInfo As ClientInfo, ByVal lHostingID As Integer, ByVal lAddressID As Integer) As Integer
        ' Creates a lead for the hosting sign-up in tdLeads and returns its new ID, or 0 when the
        ' tsSettings entries for transfer state, lead source or partner are missing or 0. The lead
        ' result setting may be 0. The ID comes from glGetNextRecordID and the number from the
        ' "Leads" number format; both contact dates are today, the creation time is now, and the
        ' creator is the current user.
        Dim lTransferState As Integer
        Dim lLeadID As Integer
        Dim lLeadResult As Integer
        Dim lLeadSource As Integer
        Dim lDivisionNr As Integer
        Dim sLeadNumber As String
        Dim sLeadDesc As String
        Dim sSql As String

        lTransferState = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & DataTools.gsStr2Sql("SaaSLeadTransferStateID"), 0, wfEnumDataSources.wfGlobalDB)
        If lTransferState = 0 Then
            oClientInfo.LogSysEvent("Entry 'SaaSLeadTransferStateID' in tsSettings does not exists!")
            Return 0
        End If

        lLeadSource = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & DataTools.gsStr2Sql("SaaSLeadSourceID"), 0, wfEnumDataSources.wfGlobalDB)
        If lLeadSource = 0 Then
            oClientInfo.LogSysEvent("Entry 'SaaSLeadSourceID' in tsSettings does not exists!")
            Return 0
        End If


        lLeadResult = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & DataTools.gsStr2Sql("SaaSLeadResultID"), 0, wfEnumDataSources.wfGlobalDB)

        Dim lPartnerID As Integer = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & DataTools.gsStr2Sql("SaaSPartnerID"), 0, wfEnumDataSources.wfGlobalDB)
        If lPartnerID = 0 Then
            oClientInfo.LogSysEvent("Entry 'SaaSPartnerID' in tsSettings does not exists!")
            Return 0
        End If
        ' The ID is taken before the INSERT, so it is returned even though the execution result
        ' below is not checked.
        lLeadID = RecordID.glGetNextRecordID(oClientInfo, "tdLeads")
        sLeadNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Leads")
        sLeadDesc = Dictionary.gsTranslate(oClientInfo, "SaaS-Hosting Anmeldung")
        lDivisionNr = oClientInfo.oClientProperties.lDivisionNr

        sSql = "INSERT INTO tdLeads(LeadID,LeadNumber,LeadDesc,LeadSource,LeadState,AddressID,FirstContactDate,LastContactDate,Result,CreationDate,CreationUser, DivisionNr) VALUES ( " _
            & CStr(lLeadID) & "," _
            & gsStr2Sql(sLeadNumber) & "," _
            & gsStr2Sql(sLeadDesc) & "," _
            & CStr(lLeadSource) & "," _
            & CStr(lTransferState) & "," _
            & CStr(lAddressID) & "," _
            & gsDate2Sql(Date.Today()) & "," _
            & gsDate2Sql(Date.Today()) & "," _
            & CStr(lLeadResult) & "," _
            & gsDate2Sql(Date.Now()) & "," _
            & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," _
            & CStr(lDivisionNr) & ")"

        DataMethods2.glDBExecute(oClientInfo, sSql)

        Return lLeadID

    End Function
    ''' <summary>
    ''' Transfers a lead to the partner configured as SaaSPartnerID. It requires the settings for
    ''' address link types, business-link transfer and partner; a missing one is logged and gives
    ''' False. For a lead not yet transferred to that partner it records a transfer row, stamps the
    ''' lead's TransferDate and links the partner's address to the lead's address. It then records a
    ''' business link, builds the XML through msGetAddressXML, optionally sends it as
    ''' "TransferLeads", sends it as "TransferContracts", and logs the outcome. After the settings
    ''' checks it returns True whatever the partner calls report.
    ''' </summary>
    Public Shared Function bTransferLead(ByVal oClientInfo As ClientInfo, ByVal lLeadID As Integer, ByVal lHostingID As Integer, ByVal bSendLead As Boolean) As Boolean
        Dim lTransferID As Integer
        Dim dtTransferDate As Date
        Dim lTransferState As Integer
        Dim sSql As String
        Dim lExists As Integer
        Dim lDeliveryAddressID As Integer
        Dim lInternalAddressID As Integer
        Dim lInternalOpportunityID As Integer = -1
        Dim lSaaSTransferBusinessLink As Integer

        Dim lInternalPartnerID As Integer
        Dim sLinkTypes As String = ""
        Dim lResult As Integer = 0
        Dim bOK As Boolean
        Dim sXMLData As String
        Dim sMsg As String
        Dim sPartnerMsg As String = ""

        sLinkTypes = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & DataTools.gsStr2Sql("SaaSAddressLinkTypes"), "", wfEnumDataSources.wfGlobalDB)
        If sLinkTypes = "" Then
            oClientInfo.LogSysEvent("Entry 'SaaSAddressLinkTypes' in tsSettings does not exists!")
            Return False
        End If

        lSaaSTransferBusinessLink = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & DataTools.gsStr2Sql("SaaSTransferBusinessLink"), 0, wfEnumDataSources.wfGlobalDB)
        If lSaaSTransferBusinessLink = 0 Then
            oClientInfo.LogSysEvent("Entry 'SaaSTransferBusinessLink' in tsSettings does not allow sending business link!")
            Return False
        End If

        lInternalPartnerID = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & DataTools.gsStr2Sql("SaaSPartnerID"), 0, wfEnumDataSources.wfGlobalDB)
        If lInternalPartnerID = 0 Then
            oClientInfo.LogSysEvent("Entry 'SaaSPartnerID' in tsSettings does not exists!")
            Return False
        End If

        lInternalAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdLeads", "LeadID=" & CStr(lLeadID), 0, wfEnumDataSources.wfUserDB)

        If lInternalPartnerID <> 0 Then
            ' This check prevents a second transfer row, date stamp and address link when the same
            ' lead is transferred to the same partner again.
            lExists = DataMethods.glGetDBCount(oClientInfo, "tdLeadTransfers", "LeadID=" & CStr(lLeadID) & "AND PartnerID=" & CStr(lInternalPartnerID), "*", wfEnumDataSources.wfUserDB)

            If lExists = 0 Then


                lTransferID = RecordID.glGetNextRecordID(oClientInfo, "tdLeadTransfers")

                dtTransferDate = Date.Now()

                ' New transfers are stored with result 0.
                lTransferState = 0

                sSql = "INSERT INTO tdLeadTransfers(TransferID, LeadID, PartnerID,TransferDate,TransferUser, Result) VALUES (" _
                    & CStr(lTransferID) & "," _
                    & CStr(lLeadID) & "," _
                    & CStr(lInternalPartnerID) & "," _
                    & gsDateTime2Sql(dtTransferDate) & "," _
                    & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," _
                    & CStr(lTransferState) & ")"

                DataMethods2.glDBExecute(oClientInfo, sSql)

                sSql = "TransferDate=" & gsDateTime2Sql(dtTransferDate)

                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSql, "LeadID=" & CStr(lLeadID))

                If sLinkTypes <> "" Then
                    lDeliveryAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdPartners", "PartnerID=" & lInternalPartnerID, 0, wfEnumDataSources.wfUserDB)
                    ' The setting is spliced into Convert(int, ...), so it must be a single
                    ' integer literal; "5" becomes Convert(int,5).
                    sSql = "INSERT INTO tdDeliveryAddresses(AddressID,DeliveryAddressID, LinkType) VALUES(" _
                        & CStr(lDeliveryAddressID) & "," _
                        & CStr(lInternalAddressID) & "," _
                        & " Convert(int," & sLinkTypes & "))"

                    DataMethods2.glDBExecute(oClientInfo, sSql)

                End If

            End If

        End If

        'Add LeadBusinessLink
        If lSaaSTransferBusinessLink <> 0 And lInternalOpportunityID <> 0 And lInternalPartnerID <> 0 Then
            ' A business link row is inserted only once per address, lead and partner; the
            ' opportunity column receives lResult, which is 0 here.
            lExists = DataMethods.glGetDBCount(oClientInfo, "tdLeadBusinessLinks", "InternalAddressID=" & CStr(lInternalAddressID) & " AND InternalLeadID=" & CStr(lLeadID) & " AND InternalPartnerID=" & CStr(lInternalPartnerID), "*", wfEnumDataSources.wfUserDB)
            If lExists = 0 Then
                sSql = ""
                sSql = "INSERT INTO tdLeadBusinessLinks(InternalAddressID,InternalLeadID, InternalOpportunityID, InternalPartnerID) Values(" & CStr(lInternalAddressID) & "," & CStr(lLeadID) & "," _
                                                                & CStr(lResult) & "," & CStr(lInternalPartnerID) & ")"
                DataMethods2.glDBExecute(oClientInfo, sSql)
            End If
            Try
                sXMLData = msGetAddressXML(oClientInfo, lInternalAddressID, lHostingID)
            Catch ex As Exception
                ' Logged to the system event log as well, then rethrown, so an XML build failure
                ' reaches bTransferLead's caller instead of returning a result.
                BasicFunctions.LogSysEvent(ex.Message, "dorrador", wfEnumEventLogEntryTypes.wfEventTypeError, 0)
                Throw ex
            End Try

            oClientInfo.LogSysEvent("XML:" & sXMLData, wfEnumEventLogEntryTypes.wfEventTypeAuditFailure)

            ' Without bSendLead the lead and hosting rows are marked as if the partner had
            ' received the lead, without calling the partner.
            If bSendLead Then
                bOK = BusinessLinks.gbSendPartnerMethod(oClientInfo, lInternalPartnerID, "TransferLeads", sXMLData, 0, 0, sPartnerMsg)
                If bOK Then
                    sMsg = sPartnerMsg
                    sSql = "ReceiverPartnerID=" & lInternalPartnerID
                    DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSql, "LeadID=" & CStr(lLeadID))
                    ' Links the hosting record to this lead so the sign-up can be traced to it.
                    sSql = "LeadID=" & CStr(lLeadID)
                    DataMethods2.glDBUpdate(oClientInfo, "tdHosting", sSql, "HostingID=" & CStr(lHostingID))
                Else
                    sMsg = "ERROR:" & sPartnerMsg
                End If
            Else
                sSql = "ReceiverPartnerID=" & lInternalPartnerID
                DataMethods2.glDBUpdate(oClientInfo, "tdLeads", sSql, "LeadID=" & CStr(lLeadID))
                sSql = "LeadID=" & CStr(lLeadID)
                DataMethods2.glDBUpdate(oClientInfo, "tdHosting", sSql, "HostingID=" & CStr(lHostingID))
            End If
            ' The contracts call runs regardless of bSendLead, and its message replaces any
            ' message from the leads call.
            bOK = BusinessLinks.gbSendPartnerMethod(oClientInfo, lInternalPartnerID, "TransferContracts", sXMLData, 0, 0, sPartnerMsg)
            If bOK Then
                sMsg = sPartnerMsg
            Else
                sMsg = "ERROR:" & sPartnerMsg
            End If
        Else
            sMsg = "Lead-Verteilung hat nicht funktioniert, da entweder die Funktionalität in den Grundlagen des Lead-Managers nicht aktiviert, oder an keinen Partner weitergeleitet wurde!"

        End If

        ' Only the last message is logged, whether it reports success, an error or the skipped
        ' distribution.
        oClientInfo.LogSysEvent(sMsg)

        Return True
    End Function

    ''' <summary>
    ''' Serialises everything known about an address into one XML text with root DlgParams: the
    ''' address, its marketing attribute, group and source, contacts with their lookups, contracts
    ''' and cancellation, customer, package data from tdHosting, bank data, sales opportunities with
    ''' their contacts, lead source and state, the lead itself, the business link and the
    ''' competitors. Rows go through DataTools.gsRecord2Xml. Three strings are built one after
    ''' another, each starting as a copy of the previous one, so the final string holds all sections
    ''' in that order.
    ''' </summary>
    Private Shared Function msGetAddressXML(ByVal oClientInfo As ClientInfo, ByVal lAddressID As Integer, ByVal lHostingID As Integer) As String
        ' The lead is found by address, so when several leads share the address, the value
        ' glGetDBValue picks is used for the business-link lookup.
        Dim lLeadIDInByto As Integer = DataMethods.glGetDBValue(oClientInfo, "LeadID", "tdLeads", "AddressID=" & CStr(lAddressID), 0, wfEnumDataSources.wfUserDB)

        Dim sAllTablesAddress As String
        Dim sAllTablesLead As String
        Dim sAllTablesOpportunity As String

        Dim rsRecordsetAddress As Recordset
        Dim rsRecordsetDeliveredAdd As Recordset
        Dim rsRecordsetAttributes As Recordset
        Dim rsRecordsetAddressGroup As Recordset
        Dim rsRecordsetAddressSource As Recordset
        Dim rsRecordsetContacts As Recordset

        Dim rsRecordsetContactGroups As Recordset
        Dim rsRecordsetContactAddrTitles As Recordset
        Dim rsRecordsetContactTitles As Recordset
        Dim rsRecordsetContactPositions As Recordset
        Dim rsRecordsetContactDepartments As Recordset
        Dim rsRecordsetContactProfessions As Recordset


        Dim rsRecordsetContracts As Recordset

        Dim rsRecordsetCustomers As Recordset
        Dim rsRecordsetLead As Recordset
        Dim lInternalCustomerID As Integer
        Dim rsRecordsetCompetitors As Recordset
        Dim lCompetitor As Integer
        Dim rsRecordsetBL As Recordset

        Dim lInternalPartnerID As Integer

        Dim lCancelIDFin As Integer

        Dim rsRecordsetLeadSource As Recordset
        Dim rsRecordsetLeadState As Recordset

        Dim rsRecordsetContactsOpportunity As Recordset
        Dim rsRecordsetContactGroupsOpportunity As Recordset

        Dim lContactID As Integer

        Dim sSQLTableMarketing As String
        Dim sSQLTableAddressGroup As String
        Dim sSQLTableAddressSource As String

        Dim sSQLTableContactGroups As String
        Dim sSQLTableContactAddrTitles As String
        Dim sSQLTableContactTitles As String
        Dim sSQLTableContactPositions As String
        Dim sSQLTableContactDepartments As String
        Dim sSQLTableContactProfessions As String


        Dim sSQLTableLeadSource As String
        Dim sSQLTableLeadState As String

        Dim sSQLTableSalesOpportunity As String
        Dim sSQLTableOppSalesOpportunityAddress As String
        Dim sSQLTableOppSalesOpportunityMarketing As String
        Dim sSQLTableOppSalesOpportunityAddressGroup As String
        Dim sSQLTableOppSalesOpportunitySalesPhase As String
        Dim sSQLTableOppSalesOpportunityContact As String
        Dim sSQLTableCompetitor As String
        Dim sSQLTableSalesOrderContracts As String
        Dim sSQLTableCustomer As String
        Dim sSQLTableBankData As String

        ' The join strings below are FROM clauses handed to grsGetDBRecordset; the alias C means
        ' contacts, customers or competitors depending on the string, and LS means lead sources or
        ' lead states.
        sSQLTableMarketing = " tdMarketingAttributes MA INNER JOIN " _
            & " tdAddresses A ON MA.AttributeName = A.MarketingAttribute"

        sSQLTableAddressGroup = "tdAddressGroups AG INNER JOIN " _
            & " tdAddresses A ON AG.AddressGroupName = A.AddressGroup "

        sSQLTableAddressSource = "tdAddressSources ASS INNER JOIN " _
            & " tdAddresses A ON ASS.AddressSourceName = A.AdressSource "

        sSQLTableContactGroups = "tdContacts C INNER JOIN " _
            & " tdContactGroups CG ON C.ContactGroup = CG.ContactGroupName "

        'Titel

        sSQLTableContactTitles = " tdContactTitles CT INNER JOIN " _
            & " tdContacts C ON CT.ContactTitleName = C.ContactTitle "

        sSQLTableContactAddrTitles = " tdAddressTitles AT INNER JOIN " _
             & " tdContacts C ON AT.TitleID = C.AddrTitle "

        sSQLTableContactPositions = " tdContacts C INNER JOIN " _
        & " tdContactPositions CP ON C.Position = CP.ContactPositionName "

        sSQLTableContactDepartments = " tdContactDepartments CD INNER JOIN " _
            & " tdContacts C ON CD.ContactDepartmentName = C.Department "

        sSQLTableContactProfessions = "tdContacts C INNER JOIN " _
            & " tdContactProfessions CP ON C.Profession = CP.ContactProfessionName "

        sSQLTableLeadSource = "tdLeads L INNER JOIN " _
            & " tdLeadSources LS ON L.LeadSource = LS.SourceID "

        sSQLTableLeadState = " tdLeadStates LS INNER JOIN " _
               & " tdLeads L ON LS.StateID = L.LeadState "

        sSQLTableSalesOpportunity = " tdSalesOpportunities SO INNER JOIN " _
               & " tdSalesOpportunityRatings SOR ON SO.OpportunityRating = SOR.RatingID INNER JOIN " _
               & " tdLeads L ON SO.OpportunityID = L.OpportunityID "

        sSQLTableOppSalesOpportunityAddress = " tdSalesOpportunities SO INNER JOIN " _
           & " tdLeads L ON SO.OpportunityID = L.OpportunityID INNER JOIN " _
           & " tdAddresses A ON SO.AddressID = A.AddressID "

        sSQLTableOppSalesOpportunityMarketing = " tdLeads L INNER JOIN " _
                & " tdSalesOpportunities SO ON L.OpportunityID = SO.OpportunityID INNER JOIN " _
                & " tdAddresses A ON SO.AddressID = A.AddressID INNER JOIN " _
                & " tdMarketingAttributes MA ON A.MarketingAttribute = MA.AttributeName "

        sSQLTableOppSalesOpportunityAddressGroup = " tdLeads L INNER JOIN " _
                & " tdSalesOpportunities SO ON L.OpportunityID = SO.OpportunityID INNER JOIN " _
                & " tdAddresses A ON SO.AddressID = A.AddressID INNER JOIN " _
                & " tdAddressGroups AG ON A.AddressGroup = AG.AddressGroupName "

        sSQLTableOppSalesOpportunitySalesPhase = "  tdSalesOpportunities SO INNER JOIN " _
            & " tdLeads L ON SO.OpportunityID = L.OpportunityID INNER JOIN " _
            & " tdSalesOpportunitySalesPhases SOSP ON SO.SalesPhaseID = SOSP.PhaseID "

        sSQLTableOppSalesOpportunityContact = " tdLeads L INNER JOIN " _
            & " tdSalesOpportunities SO ON L.OpportunityID = SO.OpportunityID INNER JOIN " _
            & " tdContacts C ON SO.AddressID = C.AddressID "

        sSQLTableCompetitor = "tdLeads L INNER JOIN " _
            & " tdLeadCompetitors LC ON L.LeadID = LC.LeadID INNER JOIN " _
            & " tdCompetitors C ON LC.CompetitorID = C.CompetitorID  "

        sSQLTableSalesOrderContracts = "tdSalesOrderContracts SOC INNER JOIN tdCustomers C ON SOC.CustomerID = C.CustomerID "

        sSQLTableBankData = "tdBankData BD INNER JOIN tdCustomers C ON BD.CustomerID = C.CustomerID "

        sSQLTableCustomer = " tdCustomers C INNER JOIN tdPriceLists PL ON C.PriceListID = PL.PriceListID " _
        & "INNER JOIN tdPaymentConditions PC ON C.PaymentConditions = PC.ConditionID "

        Const sTableFields As String = "C.CustomerID , C.AddressID, C.CustomerNumber, C.CustomerGroup, C.CurrencyUnit, C.PriceType, C.IsFreezed, C.GetsCommission, C.FreezeType, C.PartDelivery, C.InActive, C.Taxation, C.MatchcodeAdd, PL.PriceListDesc, PC.ConditionDesc "
        Const sTableContractFields As String = "SOC.ContractID, SOC.ContractDesc, SOC.ContractNumber, SOC.ContractTypeName, SOC.OrderID, SOC.CancelID, SOC.StartDate, SOC.AddHeadText, SOC.MemoText, SOC.PositionType, SOC.CustomerID, C.AddressID, SOC.Active, SOC.EndDate "
        Const sTableFieldsCompetitor As String = " C.AddressID, C.MatchcodeAdd, C.CompetitorID, C.CompetitorNumber,  LC.DescText, LC.MemoText, LC.PriceText, LC.ProductText, LC.BenefitText, LC.PenaltyText"
        Const sTableFieldsOppSO As String = " SO.OpportunityID, SO.OpportunityDesc, SO.OpportunityDescText, SO.OrderSum,  SO.CurrUnit, SO.CreationDate, SO.OpportunityDate, SO.OrderID, SO.OpportunityRating, SO.DivisionNr,  SO.OrderSumInternal, SO.Completed, SO.AddressID, SO.RepresentativeID, SO.CustomerID,  SO.SalesPhaseID, SO.SalesContactID, SO.ReferenceAddressID, SOR.RatingDesc, SOR.RatingValue "
        Const sTableFieldsBankData As String = "BD.Bank, BD.BankNumber, BD.BankAccountNumber, BD.BankAccountOwner"

        ' The address row opens the document, inside its own RecordAddress element.
        sAllTablesAddress = "<DlgParams>" & vbCrLf() & "<RecordAddress>" & vbCrLf()

        rsRecordsetAddress = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetAddress, True)

        rsRecordsetAddress.Close()

        sAllTablesAddress = sAllTablesAddress & "</RecordAddress>" & vbCrLf()

        sAllTablesAddress = sAllTablesAddress & "<RecordMarketingAttributes>" & vbCrLf()
        rsRecordsetAttributes = DataMethods.grsGetDBRecordset(oClientInfo, "MA.AttributeName,MA.AttributeDesc", sSQLTableMarketing, "A.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetAttributes, True)
        rsRecordsetAttributes.Close()

        sAllTablesAddress = sAllTablesAddress & "</RecordMarketingAttributes>" & vbCrLf()

        'AddressGroup
        sAllTablesAddress = sAllTablesAddress & "<RecordAddressGroup>" & vbCrLf()
        rsRecordsetAddressGroup = DataMethods.grsGetDBRecordset(oClientInfo, "AG.AddressGroupName,AG.AddressGroupDesc", sSQLTableAddressGroup, "A.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetAddressGroup, True)
        rsRecordsetAddressGroup.Close()

        sAllTablesAddress = sAllTablesAddress & "</RecordAddressGroup>" & vbCrLf()

        ' Tabelle: sSQLTableAddressSource
        sAllTablesAddress = sAllTablesAddress & "<RecordAddressSource>" & vbCrLf()
        rsRecordsetAddressSource = DataMethods.grsGetDBRecordset(oClientInfo, "ASS.AddressSourceName,ASS.AddressSourceDesc", sSQLTableAddressSource, "A.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetAddressSource, True)
        rsRecordsetAddressSource.Close()

        sAllTablesAddress = sAllTablesAddress & "</RecordAddressSource>" & vbCrLf()

        ' get Contacts

        sAllTablesAddress = sAllTablesAddress & "<RecordContacts>"


        ' Each contact gets an element named after its ID, such as RECORD42, which wraps the
        ' contact row and its group, address title, title, position, department and profession.
        rsRecordsetContacts = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdContacts", "AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)

        Do While Not rsRecordsetContacts.EOF
            lContactID = rsRecordsetContacts.Item("ContactID").lValue
            sAllTablesAddress = sAllTablesAddress & "<RECORD" & CStr(lContactID) & ">"
            'Insert rsRecordsetContacts
            sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetContacts, True)

            'Insert ContactGroup
            sAllTablesAddress = sAllTablesAddress & "<RecordContactGroups>" & vbCrLf()
            rsRecordsetContactGroups = DataMethods.grsGetDBRecordset(oClientInfo, "CG.ContactGroupName, CG.ContactGroupDesc", sSQLTableContactGroups, "AddressID=" & lAddressID & " AND ContactID=" & rsRecordsetContacts.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetContactGroups, True)
            rsRecordsetContactGroups.Close()

            sAllTablesAddress = sAllTablesAddress & "</RecordContactGroups>" & vbCrLf()

            'Insert tdContactAddrTitles
            sAllTablesAddress = sAllTablesAddress & "<RecordContactAddrTitles>" & vbCrLf()
            rsRecordsetContactAddrTitles = DataMethods.grsGetDBRecordset(oClientInfo, "AT.TitleID", sSQLTableContactAddrTitles, "AddressID=" & lAddressID & " AND ContactID=" & rsRecordsetContacts.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetContactAddrTitles, True)
            rsRecordsetContactAddrTitles.Close()

            sAllTablesAddress = sAllTablesAddress & "</RecordContactAddrTitles>" & vbCrLf()

            'Insert ContactTitle
            sAllTablesAddress = sAllTablesAddress & "<RecordContactTitles>" & vbCrLf()
            rsRecordsetContactTitles = DataMethods.grsGetDBRecordset(oClientInfo, "CT.ContactTitleName, CT.ContactTitleDesc", sSQLTableContactTitles, "AddressID=" & lAddressID & " AND ContactID=" & rsRecordsetContacts.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetContactTitles, True)
            rsRecordsetContactTitles.Close()

            sAllTablesAddress = sAllTablesAddress & "</RecordContactTitles>" & vbCrLf()

            'Insert tdContactPositions
            sAllTablesAddress = sAllTablesAddress & "<RecordContactPositions>" & vbCrLf()
            rsRecordsetContactPositions = DataMethods.grsGetDBRecordset(oClientInfo, "CP.ContactPositionName, CP.ContactPositionDesc", sSQLTableContactPositions, "AddressID=" & lAddressID & " AND ContactID=" & rsRecordsetContacts.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetContactPositions, True)
            rsRecordsetContactPositions.Close()

            sAllTablesAddress = sAllTablesAddress & "</RecordContactPositions>" & vbCrLf()
            'Insert tdContactDepartments
            sAllTablesAddress = sAllTablesAddress & "<RecordContactDepartments>" & vbCrLf()
            rsRecordsetContactDepartments = DataMethods.grsGetDBRecordset(oClientInfo, "CD.ContactDepartmentName, CD.ContactDepartmentDesc", sSQLTableContactDepartments, "AddressID=" & lAddressID & " AND ContactID=" & rsRecordsetContacts.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetContactDepartments, True)
            rsRecordsetContactDepartments.Close()

            sAllTablesAddress = sAllTablesAddress & "</RecordContactDepartments>" & vbCrLf()

            'Insert ContactProfessions
            sAllTablesAddress = sAllTablesAddress & "<RecordContactProfessions>" & vbCrLf()
            rsRecordsetContactProfessions = DataMethods.grsGetDBRecordset(oClientInfo, " CP.ContactProfessionName, CP.ContactProfessionDesc", sSQLTableContactProfessions, "AddressID=" & lAddressID & " AND ContactID=" & rsRecordsetContacts.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetContactProfessions, True)
            rsRecordsetContactProfessions.Close()

            sAllTablesAddress = sAllTablesAddress & "</RecordContactProfessions>" & vbCrLf()

            sAllTablesAddress = sAllTablesAddress & "</RECORD" & CStr(lContactID) & ">" & vbCrLf()
            rsRecordsetContacts.MoveNext()
        Loop

        sAllTablesAddress = sAllTablesAddress & "</RecordContacts>" & vbCrLf()
        rsRecordsetContacts.Close()

        'AND Finanz und Abrechnung
        'tdSalesOrderContracts
        sAllTablesAddress = sAllTablesAddress & "<RecordSalesContracts>" & vbCrLf()
        rsRecordsetContracts = DataMethods.grsGetDBRecordset(oClientInfo, sTableContractFields, sSQLTableSalesOrderContracts, "C.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetContracts, True)
        ' Only the first contract's CancelID is kept; with no contract it stays 0 and the
        ' cancellation query below looks for CancelID 0.
        If Not rsRecordsetContracts.EOF Then
            lCancelIDFin = rsRecordsetContracts.Item("CancelID").lValue
        End If

        rsRecordsetContracts.Close()

        sAllTablesAddress = sAllTablesAddress & "</RecordSalesContracts>" & vbCrLf()

        sAllTablesAddress = sAllTablesAddress & "<RecordSalesContractsCancel>" & vbCrLf()
        rsRecordsetContracts = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderContractCancel", "CancelID=" & lCancelIDFin, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetContracts, True)
        rsRecordsetContracts.Close()

        sAllTablesAddress = sAllTablesAddress & "</RecordSalesContractsCancel>" & vbCrLf()

        ' insert Customer
        sAllTablesAddress = sAllTablesAddress & "<RecordCustomers>" & vbCrLf()
        rsRecordsetCustomers = DataMethods.grsGetDBRecordset(oClientInfo, sTableFields, sSQLTableCustomer, "C.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetCustomers, True)

        ' The first customer's ID is used for the bank data; without a customer it stays 0.
        If Not rsRecordsetCustomers.EOF Then
            lInternalCustomerID = rsRecordsetCustomers.Item("CustomerID").lValue
        End If

        rsRecordsetCustomers.Close()

        sAllTablesAddress = sAllTablesAddress & "</RecordCustomers>" & vbCrLf()

        'WICHTIG: dorrador-SaaS: package Info, tdHosting
        sAllTablesAddress = sAllTablesAddress & "<Package>" & vbCrLf()

        ' The package section is written by hand from separate tdHosting lookups, each defaulting
        ' to 0 when the hosting row is missing.
        sAllTablesAddress = sAllTablesAddress & "<RECORD>" & vbCrLf
        'Record tdHosting
        sAllTablesAddress = sAllTablesAddress & "<PackageID>" & _
                DataMethods.glGetDBValue(oClientInfo, "PackageID", "tdHosting", "HostingID= " & lHostingID, 0, wfEnumDataSources.wfUserDB) & "</PackageID>" & vbCrLf()
        sAllTablesAddress = sAllTablesAddress & "<UserCount>" & _
                DataMethods.glGetDBValue(oClientInfo, "UserCount", "tdHosting", "HostingID= " & lHostingID, 0, wfEnumDataSources.wfUserDB) & "</UserCount>" & vbCrLf()
        sAllTablesAddress = sAllTablesAddress & "<UserCount1>" & _
                DataMethods.glGetDBValue(oClientInfo, "UserCount1", "tdHosting", "HostingID= " & lHostingID, 0, wfEnumDataSources.wfUserDB) & "</UserCount1>" & vbCrLf()
        sAllTablesAddress = sAllTablesAddress & "<UserCount3>" & _
                DataMethods.glGetDBValue(oClientInfo, "UserCount3", "tdHosting", "HostingID= " & lHostingID, 0, wfEnumDataSources.wfUserDB) & "</UserCount3>" & vbCrLf()
        sAllTablesAddress = sAllTablesAddress & "<UserCount5>" & _
                DataMethods.glGetDBValue(oClientInfo, "UserCount5", "tdHosting", "HostingID= " & lHostingID, 0, wfEnumDataSources.wfUserDB) & "</UserCount5>" & vbCrLf()
        sAllTablesAddress = sAllTablesAddress & "<UserCount10>" & _
                DataMethods.glGetDBValue(oClientInfo, "UserCount10", "tdHosting", "HostingID= " & lHostingID, 0, wfEnumDataSources.wfUserDB) & "</UserCount10>" & vbCrLf()
        sAllTablesAddress = sAllTablesAddress & "</RECORD>" & vbCrLf()
        sAllTablesAddress = sAllTablesAddress & "</Package>" & vbCrLf()

        'insert RecordBankData

        sAllTablesAddress = sAllTablesAddress & "<RecordBankData>" & vbCrLf()
        rsRecordsetDeliveredAdd = DataMethods.grsGetDBRecordset(oClientInfo, sTableFieldsBankData, sSQLTableBankData, "BD.CustomerID=" & lInternalCustomerID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesAddress = sAllTablesAddress & DataTools.gsRecord2Xml(rsRecordsetDeliveredAdd, True)
        rsRecordsetDeliveredAdd.Close()

        sAllTablesAddress = sAllTablesAddress & "</RecordBankData>" & vbCrLf()

        'Def. sSQLTableSalesOpportunity
        'Insert  tdSalesOpportunity
        sAllTablesOpportunity = sAllTablesAddress & "<RecordSalesOpportunity>" & vbCrLf()
        rsRecordsetLead = DataMethods.grsGetDBRecordset(oClientInfo, sTableFieldsOppSO, sSQLTableSalesOpportunity, "L.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesOpportunity = sAllTablesOpportunity & DataTools.gsRecord2Xml(rsRecordsetLead, True)
        rsRecordsetLead.Close()
        sAllTablesOpportunity = sAllTablesOpportunity & "</RecordSalesOpportunity>" & vbCrLf()


        'Def. sSQLTableOppSalesOpportunityAddress
        'Insert  tdAdress (by sSQLTableOppSalesOpportunityAddress)
        sAllTablesOpportunity = sAllTablesOpportunity & "<RecordSalesOpportunityAddress>" & vbCrLf()
        rsRecordsetLead = DataMethods.grsGetDBRecordset(oClientInfo, "A.*", sSQLTableOppSalesOpportunityAddress, "L.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesOpportunity = sAllTablesOpportunity & DataTools.gsRecord2Xml(rsRecordsetLead, True)
        rsRecordsetLead.Close()
        sAllTablesOpportunity = sAllTablesOpportunity & "</RecordSalesOpportunityAddress>" & vbCrLf()

        'Def. sSQLTableOppSalesOpportunityMarketing
        'Insert  MarketingAtrributes by sSQLTableOppSalesOpportunityMarketing
        sAllTablesOpportunity = sAllTablesOpportunity & "<RecordSalesOpportunityMarketingAttributes>" & vbCrLf()
        rsRecordsetAttributes = DataMethods.grsGetDBRecordset(oClientInfo, "MA.AttributeName,MA.AttributeDesc", sSQLTableOppSalesOpportunityMarketing, "L.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesOpportunity = sAllTablesOpportunity & DataTools.gsRecord2Xml(rsRecordsetAttributes, True)
        rsRecordsetAttributes.Close()

        sAllTablesOpportunity = sAllTablesOpportunity & "</RecordSalesOpportunityMarketingAttributes>" & vbCrLf()

        'Def. sSQLTableOppSalesOpportunityAddressGroup
        'Insert AddressGroup
        sAllTablesOpportunity = sAllTablesOpportunity & "<RecordSalesOpportunityAddressGroup>" & vbCrLf()
        rsRecordsetAddressGroup = DataMethods.grsGetDBRecordset(oClientInfo, "AG.AddressGroupName,AG.AddressGroupDesc", sSQLTableOppSalesOpportunityAddressGroup, "L.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesOpportunity = sAllTablesOpportunity & DataTools.gsRecord2Xml(rsRecordsetAddressGroup, True)
        rsRecordsetAddressGroup.Close()

        sAllTablesOpportunity = sAllTablesOpportunity & "</RecordSalesOpportunityAddressGroup>" & vbCrLf()


        'Def. sSQLTableOppSalesOpportunitySalesPhase
        'Insert SalesPhase
        sAllTablesOpportunity = sAllTablesOpportunity & "<RecordSalesOpportunitySalesPhase>" & vbCrLf()
        rsRecordsetLead = DataMethods.grsGetDBRecordset(oClientInfo, "SOSP.PhaseDesc,SOSP.PhaseValue,SOSP.PhaseRatingValue", sSQLTableOppSalesOpportunitySalesPhase, "L.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesOpportunity = sAllTablesOpportunity & DataTools.gsRecord2Xml(rsRecordsetLead, True)
        rsRecordsetLead.Close()
        sAllTablesOpportunity = sAllTablesOpportunity & "</RecordSalesOpportunitySalesPhase>" & vbCrLf()

        'Def. sSQLTableOppSalesOpportunityContact
        'tdContacts via sSQLTableOppSalesOpportunityContact
        sAllTablesOpportunity = sAllTablesOpportunity & "<RecordContactsOpp>"
        ' Opportunity contacts are found through the opportunity's address, not through the lead's
        ' address directly.
        rsRecordsetContacts = DataMethods.grsGetDBRecordset(oClientInfo, "C.*", sSQLTableOppSalesOpportunityContact, "L.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)

        Do While Not rsRecordsetContacts.EOF
            lContactID = rsRecordsetContacts.Item("ContactID").lValue
            sAllTablesOpportunity = sAllTablesOpportunity & "<RECORD" & CStr(lContactID) & ">"
            'Insert rsRecordsetContacts
            sAllTablesOpportunity = sAllTablesOpportunity & DataTools.gsRecord2Xml(rsRecordsetContacts, True)

            'Insert ContactGroup
            sAllTablesOpportunity = sAllTablesOpportunity & "<RecordContactGroupsOpp>" & vbCrLf()
            rsRecordsetContactGroups = DataMethods.grsGetDBRecordset(oClientInfo, "CG.ContactGroupName, CG.ContactGroupDesc", sSQLTableContactGroups, "C.ContactID=" & rsRecordsetContacts.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesOpportunity = sAllTablesOpportunity & DataTools.gsRecord2Xml(rsRecordsetContactGroups, True)
            rsRecordsetContactGroups.Close()

            sAllTablesOpportunity = sAllTablesOpportunity & "</RecordContactGroupsOpp>" & vbCrLf()

            'Insert ContactTitle
            sAllTablesOpportunity = sAllTablesOpportunity & "<RecordContactTitlesOpp>" & vbCrLf()
            rsRecordsetContactTitles = DataMethods.grsGetDBRecordset(oClientInfo, "CT.ContactTitleName, CT.ContactTitleDesc", sSQLTableContactTitles, "C.ContactID=" & rsRecordsetContacts.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesOpportunity = sAllTablesOpportunity & DataTools.gsRecord2Xml(rsRecordsetContactTitles, True)
            rsRecordsetContactTitles.Close()

            sAllTablesOpportunity = sAllTablesOpportunity & "</RecordContactTitlesOpp>" & vbCrLf()

            'Insert tdContactPositions
            sAllTablesOpportunity = sAllTablesOpportunity & "<RecordContactPositionsOpp>" & vbCrLf()
            rsRecordsetContactPositions = DataMethods.grsGetDBRecordset(oClientInfo, "CP.ContactPositionName, CP.ContactPositionDesc", sSQLTableContactPositions, "C.ContactID=" & rsRecordsetContacts.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesOpportunity = sAllTablesOpportunity & DataTools.gsRecord2Xml(rsRecordsetContactPositions, True)
            rsRecordsetContactPositions.Close()

            sAllTablesOpportunity = sAllTablesOpportunity & "</RecordContactPositionsOpp>" & vbCrLf()

            'Insert tdContactDepartments
            sAllTablesOpportunity = sAllTablesOpportunity & "<RecordContactDepartmentsOpp>" & vbCrLf()
            rsRecordsetContactDepartments = DataMethods.grsGetDBRecordset(oClientInfo, "CD.ContactDepartmentName, CD.ContactDepartmentDesc", sSQLTableContactDepartments, "C.ContactID=" & rsRecordsetContacts.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesOpportunity = sAllTablesOpportunity & DataTools.gsRecord2Xml(rsRecordsetContactDepartments, True)
            rsRecordsetContactDepartments.Close()

            sAllTablesOpportunity = sAllTablesOpportunity & "</RecordContactDepartmentsOpp>" & vbCrLf()

            'Insert ContactProfessions
            sAllTablesOpportunity = sAllTablesOpportunity & "<RecordContactProfessionsOpp>" & vbCrLf()
            rsRecordsetContactProfessions = DataMethods.grsGetDBRecordset(oClientInfo, " CP.ContactProfessionName, CP.ContactProfessionDesc", sSQLTableContactProfessions, "C.ContactID=" & rsRecordsetContacts.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesOpportunity = sAllTablesOpportunity & DataTools.gsRecord2Xml(rsRecordsetContactProfessions, True)
            rsRecordsetContactProfessions.Close()

            sAllTablesOpportunity = sAllTablesOpportunity & "</RecordContactProfessionsOpp>" & vbCrLf()

            sAllTablesOpportunity = sAllTablesOpportunity & "</RECORD" & CStr(lContactID) & ">" & vbCrLf()
            rsRecordsetContacts.MoveNext()
        Loop

        sAllTablesOpportunity = sAllTablesOpportunity & "</RecordContactsOpp>" & vbCrLf()
        rsRecordsetContacts.Close()


        'Def. sSQLTableLeadSource
        'Insert  tdLeadSource (by sSQLTableLeadSource)
        sAllTablesLead = sAllTablesOpportunity & "<RecordLeadSource>" & vbCrLf()
        ' The lead part starts from a copy of the opportunity part, so the returned string holds
        ' the whole document.
        rsRecordsetLeadSource = DataMethods.grsGetDBRecordset(oClientInfo, "LS.SourceID, LS.SourceDesc", sSQLTableLeadSource, "L.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetLeadSource, True)
        rsRecordsetLeadSource.Close()
        sAllTablesLead = sAllTablesLead & "</RecordLeadSource>" & vbCrLf()

        'Def. sSQLTableLeadState
        'Insert  tdLeadState
        sAllTablesLead = sAllTablesLead & "<RecordLeadState>" & vbCrLf()
        rsRecordsetLeadState = DataMethods.grsGetDBRecordset(oClientInfo, "LS.StateID, LS.StateDesc", sSQLTableLeadState, "L.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetLeadState, True)
        rsRecordsetLeadState.Close()
        sAllTablesLead = sAllTablesLead & "</RecordLeadState>" & vbCrLf()

        ' insert Lead
        sAllTablesLead = sAllTablesLead & "<RecordLead>" & vbCrLf()
        rsRecordsetLead = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdLeads", "AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetLead, True)
        rsRecordsetLead.Close()

        sAllTablesLead = sAllTablesLead & "</RecordLead>" & vbCrLf()

        'Insert RecordLeadBusinessLinks
        sAllTablesLead = sAllTablesLead & "<RecordLeadBusinessLinks>" & vbCrLf()

        'Insert RecordLeadBusinessLink
        rsRecordsetLead = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdLeadBusinessLinks", "InternalAddressID=" & lAddressID & " AND InternalLeadID=" & lLeadIDInByto, "", "", wfEnumDataSources.wfUserDB)
        ' Serialised only when a business link exists for this address and the lead found at the
        ' start.
        If Not rsRecordsetLead.EOF Then
            lInternalPartnerID = rsRecordsetLead.Item("InternalPartnerID").lValue


            Dim sSystemDBID As String = ""
            If lInternalPartnerID <> 0 Then
                sSystemDBID = DataMethods.gsGetDBValue(oClientInfo, "ReferenceNumber", "tdPartners", "PartnerID=" & CStr(lInternalPartnerID), "", wfEnumDataSources.wfUserDB)


            End If
            If sSystemDBID <> "" Then
                ' The numeric partner ID in the record is replaced by the partner's
                ' ReferenceNumber before serialisation, so the receiving system gets its own
                ' reference instead of the local ID.
                rsRecordsetLead.Item("InternalPartnerID").Value = sSystemDBID
            End If
            sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetLead, True)
        End If
        rsRecordsetLead.Close()

        sAllTablesLead = sAllTablesLead & "</RecordLeadBusinessLinks>" & vbCrLf()

        'Def. sSQLTableCompetitor
        ' insert tdLeadCompetitors via sSQLTableCompetitor
        sAllTablesLead = sAllTablesLead & "<RecordLeadCompetitors>"
        rsRecordsetCompetitors = DataMethods.grsGetDBRecordset(oClientInfo, sTableFieldsCompetitor, sSQLTableCompetitor, "L.AddressID=" & lAddressID, "", "", wfEnumDataSources.wfUserDB)
        Do While Not rsRecordsetCompetitors.EOF
            lCompetitor = rsRecordsetCompetitors.Item("CompetitorID").lValue
            sAllTablesLead = sAllTablesLead & "<RECORD" & lCompetitor & ">"
            'Insert LeadCompetitors
            sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetCompetitors, True)

            'Insert tdAddresses of the competitor
            sAllTablesLead = sAllTablesLead & "<RecordLeadCompetitorsAddress>" & vbCrLf()
            ' Each competitor record nests the competitor's address and that address's contacts
            ' with their lookups, followed by the address group and marketing attribute of the
            ' same address.
            rsRecordsetBL = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "AddressID=" & rsRecordsetCompetitors.Item("AddressID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetBL, True)
            sAllTablesLead = sAllTablesLead & "<RecordContactsComp>"
            rsRecordsetContactsOpportunity = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdContacts", "AddressID=" & rsRecordsetCompetitors.Item("AddressID").lValue, "", "", wfEnumDataSources.wfUserDB)

            Do While Not rsRecordsetContactsOpportunity.EOF
                lContactID = rsRecordsetContactsOpportunity.Item("ContactID").lValue
                sAllTablesLead = sAllTablesLead & "<RECORD" & CStr(lContactID) & ">"
                'Insert rsRecordsetContacts
                sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetContactsOpportunity, True)

                'Insert ContactGroup
                sAllTablesLead = sAllTablesLead & "<RecordContactGroupsComp>" & vbCrLf()
                rsRecordsetContactGroupsOpportunity = DataMethods.grsGetDBRecordset(oClientInfo, "CG.ContactGroupName, CG.ContactGroupDesc", sSQLTableContactGroups, "C.ContactID=" & rsRecordsetContactsOpportunity.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
                sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetContactGroupsOpportunity, True)
                rsRecordsetContactGroupsOpportunity.Close()

                sAllTablesLead = sAllTablesLead & "</RecordContactGroupsComp>" & vbCrLf()

                'Insert ContactTitle
                sAllTablesLead = sAllTablesLead & "<RecordContactTitlesComp>" & vbCrLf()
                rsRecordsetContactTitles = DataMethods.grsGetDBRecordset(oClientInfo, "CT.ContactTitleName, CT.ContactTitleDesc", sSQLTableContactTitles, "C.ContactID=" & rsRecordsetContactsOpportunity.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
                sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetContactTitles, True)
                rsRecordsetContactTitles.Close()

                sAllTablesLead = sAllTablesLead & "</RecordContactTitlesComp>" & vbCrLf()

                'Insert tdContactPositions
                sAllTablesLead = sAllTablesLead & "<RecordContactPositionsComp>" & vbCrLf()
                rsRecordsetContactPositions = DataMethods.grsGetDBRecordset(oClientInfo, "CP.ContactPositionName, CP.ContactPositionDesc", sSQLTableContactPositions, "C.ContactID=" & rsRecordsetContactsOpportunity.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
                sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetContactPositions, True)
                rsRecordsetContactPositions.Close()
                sAllTablesLead = sAllTablesLead & "</RecordContactPositionsComp>" & vbCrLf()


                'Insert tdContactDepartments
                sAllTablesLead = sAllTablesLead & "<RecordContactDepartmentsComp>" & vbCrLf()
                rsRecordsetContactDepartments = DataMethods.grsGetDBRecordset(oClientInfo, "CD.ContactDepartmentName, CD.ContactDepartmentDesc", sSQLTableContactDepartments, "C.ContactID=" & rsRecordsetContactsOpportunity.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
                sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetContactDepartments, True)
                rsRecordsetContactDepartments.Close()

                sAllTablesLead = sAllTablesLead & "</RecordContactDepartmentsComp>" & vbCrLf()


                'Insert ContactProfessions
                sAllTablesLead = sAllTablesLead & "<RecordContactProfessionsComp>" & vbCrLf()
                rsRecordsetContactProfessions = DataMethods.grsGetDBRecordset(oClientInfo, " CP.ContactProfessionName, CP.ContactProfessionDesc", sSQLTableContactProfessions, "C.ContactID=" & rsRecordsetContactsOpportunity.Item("ContactID").lValue, "", "", wfEnumDataSources.wfUserDB)
                sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetContactProfessions, True)
                rsRecordsetContactProfessions.Close()

                sAllTablesLead = sAllTablesLead & "</RecordContactProfessionsComp>" & vbCrLf()
                sAllTablesLead = sAllTablesLead & "</RECORD" & CStr(lContactID) & ">" & vbCrLf()
                rsRecordsetContactsOpportunity.MoveNext()
            Loop
            sAllTablesLead = sAllTablesLead & "</RecordContactsComp>" & vbCrLf()


            sAllTablesLead = sAllTablesLead & "</RecordLeadCompetitorsAddress>" & vbCrLf()
            rsRecordsetBL.Close()
            ' Both recordsets stay open until the nested contact loop is done, because the loop
            ' reads the competitor address inside the same section.
            rsRecordsetContactsOpportunity.Close()

            'Insert tdAdressesGroup

            sAllTablesLead = sAllTablesLead & "<RecordLeadCompetitorsAddressGroup>" & vbCrLf()
            rsRecordsetAddressGroup = DataMethods.grsGetDBRecordset(oClientInfo, "AG.AddressGroupName,AG.AddressGroupDesc", sSQLTableAddressGroup, "A.AddressID=" & rsRecordsetCompetitors.Item("AddressID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetAddressGroup, True)
            rsRecordsetAddressGroup.Close()

            sAllTablesLead = sAllTablesLead & "</RecordLeadCompetitorsAddressGroup>" & vbCrLf()

            sAllTablesLead = sAllTablesLead & "<RecordLeadCompetitorsMA>" & vbCrLf()
            rsRecordsetAttributes = DataMethods.grsGetDBRecordset(oClientInfo, "MA.AttributeName,MA.AttributeDesc", sSQLTableMarketing, "A.AddressID=" & rsRecordsetCompetitors.Item("AddressID").lValue, "", "", wfEnumDataSources.wfUserDB)
            sAllTablesLead = sAllTablesLead & DataTools.gsRecord2Xml(rsRecordsetAttributes, True)
            rsRecordsetAttributes.Close()
            sAllTablesLead = sAllTablesLead & "</RecordLeadCompetitorsMA>" & vbCrLf()


            sAllTablesLead = sAllTablesLead & "</RECORD" & lCompetitor & ">" & vbCrLf()
            rsRecordsetCompetitors.MoveNext()
        Loop

        rsRecordsetCompetitors.Close()

        ' Closes the competitor list and the root element opened at the start.
        sAllTablesLead = sAllTablesLead & "</RecordLeadCompetitors>" & vbCrLf() & "</DlgParams>"

        Return sAllTablesLead
    End Function

#End Region

#Region "Neue Chang User Anzahl Funktionen und setting"
    'Verhalten bei Änderung Benutzerzahlen
    Public Shared Function bIsUserCountLowered(ByVal oClientInfo As ClientInfo, ByVal nUserCount1 As Integer, ByVal nUserCount3 As Integer, ByVal nUserCount5 As Integer, ByVal nUserCount10 As Integer) As Boolean

        ' Compares the new user total with MaxUserCount in tsDatabases for the current database,
        ' weighting the counts 3, 3, 5 and 10. Counts 0, 1, 1, 0 give 8, which is lowered against
        ' 10. A missing row reads as 0, and equal totals count as neither lowered nor raised.
        Dim nOldUserCount As Integer
        Dim nNewUserCount As Integer
        Dim sDatabaseName As String

        sDatabaseName = oClientInfo.oClientProperties.sCurrentDatabase()

        nOldUserCount = DataMethods.glGetDBValue(oClientInfo, "MaxUserCount", "tsDatabases", "DatabaseName=" & DataTools.gsStr2Sql(sDatabaseName), 0,
            wfEnumDataSources.wfGlobalDB)
        nNewUserCount = 3 * nUserCount1 + 3 * nUserCount3 + 5 * nUserCount5 + 10 * nUserCount10

        Return (nNewUserCount < nOldUserCount)

    End Function

    ''' <summary>
    ''' Same total and comparison as bIsUserCountLowered, true when the new total is greater than
    ''' MaxUserCount.
    ''' </summary>
    Public Shared Function bIsUserCountRaised(ByVal oClientInfo As ClientInfo, ByVal nUserCount1 As Integer, ByVal nUserCount3 As Integer, ByVal nUserCount5 As Integer, ByVal nUserCount10 As Integer) As Boolean


        Dim nOldUserCount As Integer
        Dim nNewUserCount As Integer
        Dim sDatabaseName As String

        sDatabaseName = oClientInfo.oClientProperties.sCurrentDatabase()

        nOldUserCount = DataMethods.glGetDBValue(oClientInfo, "MaxUserCount", "tsDatabases", "DatabaseName=" & DataTools.gsStr2Sql(sDatabaseName), 0,
            wfEnumDataSources.wfGlobalDB)
        nNewUserCount = 3 * nUserCount1 + 3 * nUserCount3 + 5 * nUserCount5 + 10 * nUserCount10

        Return (nNewUserCount > nOldUserCount)
    End Function

    ''' <summary>
    ''' Applies a change of bundle counts for the current database. The counts are packed as
    ''' "n1;n3;n5;n10" for the mail builder. A higher total sends the raise mail to accounting and
    ''' to the user and, when both succeed, writes the new MaxUserCount and counts to tsDatabases.
    ''' An equal or lower total sends the lower mails only and changes no records. Counts 1, 2, 0, 1
    ''' give a total of 3 + 6 + 0 + 10 = 19.
    ''' </summary>
    Public Shared Function gbChangeUserCount(ByVal oClientInfo As ClientInfo, ByVal nUserCount1 As Integer, ByVal nUserCount3 As Integer, ByVal nUserCount5 As Integer, ByVal nUserCount10 As Integer) As Boolean

        Dim bOK As Boolean = False

        Dim nOldUserCount As Integer
        Dim nNewUserCount As Integer
        Dim sSqlCriteria As String
        Dim sOptionString As String
        Dim sDatabaseName As String

        sOptionString = nUserCount1.ToString() & ";" & nUserCount3.ToString() & ";" & nUserCount5.ToString() & ";" & nUserCount10.ToString()

        'Prüfen ob Neue Anzahl die Alte unter- oder überschreitet.
        sDatabaseName = oClientInfo.oClientProperties.sCurrentDatabase()


        nOldUserCount = DataMethods.glGetDBValue(oClientInfo, "MaxUserCount", "tsDatabases", "DatabaseName=" & DataTools.gsStr2Sql(sDatabaseName), 0,
            wfEnumDataSources.wfGlobalDB)
        nNewUserCount = 3 * nUserCount1 + 3 * nUserCount3 + 5 * nUserCount5 + 10 * nUserCount10

        If nNewUserCount > nOldUserCount Then

            ' E-Mail an Kunden und Mitarbeiter (inkl. Preiskalulation und geänderte Benutzerzahl)
            bOK = mbSendChangeUserCount(oClientInfo, wfEnumEMailReceiver.wfReceiverAccounting, wfEnumUserCountAction.wfUserCountRaise, sOptionString)
            ' VB's And does not short-circuit, so the second mail is sent even when the first
            ' failed; bOK is True only if both succeeded.
            bOK = bOK And mbSendChangeUserCount(oClientInfo, wfEnumEMailReceiver.wfReceiverAdminUser, wfEnumUserCountAction.wfUserCountRaise, sOptionString)

            If bOK Then

                ' Ändern der Benutzerzahl in der Session ist nicht noetig, nach HTML Meldung werden die Sessions geschlossen, in moSystemLogon  EvaluateClient wird anhand der Benutzeranzahl PackageUpgrade bestimmt.

                'Ändern der Benutzerzahlen in tsDatabases
                sSqlCriteria = "MaxUserCount=" & nNewUserCount _
                    & ",UserCount1=" & nUserCount1 _
                    & ",UserCount3=" & nUserCount3 _
                    & ",UserCount5=" & nUserCount5 _
                    & ",UserCount10=" & nUserCount10

                DataMethods2.glDBUpdate(oClientInfo, "tsDatabases", sSqlCriteria, "DatabaseName=" & DataTools.gsStr2Sql(sDatabaseName), wfEnumDataSources.wfGlobalDB)

            End If
        Else
            ' E-Mail an Kunden und Mitarbeiter (inkl. Preiskalulation und geänderte Benutzerzahl)
            bOK = mbSendChangeUserCount(oClientInfo, wfEnumEMailReceiver.wfReceiverAccounting, wfEnumUserCountAction.wfUserCountLower, sOptionString)
            bOK = bOK And mbSendChangeUserCount(oClientInfo, wfEnumEMailReceiver.wfReceiverAdminUser, wfEnumUserCountAction.wfUserCountLower, sOptionString)
        End If

        If Not bOK Then
            oClientInfo.LogSysEvent("Error sending eMail: gbChangeUserCount")
        End If

        Return bOK
    End Function
#End Region

    ''' <summary>
    ''' Sends the sign-up confirmation for a hosting record. It reads contact, package and bundle
    ''' counts from tdHosting, describes the subscription with the price from gsGetPriceCalc, fills
    ''' the salutation and the confirmation link into an HTML template, attaches a contract PDF and
    ''' sends. The link carries the record's Guid, which lEvalConfirmLink accepts once.
    ''' </summary>
    Public Shared Function bCreateConfirmMail(ByVal oClientInfo As ClientInfo, ByVal lHostingID As Integer) As Boolean

        Dim bOK As Boolean = False

        Dim lPackageID As Integer
        Dim lUserCount As Integer
        Dim lUserCount1 As Integer
        Dim lUserCount3 As Integer
        Dim lUserCount5 As Integer
        Dim lUserCount10 As Integer

        Dim oMail As New EmailClient

        Dim sTo As String
        Dim sFrom As String
        Dim sSubject As String
        Dim sBody As String
        Dim sAnrede As String
        Dim sGuid As String

        Dim bHTML As Boolean = True


        sTo = DataMethods.gsGetDBValue(oClientInfo, "ContactEmail", "tdHosting", "HostingID=" & lHostingID, "", wfEnumDataSources.wfUserDB)
        sGuid = DataMethods.gsGetDBValue(oClientInfo, "Guid", "tdHosting", "HostingID=" & lHostingID, "", wfEnumDataSources.wfUserDB)
        lPackageID = DataMethods.glGetDBValue(oClientInfo, "PackageID", "tdHosting", "HostingID=" & CStr(lHostingID), 0, wfEnumDataSources.wfUserDB)
        lUserCount = DataMethods.glGetDBValue(oClientInfo, "UserCount", "tdHosting", "HostingID=" & CStr(lHostingID), 0, wfEnumDataSources.wfUserDB)
        lUserCount1 = DataMethods.glGetDBValue(oClientInfo, "UserCount1", "tdHosting", "HostingID=" & CStr(lHostingID), 0, wfEnumDataSources.wfUserDB)
        lUserCount3 = DataMethods.glGetDBValue(oClientInfo, "UserCount3", "tdHosting", "HostingID=" & CStr(lHostingID), 0, wfEnumDataSources.wfUserDB)
        lUserCount5 = DataMethods.glGetDBValue(oClientInfo, "UserCount5", "tdHosting", "HostingID=" & CStr(lHostingID), 0, wfEnumDataSources.wfUserDB)
        lUserCount10 = DataMethods.glGetDBValue(oClientInfo, "UserCount10", "tdHosting", "HostingID=" & CStr(lHostingID), 0, wfEnumDataSources.wfUserDB)


        ' Package 2 with UserCount 8 and counts 0, 1, 1, 0 gives the display name, "mit 8 User
        ' für", the price 149 + 249 = 398 with the euro sign, and "pro Monat*". bShowValue True
        ' makes a zero price read "0,- €" instead of the word for free.
        sBody = gsGetPackageName(lPackageID) _
                & " mit " & lUserCount _
                & " User für " _
                & gsGetPriceCalc(lPackageID, lUserCount1, lUserCount3, lUserCount5, lUserCount10, True) & " pro Monat*"

        sFrom = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSConfirm_EMail'", "", wfEnumDataSources.wfGlobalDB)
        sSubject = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSConfirm_Subject'", "", wfEnumDataSources.wfGlobalDB)
        sSubject = "On Demand - das Ende von Software auf Lizenz!"
        sAnrede = DataMethods.gsGetDBValue(oClientInfo, "ContactAddrTitle", "tdHosting", "HostingID=" & lHostingID, "", wfEnumDataSources.wfUserDB)
        Dim sLastName As String = DataMethods.gsGetDBValue(oClientInfo, "ContactLastName", "tdHosting", "HostingID=" & lHostingID, "", wfEnumDataSources.wfUserDB)

        ' Unlike the other mail builders, the title comparison here ignores case.
        If LCase(sAnrede) = "herr" Then
            sAnrede = "Sehr geehrter Herr " & sLastName
        ElseIf LCase(sAnrede) = "frau" Then
            sAnrede = "Sehr geehrte Frau " & sLastName
        Else
            sAnrede = "Sehr geehrte Damen und Herren"
        End If

        ' $ANREDE$, $LINK$ and $LINKTEXT$ are placeholders replaced below once the link has been
        ' built.
        sBody = "<font face='arial' size='2'>" _
            & "$ANREDE$,<br><br>" _
            & "herzlichen Glückwunsch zu Ihrer Entscheidung und vielen Dank, dass Sie sich für das Abonnement " _
            & sBody & " von dorrador.example entschieden haben." _
            & "<br><br>Sie erhalten anbei nochmals die Vertragsbedingungen für Ihre Unterlagen. Die beigefügte " _
            & "PDF-Datei können Sie z.B. mit dem Acrobat Reader einsehen und ausdrucken. " _
            & "Sollten Sie keinen Acrobat Reader installiert haben, können Sie die aktuelle " _
            & "Programmversion <a href='http://www.adobe.de'>hier</a> erhalten." _
            & "<br><br>Mit Aktivierung des $LINK$ wird Ihre dorrador für Sie freigeschaltet und Sie erklären die " _
            & "Annahme des Angebots zum Vertragsabschluss.<br><br>" _
            & "Wenn Sie Probleme beim Aufrufen des Registrierungslinks haben, kopieren Sie einfach die nachfolgende " _
            & "URL in die Adressleiste Ihres Internet Explorers. <br> $LINKTEXT$ <br><br> Sollten Sie keine Software unter " _
            & "www.dorrador.example abonniert haben, betrachten Sie diese E-Mail bitte als gegenstandslos. " _
            & "In diesem Fall möchten wir Sie bitten, uns über <a href='mailto:abo@dorrador.example'>Abo@dorrador.example</a> " _
            & "mitzuteilen, sollte jemand Ihre E-Mail Adresse missbraucht haben." _
            & "<br><br><b>Noch nie war Softwarenutzung so flexibel.</b><br>" _
            & "Das On-Demand-Prinzip ist mit dorrador.example zu Ihren Gunsten umgesetzt: " _
            & "Die Abonnementsverträge sind sehr einfach neuen Erfordernissen anzupassen. " _
            & "Jedes Abonnement ist über die Abo-Verwaltung in Ihrer dorrador kurzfristig sowohl über den Umfang " _
            & "der bezogenen Leistungen als auch über die Zahl der Nutzer skalierbar. " _
            & "Softwarelizenzen, die nicht mehr gebraucht werden, aber noch kosten, sollten damit endgültig der Vergangenheit angehören." _
            & "<br><br>Viel Erfolg mit Ihrem neuen Service wünscht Ihnen Ihre<br><br>" _
            & "<b>dorrador Abo-Verwaltung</b><br><br><br>" _
            & "dorrador International GmbH<br>" _
            & "Musterstrasse 1<br>10115 Musterstadt<br>" _
            & "Internet: <a href='www.dorrador.example'>www.dorrador.example</a><br>" _
            & "E-Mail : <a href='mailto:abo@dorrador.example'>Abo@dorrador.example</a> <br>" _
            & "Telefon: +49(0)30 1234 5670<br>" _
            & "Telefax: +49(0)30 1234 56799<br></font>" _
            & "<font face='arial' size='1'><u>Geschäftsführung:</u><br>" _
            & "Max Mustermann<br>" _
            & "AG Musterstadt - HR B 00000<br>" _
            & "USt-ID: DE 000 000 000<br></font>" _
            & "<font size='1' face='arial' color='red'>dorrador.my software</font><br><br>" _
            & "<font size='1' face='arial'>* Die angebotenen Preise verstehen sich zuzüglich Mehrwertsteuer. Das monatliche Abonnement beinhaltet die Rechenzentrumsleistung " _
            & "inklusive 500 MB Festplattenspeicher pro User. Darüber hinaus genutzter Festplattenspeicher wird monatlich mit 10 € pro 500 MB zusätzlich berechnet.</font><br>"


        Dim sLink As String
        Dim sURL As String
        Dim sServer As String

        ' Local name hiding the shared database server property; here it is the web root from
        ' which the confirmation link is built.
        sServer = SysOptions.sWebRootName(, oClientInfo.sAppName)


        sLink = "<a href='" & sServer & "/ie50/useraccounts/register/confirmAbo.aspx?HostingID=" & sGuid & "'>Registrierungslinks</a>"

        ' The same URL as plain text, for readers whose mail program does not follow the link.
        sURL = sServer & "/ie50/useraccounts/register/confirmAbo.aspx?HostingID=" & sGuid

        sBody = Replace(sBody, "$LINK$", sLink, True)
        sBody = Replace(sBody, "$LINKTEXT$", sURL, True)

        sBody = Replace(sBody, "$ANREDE$", sAnrede, True)

        With oMail
            If bHTML = True Then
                .lMailFormat = wfEnumBodyFormat.wfFormatHTML
            Else
                .lMailFormat = wfEnumBodyFormat.wfFormatUnknown
            End If


            ' Package 1 with exactly three users gets its own contract document; every other
            ' combination gets the general one.
            If lPackageID = 1 And lUserCount = 3 Then
                sURL = "dorrador ASP-Vertrag-Team-ON-4.6.07.pdf"
            Else
                sURL = "dorrador ASP-Vertrag-4.6.07.pdf"
            End If
            ' The file is read from the application path, and the second argument is the
            ' attachment's name in the mail.
            .bAttachFile(oClientInfo.sAppPath & "/IE50/Useraccounts/register/" & sURL, sURL)

            .sFrom = sFrom
            .sTo = sTo
            .sSubject = sSubject
            .sBody = sBody
            bOK = .bSend(oClientInfo)
        End With

        Return bOK
    End Function

    ''' <summary>
    ''' Consumes a confirmation link: looks up the hosting record by Guid and, when ConfirmedLink is
    ''' still 0, sets it to 1 and returns the HostingID. A second call for the same Guid, an unknown
    ''' Guid or a failing lookup returns -1. The check and the update are separate statements.
    ''' </summary>
    Public Shared Function lEvalConfirmLink(ByVal oClientInfo As ClientInfo, ByVal sGuid As String) As Integer

        Dim lHostingID As Integer
        Dim lLinkHasBeenConfirmed As Integer

        Try
            lHostingID = DataMethods.glGetDBValue(oClientInfo, "HostingID", "tdHosting", "Guid=" & DataTools.gsStr2Sql(sGuid), -1, wfEnumDataSources.wfUserDB)
        Catch ex As Exception
            lHostingID = -1
        End Try

        If lHostingID > 0 Then
            lLinkHasBeenConfirmed = DataMethods.glGetDBValue(oClientInfo, "ConfirmedLink", "tdHosting", "HostingID=" & CStr(lHostingID), 0, wfEnumDataSources.wfUserDB)
            'prüft ob der Link letztmalig klicken verwendet wurde.
            If lLinkHasBeenConfirmed = 0 Then    '0= Nicht Aktiviert, 1= Aktiviert
                'Änderung Wert ConfirmedLink
                DataMethods2.glDBUpdate(oClientInfo, "tdHosting", "ConfirmedLink=1", "HostingID=" & CStr(lHostingID))
            Else
                'Link schon Benutzt
                lHostingID = -1
            End If
        End If

        Return lHostingID

    End Function

    ''' <summary>
    ''' Resolves a Guid to its HostingID without marking anything, returning -1 when the lookup
    ''' finds nothing or fails; unlike lEvalConfirmLink it can be called repeatedly.
    ''' </summary>
    Public Shared Function lEvalHostingLink(ByVal oClientInfo As ClientInfo, ByVal sGuid As String) As Integer

        Dim lHostingID As Integer

        Try
            lHostingID = DataMethods.glGetDBValue(oClientInfo, "HostingID", "tdHosting", "Guid=" & DataTools.gsStr2Sql(sGuid), -1, wfEnumDataSources.wfUserDB)
        Catch ex As Exception
            lHostingID = -1
        End Try

        Return lHostingID

    End Function

    ''' <summary>
    ''' List entry for a database update; ToString returns the description so list controls display
    ''' it.
    ''' </summary>
    Public Class mUpdateListItem
        Public sVersionDesc As String
        Public sVersionDate As String
        Public sVersionIndex As String
        Public sVersionID As String

        Public Overrides Function ToString() As String
            Return sVersionDesc
        End Function
    End Class

    ''' <summary>
    ''' List entry for a database template; list controls display the description.
    ''' </summary>
    Public Class mTemplateListItem
        Public sPath As String
        Public sName As String
        Public sDesc As String
        Public sDBName As String
        Public sServer As String

        Public Overrides Function ToString() As String
            Return sDesc
        End Function
    End Class

    ''' <summary>
    ''' List entry for a registered database, displayed as the description, a tab, and the server
    ''' and database name, for example "Sales&lt;TAB&gt;(Server:SQL1,DBName:sales01)".
    ''' </summary>
    Public Class mDatabaseListItem
        Public sName As String
        Public sDesc As String
        Public sServer As String
        Public sUpdateVersionIDs As String

        Public Overrides Function ToString() As String
            Return sDesc & Chr(9) & "(Server:" & sServer & ",DBName:" & sName & ")"
        End Function
    End Class

    ''' <summary>
    ''' List entry for a SQL script with its description as display text.
    ''' </summary>
    Public Class mSqlListItem
        Public sScipt As String
        Public sDesc As String

        Public Overrides Function ToString() As String
            Return sDesc
        End Function
    End Class

    ''' <summary>
    ''' List entry for a backup set; the file ID is kept as text for use in a restore, and the
    ''' display shows the creation date before the description.
    ''' </summary>
    Public Class mRestoreMedium
        Public sFileID As String
        Public sDesc As String
        Public sDateCreated As String

        Public Overrides Function ToString() As String
            Return sDateCreated & "," & sDesc
        End Function
    End Class
End Class
