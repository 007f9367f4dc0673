' Stand-in replacing SQL Server for this program: one client connection (one socket, one thread,
' one SQLite connection): handshake, SQL batches, RPC (sp_executesql) and transaction requests.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

Friend Class Session

    Private moServer As Server
    Private moClient As TcpClient
    Private moStream As NetworkStream
    Private mlSpid As Integer
    Private mlPacketSize As Integer = 4096
    Private msLoginDatabase As String = "master"
    Private msDatabase As String = ""
    Private moDb As SqliteConnection
    Private mlGeneration As Integer
    Private mcAttached As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private mlTranCount As Integer
    Private mlTranId As Long
    Private mlTranCounter As Long
    Private mbNoCount As Boolean
    Private mbFmtOnly As Boolean

    Public Sub New(ByVal oServer As Server, ByVal oClient As TcpClient, ByVal lSpid As Integer)
        moServer = oServer : moClient = oClient : mlSpid = lSpid
        moStream = oClient.GetStream()
    End Sub

    Public Sub Close()
        Try
            moClient.Close()
        Catch
        End Try
    End Sub

    Public Sub Run()
        Try
            Do
                Dim lType, lStatus As Integer
                Dim abPayload As Byte() = gabReceive(lType, lStatus)
                If abPayload Is Nothing Then Exit Do
                If (lStatus And &H8) <> 0 OrElse (lStatus And &H10) <> 0 Then ResetConnection((lStatus And &H8) <> 0)
                Select Case lType
                    Case &H12 : Send(gabPrelogin())
                    Case &H10 : If Not Login(abPayload) Then Exit Do
                    Case &H1 : Send(gabBatch(abPayload))
                    Case &H3 : Send(gabRpc(abPayload))
                    Case &HE : Send(gabTransaction(abPayload))
                    Case &H6
                        Dim o As New TdsWriter() : o.Done(&HFD, &H20, 0, 0) : Send(o.Finish())
                    Case Else
                        Dim o As New TdsWriter()
                        o.Message(True, 50000, "Unsupported request type " & lType & ".", 16) : o.Done(&HFD, 2, 0, 0)
                        Send(o.Finish())
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            Console.Error.WriteLine("[" & mlSpid & "] " & ex.ToString())
        Finally
            CloseDatabase()
            Close()
            moServer.RemoveSession(Me)
        End Try
    End Sub

    ' --- packets ---------------------------------------------------------------------------------

    Private Function gbReadExact(ByVal ab As Byte(), ByVal lOffset As Integer, ByVal lCount As Integer) As Boolean
        While lCount > 0
            Dim l As Integer = moStream.Read(ab, lOffset, lCount)
            If l <= 0 Then Return False
            lOffset += l : lCount -= l
        End While
        Return True
    End Function

    Private Function gabReceive(ByRef lType As Integer, ByRef lStatus As Integer) As Byte()
        Dim oPayload As New MemoryStream()
        Dim bFirst As Boolean = True
        Do
            Dim abHeader(7) As Byte
            If Not gbReadExact(abHeader, 0, 8) Then Return Nothing
            If bFirst Then lType = abHeader(0) : lStatus = abHeader(1) : bFirst = False
            Dim lLen As Integer = (CInt(abHeader(2)) << 8) Or abHeader(3)
            Dim ab(lLen - 9) As Byte
            If lLen > 8 AndAlso Not gbReadExact(ab, 0, lLen - 8) Then Return Nothing
            oPayload.Write(ab, 0, ab.Length)
            If (abHeader(1) And 1) <> 0 Then Exit Do
        Loop
        Return oPayload.ToArray()
    End Function

    Private Sub Send(ByVal abPayload As Byte())
        Dim lMax As Integer = mlPacketSize - 8
        Dim lPos As Integer = 0
        Dim lPacket As Integer = 1
        Dim oOut As New MemoryStream()
        Do
            Dim lLen As Integer = Math.Min(lMax, abPayload.Length - lPos)
            Dim bLast As Boolean = lPos + lLen >= abPayload.Length
            oOut.WriteByte(4) : oOut.WriteByte(CByte(If(bLast, 1, 0)))
            oOut.WriteByte(CByte((lLen + 8) >> 8)) : oOut.WriteByte(CByte((lLen + 8) And &HFF))
            oOut.WriteByte(CByte(mlSpid >> 8)) : oOut.WriteByte(CByte(mlSpid And &HFF))
            oOut.WriteByte(CByte(lPacket And &HFF)) : oOut.WriteByte(0)
            oOut.Write(abPayload, lPos, lLen)
            lPos += lLen : lPacket += 1
            If bLast Then Exit Do
        Loop
        Dim abAll As Byte() = oOut.ToArray()
        moStream.Write(abAll, 0, abAll.Length)
    End Sub

    ' --- handshake -------------------------------------------------------------------------------

    Private Function gabPrelogin() As Byte()
        ' version 12.0.4000, encryption not supported, instance ok, no thread id, no MARS
        Return New Byte() {0, 0, &H1A, 0, 6, 1, 0, &H20, 0, 1, 2, 0, &H21, 0, 1, 3, 0, &H22, 0, 0, 4, 0, &H22, 0, 1, &HFF,
                           12, 0, &HF, &HA0, 0, 0, 2, 0, 0}
    End Function

    Private Function Login(ByVal ab As Byte()) As Boolean
        ' Only the packet size and the database are read from the login, so any user name and
        ' password are accepted, unlike SQL Server, which checks them.
        Dim lPacketSize As Integer = BitConverter.ToInt32(ab, 8)
        Dim lOff As Integer = BitConverter.ToUInt16(ab, 68)
        Dim lLen As Integer = BitConverter.ToUInt16(ab, 70)
        Dim sDatabase As String = Encoding.Unicode.GetString(ab, lOff, lLen * 2)
        If sDatabase = "" Then sDatabase = "master"
        If lPacketSize >= 512 Then mlPacketSize = Math.Min(lPacketSize, 32767)
        Dim o As New TdsWriter()
        Dim sFile As String = moServer.gsFindDatabaseFile(sDatabase)
        If sFile = "" Then
            mlPacketSize = 4096
            o.Message(True, 4060, "Cannot open database """ & sDatabase & """ requested by the login. The login failed.", 11)
            ' The message always names 'sa', whatever login the client sent.
            o.Message(True, 18456, "Login failed for user 'sa'.", 14)
            o.Done(&HFD, 2, 0, 0)
            Send(o.Finish())
            Return False
        End If
        msLoginDatabase = Path.GetFileNameWithoutExtension(sFile)
        OpenDatabase(msLoginDatabase)
        o.EnvChange(1, msDatabase, "master")
        o.Message(False, 5701, "Changed database context to '" & msDatabase & "'.", 0)
        o.EnvChangeBytes(7, TdsWriter.gabCollation, New Byte() {})
        o.EnvChange(2, "us_english", "")
        o.LoginAck()
        o.EnvChange(4, CStr(mlPacketSize), "4096")
        o.Done(&HFD, 0, 0, 0)
        Send(o.Finish())
        Return True
    End Function

    ' pooled connection reused: roll back, and back to the login's database and options
    Private Sub ResetConnection(ByVal bRollback As Boolean)
        If bRollback AndAlso mlTranCount > 0 Then
            SilentExec("ROLLBACK")
            mlTranCount = 0
        End If
        ' Only NOCOUNT and FMTONLY are reset here, and temporary tables stay when the database did
        ' not change, whereas SQL Server's connection reset drops the session's temporary tables
        ' and resets its SET options.
        mbNoCount = False : mbFmtOnly = False
        If Not String.Equals(msDatabase, msLoginDatabase, StringComparison.OrdinalIgnoreCase) AndAlso mlTranCount = 0 Then
            Try
                OpenDatabase(msLoginDatabase)
            Catch
            End Try
        End If
    End Sub

    ' --- databases -------------------------------------------------------------------------------

    Private Sub OpenDatabase(ByVal sName As String)
        Dim sFile As String = moServer.gsFindDatabaseFile(sName)
        If sFile = "" Then Throw New SqlError(911, "Database '" & sName & "' does not exist. Make sure that the name is entered correctly.")
        ' Temporary tables live on the SQLite connection closed here, so USE loses them, while SQL
        ' Server keeps a session's temporary tables across USE.
        CloseDatabase()
        moDb = New SqliteConnection("Data Source=" & sFile & ";FailIfMissing=True")
        moDb.Open()
        SilentExec("PRAGMA busy_timeout=10000")
        msDatabase = Path.GetFileNameWithoutExtension(sFile)
        mlGeneration = moServer.glGeneration(msDatabase)
        mcAttached.Clear()
        mlTranCount = 0
    End Sub

    Private Sub CloseDatabase()
        If moDb IsNot Nothing Then
            Try
                moDb.Close()
                moDb.Dispose()
            Catch
            End Try
            moDb = Nothing
        End If
    End Sub

    ' A database file replaced or dropped since it was opened here is opened anew.
    Private Sub CheckGenerations()
        If moDb Is Nothing Then Return
        If mlTranCount = 0 AndAlso moServer.glGeneration(msDatabase) <> mlGeneration Then
            OpenDatabase(msDatabase)
            Return
        End If
        For Each sName In New List(Of String)(mcAttached.Keys)
            If moServer.glGeneration(sName) <> mcAttached(sName) AndAlso mlTranCount = 0 Then
                SilentExec("DETACH DATABASE """ & sName.ToLowerInvariant() & """")
                mcAttached.Remove(sName)
            End If
        Next
    End Sub

    Private Sub Attach(ByVal sName As String)
        If mcAttached.ContainsKey(sName) Then Return
        ' SQL Server can reach another database inside a transaction; here only one attached
        ' before the transaction began can be read.
        If mlTranCount > 0 Then Throw New SqlError(40000, "The SQL Server stand-in cannot open database '" & sName & "' inside this transaction.")
        Dim sFile As String = moServer.gsFindDatabaseFile(sName)
        If sFile = "" Then Throw New SqlError(208, "Invalid object name: database '" & sName & "' does not exist.")
        Using oCmd = moDb.CreateCommand()
            oCmd.CommandText = "ATTACH DATABASE @file AS """ & sName.ToLowerInvariant() & """"
            oCmd.Parameters.AddWithValue("@file", sFile)
            oCmd.ExecuteNonQuery()
        End Using
        mcAttached(sName) = moServer.glGeneration(sName)
    End Sub

    Private Sub Detach(ByVal sName As String)
        If Not mcAttached.ContainsKey(sName) Then Return
        SilentExec("DETACH DATABASE """ & sName.ToLowerInvariant() & """")
        mcAttached.Remove(sName)
    End Sub

    Private Sub SilentExec(ByVal sSql As String)
        Try
            Exec(sSql)
        Catch
        End Try
    End Sub

    Private Sub Exec(ByVal sSql As String)
        Using oCmd = moDb.CreateCommand()
            oCmd.CommandText = sSql
            oCmd.ExecuteNonQuery()
        End Using
    End Sub

    ' --- requests --------------------------------------------------------------------------------

    Private Function gabBatch(ByVal ab As Byte()) As Byte()
        Dim lHeaders As Integer = BitConverter.ToInt32(ab, 0)
        Dim sSql As String = Encoding.Unicode.GetString(ab, lHeaders, ab.Length - lHeaders)
        Dim o As New TdsWriter()
        Execute(o, sSql, Nothing, False)
        Return o.Finish()
    End Function

    Private Function gabRpc(ByVal ab As Byte()) As Byte()
        Dim oRd As New TdsReader(ab, BitConverter.ToInt32(ab, 0))
        Dim sProc As String
        Dim lNameLen As Integer = oRd.U16()
        If lNameLen = &HFFFF Then
            Dim lProcId As Integer = oRd.U16()
            sProc = If(lProcId = 10, "sp_executesql", "procid" & lProcId)
        Else
            sProc = Encoding.Unicode.GetString(oRd.Take(lNameLen * 2))
        End If
        oRd.U16()
        Dim cNames As New List(Of String)
        Dim cValues As New List(Of Object)
        Dim o As New TdsWriter()
        Try
            While Not oRd.AtEnd
                Dim sName As String = oRd.BVarchar()
                oRd.U8()
                cNames.Add(sName)
                cValues.Add(goReadParameter(oRd))
            End While
        Catch ex As Exception
            o.Message(True, 8016, "The incoming RPC request could not be read: " & ex.Message, 16)
            o.Done(&HFF, 2, 0, 0)
            o.Done(&HFE, 0, &HE0, 0)
            Return o.Finish()
        End Try
        If String.Equals(sProc, "sp_executesql", StringComparison.OrdinalIgnoreCase) AndAlso cValues.Count > 0 Then
            Dim cParams As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            ' The declarations in the second argument (@params) are not read, so each value is
            ' bound as the client sent it, while SQL Server converts it to the declared type.
            For i As Integer = 2 To cNames.Count - 1
                cParams(cNames(i).TrimStart("@"c).ToLowerInvariant()) = cValues(i)
            Next
            Execute(o, CStr(cValues(0)), cParams, True)
        Else
            ' Any procedure other than sp_executesql gets error 2812 here, while SQL Server runs
            ' it.
            o.Message(True, 2812, "Could not find stored procedure '" & sProc & "'.", 16)
            o.Done(&HFF, 2, 0, 0)
        End If
        o.B(&H79) : o.I32(0)
        o.Done(&HFE, 0, &HE0, 0)
        Return o.Finish()
    End Function

    ' Value of one RPC parameter as it is bound into SQLite.
    Private Shared Function goReadParameter(ByVal oRd As TdsReader) As Object
        Dim lType As Integer = oRd.U8()
        Select Case lType
            Case &H26, &H68, &H6D ' INTN, BITN, FLTN
                oRd.U8()
                Dim l As Integer = oRd.U8()
                If l = 0 Then Return DBNull.Value
                Dim ab As Byte() = oRd.Take(l)
                If lType = &H68 Then Return If(ab(0) <> 0, 1L, 0L)
                If lType = &H6D Then Return If(l = 8, BitConverter.ToDouble(ab, 0), CDbl(BitConverter.ToSingle(ab, 0)))
                Select Case l
                    Case 1 : Return CLng(ab(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(ab, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(ab, 0))
                    Case Else : Return BitConverter.ToInt64(ab, 0)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                oRd.U8() : oRd.U8()
                Dim lScale As Integer = oRd.U8()
                Dim l As Integer = oRd.U8()
                If l = 0 Then Return DBNull.Value
                Dim bPositive As Boolean = oRd.U8() = 1
                Dim ab As Byte() = oRd.Take(l - 1)
                Dim al(3) As Integer
                For i As Integer = 0 To Math.Min(ab.Length, 12) - 1
                    al(i \ 4) = al(i \ 4) Or (CInt(ab(i)) << (8 * (i Mod 4)))
                Next
                Dim c As New Decimal(al(0), al(1), al(2), Not bPositive, CByte(lScale))
                ' Decimals are bound as doubles, so digits beyond about 15 significant ones may be
                ' lost, unlike SQL Server's exact decimal.
                Return CDbl(c)
            Case &H6F ' DATETIMN
                oRd.U8()
                Dim l As Integer = oRd.U8()
                If l = 0 Then Return DBNull.Value
                Dim dt As DateTime
                If l = 8 Then
                    Dim lDays As Integer = oRd.I32()
                    Dim lTicks As Long = oRd.U32()
                    dt = New DateTime(1900, 1, 1).AddDays(lDays).AddMilliseconds(Math.Round(lTicks / 0.3))
                Else
                    Dim lDays As Integer = oRd.U16()
                    dt = New DateTime(1900, 1, 1).AddDays(lDays).AddMinutes(oRd.U16())
                End If
                Return dt.ToString(ResultSet.gsDateFormat, CultureInfo.InvariantCulture)
            Case &H6E ' MONEYN
                oRd.U8()
                Dim l As Integer = oRd.U8()
                If l = 0 Then Return DBNull.Value
                If l = 4 Then Return oRd.I32() / 10000.0
                Dim lHigh As Long = oRd.I32()
                Dim lLow As Long = oRd.U32()
                ' Money is bound as a double here, not as SQL Server's exact four-decimal value.
                Return ((lHigh << 32) Or lLow) / 10000.0
            Case &H29 ' TIMEN
                Dim lScale As Integer = oRd.U8()
                Dim l As Integer = oRd.U8()
                If l = 0 Then Return DBNull.Value
                Dim ab As Byte() = oRd.Take(l)
                Dim lTime As Long = 0
                For i As Integer = ab.Length - 1 To 0 Step -1
                    lTime = (lTime << 8) Or ab(i)
                Next
                ' A time parameter becomes text for a moment on 1900-01-01 here, not a time value
                ' as in SQL Server.
                Return New DateTime(1900, 1, 1).AddTicks(CLng(lTime * Math.Pow(10, 7 - lScale))).ToString(ResultSet.gsDateFormat, CultureInfo.InvariantCulture)
            Case &H28, &H2A ' DATEN, DATETIME2N
                Dim lScale As Integer = If(lType = &H2A, oRd.U8(), 0)
                Dim l As Integer = oRd.U8()
                If l = 0 Then Return DBNull.Value
                Dim lTime As Long = 0
                If lType = &H2A Then
                    Dim abTime As Byte() = oRd.Take(l - 3)
                    For i As Integer = abTime.Length - 1 To 0 Step -1
                        lTime = (lTime << 8) Or abTime(i)
                    Next
                End If
                Dim abDate As Byte() = oRd.Take(3)
                Dim lDays As Integer = abDate(0) Or (CInt(abDate(1)) << 8) Or (CInt(abDate(2)) << 16)
                Dim dt As DateTime = New DateTime(1, 1, 1).AddDays(lDays).AddTicks(CLng(lTime * Math.Pow(10, 7 - lScale)))
                ' Datetime2 values keep only milliseconds here, as gsDateFormat has three
                ' fractional digits, while SQL Server keeps up to seven.
                Return dt.ToString(ResultSet.gsDateFormat, CultureInfo.InvariantCulture)
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim lMax As Integer = oRd.U16()
                oRd.Take(5)
                ' Single-byte text is always decoded as code page 1252 here, whatever the client
                ' sent with it, unlike SQL Server.
                Dim oEnc As Encoding = If(lType = &HE7 OrElse lType = &HEF, Encoding.Unicode, Encoding.GetEncoding(1252))
                If lMax = &HFFFF Then
                    Dim abPlp As Byte() = oRd.Plp()
                    If abPlp Is Nothing Then Return DBNull.Value
                    Return oEnc.GetString(abPlp)
                End If
                Dim l As Integer = oRd.U16()
                If l = &HFFFF Then Return DBNull.Value
                Return oEnc.GetString(oRd.Take(l))
            Case &HA5, &HAD ' VARBINARY, BINARY
                Dim lMax As Integer = oRd.U16()
                If lMax = &HFFFF Then
                    Dim abPlp As Byte() = oRd.Plp()
                    If abPlp Is Nothing Then Return DBNull.Value
                    Return abPlp
                End If
                Dim l As Integer = oRd.U16()
                If l = &HFFFF Then Return DBNull.Value
                Return oRd.Take(l)
            Case &H63, &H23, &H22 ' NTEXT, TEXT, IMAGE
                oRd.I32()
                If lType <> &H22 Then oRd.Take(5)
                Dim l As Integer = oRd.I32()
                If l = -1 Then Return DBNull.Value
                Dim ab As Byte() = oRd.Take(l)
                If lType = &H22 Then Return ab
                Return If(lType = &H63, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(ab)
            Case &H24 ' GUID
                oRd.U8()
                Dim l As Integer = oRd.U8()
                If l = 0 Then Return DBNull.Value
                Return New Guid(oRd.Take(l)).ToString().ToUpperInvariant()
            Case Else
                ' Other parameter types, such as datetimeoffset, xml or table-valued parameters,
                ' end the request with error 8016 here, while SQL Server accepts them.
                Throw New NotSupportedException("parameter type 0x" & lType.ToString("x2"))
        End Select
    End Function

    Private Function gabTransaction(ByVal ab As Byte()) As Byte()
        Dim oRd As New TdsReader(ab, BitConverter.ToInt32(ab, 0))
        Dim lRequest As Integer = oRd.U16()
        Dim o As New TdsWriter()
        Try
            Select Case lRequest
                Case 5 ' begin
                    ' The isolation level and name sent with the begin request are ignored here,
                    ' unlike SQL Server.
                    BeginTran()
                    o.EnvChangeBytes(8, BitConverter.GetBytes(mlTranId), New Byte() {})
                Case 7, 8 ' commit, rollback
                    Dim abOld As Byte() = BitConverter.GetBytes(mlTranId)
                    ' The transaction name is read and dropped, so a rollback always ends the
                    ' whole transaction rather than returning to a savepoint as SQL Server does.
                    oRd.BVarchar()
                    Dim lFlags As Integer = If(oRd.AtEnd, 0, oRd.U8())
                    If lRequest = 7 Then CommitTran() Else RollbackTran()
                    o.EnvChangeBytes(If(lRequest = 7, 9, 10), New Byte() {}, abOld)
                    If (lFlags And 1) <> 0 Then
                        BeginTran()
                        o.EnvChangeBytes(8, BitConverter.GetBytes(mlTranId), New Byte() {})
                    End If
                ' These requests are answered without doing anything, while SQL Server sets the
                ' savepoint.
                Case Else ' save point and others
            End Select
            o.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            WriteError(o, ex)
            o.Done(&HFD, 2, 0, 0)
        End Try
        Return o.Finish()
    End Function

    Private Sub BeginTran()
        If mlTranCount = 0 Then
            CheckGenerations()
            ' SQLite attaches no database inside a transaction: the others are attached now for db..table
            For Each sName In moServer.gcDatabaseNames()
                If mcAttached.Count >= 8 Then Exit For
                If Not String.Equals(sName, msDatabase, StringComparison.OrdinalIgnoreCase) Then Attach(sName)
            Next
            ' deferred: a connection outside the transaction may still write until this one does
            Exec("BEGIN")
            mlTranCounter += 1
            mlTranId = (CLng(mlSpid) << 32) Or mlTranCounter
        End If
        mlTranCount += 1
    End Sub

    Private Sub CommitTran()
        If mlTranCount = 0 Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        mlTranCount -= 1
        If mlTranCount = 0 Then EndTran("COMMIT")
    End Sub

    Private Sub RollbackTran()
        If mlTranCount = 0 Then Throw New SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        mlTranCount = 0
        EndTran("ROLLBACK")
    End Sub

    Private Sub EndTran(ByVal sSql As String)
        Try
            Exec(sSql)
        Catch ex As SqliteException
            ' SQLite may already have ended the transaction after an error
            If ex.Message.IndexOf("no transaction is active", StringComparison.OrdinalIgnoreCase) < 0 Then Throw
        End Try
    End Sub

    ' --- executing -----------------------------------------------------------------------------

    ' Runs the statements of a batch; the first error ends the batch.
    Private Sub Execute(ByVal o As TdsWriter, ByVal sSql As String, ByVal cParams As Dictionary(Of String, Object), ByVal bInProc As Boolean)
        Dim lDone As Integer = If(bInProc, &HFF, &HFD)
        Dim cStatements As List(Of Statement)
        Try
            CheckGenerations()
            cStatements = Translator.gcTranslate(sSql, msDatabase)
        Catch ex As Exception
            WriteError(o, ex)
            o.Done(lDone, 2, 0, 0)
            Return
        End Try
        Dim bAny As Boolean = False
        For Each oStmt In cStatements
            Try
                ExecuteStatement(o, oStmt, cParams, lDone)
                bAny = True
            Catch ex As Exception
                ' a syntax error shows the translated statement (the translation may be at fault)
                If TypeOf ex Is SqliteException AndAlso ex.Message.Contains("syntax error") Then ex = New SqlError(102, "Incorrect syntax: " & ex.Message.Replace(vbLf, " ") & " [SQLite: " & oStmt.msSql & "]")
                WriteError(o, ex)
                ' The first failing statement ends the batch here, while SQL Server goes on with
                ' the next statement after statement-level errors such as a duplicate key.
                o.Done(lDone, 2, 0, 0)
                Return
            End Try
        Next
        If Not bAny Then o.Done(lDone, 0, 0, 0)
    End Sub

    Private Sub WriteError(ByVal o As TdsWriter, ByVal ex As Exception)
        Dim oErr As SqlError = TryCast(ex, SqlError)
        If oErr IsNot Nothing Then
            o.Message(True, oErr.Number, oErr.Message, 16)
            Return
        End If
        Dim sMsg As String = ex.Message
        Dim lNumber As Integer = 50000
        If TypeOf ex Is SqliteException Then
            sMsg = sMsg.Replace(Environment.NewLine, " ").Replace(vbLf, " ")
            If sMsg.Contains("no such table") Then
                lNumber = 208 : sMsg = "Invalid object name '" & sMsg.Substring(sMsg.IndexOf("no such table") + 14).Trim(" "c, ":"c).Replace("main.", "") & "'."
            ElseIf sMsg.Contains("no such column") Then
                lNumber = 207 : sMsg = "Invalid column name '" & sMsg.Substring(sMsg.IndexOf("no such column") + 15).Trim(" "c, ":"c) & "'."
            ElseIf sMsg.Contains("syntax error") Then
                lNumber = 102 : sMsg = "Incorrect syntax: " & sMsg
            ElseIf sMsg.Contains("UNIQUE constraint") Then
                lNumber = 2627 : sMsg = "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key: " & sMsg
            ElseIf sMsg.Contains("NOT NULL constraint") Then
                lNumber = 515 : sMsg = "Cannot insert the value NULL into column: " & sMsg
            ElseIf sMsg.Contains("already exists") Then
                lNumber = 2714 : sMsg = "There is already an object of that name in the database: " & sMsg
            End If
        End If
        o.Message(True, lNumber, sMsg, 16)
    End Sub

    ' SQLSTANDIN_TRACE=1 in the environment prints every translated statement to stderr
    Private Shared ReadOnly gbTrace As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") = "1"

    Private Sub ExecuteStatement(ByVal o As TdsWriter, ByVal oStmt As Statement, ByVal cParams As Dictionary(Of String, Object), ByVal lDone As Integer)
        If gbTrace Then Console.Error.WriteLine("[" & mlSpid & " " & msDatabase & "] " & oStmt.msKind & ": " & oStmt.msSql)
        Select Case oStmt.msKind
            Case "SQL"
                For Each sDb In oStmt.mcDatabases
                    Attach(sDb)
                Next
                If oStmt.mbSysDatabases Then FillSysDatabases()
                For Each sDb In oStmt.mcCatalogs
                    FillCatalog(sDb)
                Next
                If mbFmtOnly AndAlso oStmt.mlCurCmd <> &HC1 Then o.Done(lDone, 0, 0, 0) : Return
                Using oCmd = moDb.CreateCommand()
                    oCmd.CommandText = oStmt.msSql
                    oCmd.CommandTimeout = 20
                    If cParams IsNot Nothing Then
                        For Each sName In oStmt.mcVariables
                            If cParams.ContainsKey(sName) Then
                                oCmd.Parameters.AddWithValue("@" & sName, cParams(sName))
                            Else
                                Throw New SqlError(137, "Must declare the scalar variable ""@" & sName & """.")
                            End If
                        Next
                    ElseIf oStmt.mcVariables.Count > 0 Then
                        Throw New SqlError(137, "Must declare the scalar variable ""@" & oStmt.mcVariables(0) & """.")
                    End If
                    Using oReader = oCmd.ExecuteReader()
                        If oReader.FieldCount > 0 Then
                            Dim oResult As ResultSet = ResultSet.goRead(oReader, mbFmtOnly, oStmt.mcTypeHints)
                            oResult.WriteMetadata(o)
                            oResult.WriteRows(o)
                            o.Done(lDone, If(mbFmtOnly, 0, &H10), &HC1, oResult.mcRows.Count)
                        Else
                            Dim lRows As Integer = oReader.RecordsAffected
                            If oStmt.mlCurCmd >= &HC3 AndAlso oStmt.mlCurCmd <= &HC5 AndAlso Not mbNoCount Then
                                o.Done(lDone, &H10, oStmt.mlCurCmd, Math.Max(lRows, 0))
                            Else
                                o.Done(lDone, 0, oStmt.mlCurCmd, 0)
                            End If
                        End If
                    End Using
                End Using
            Case "NOOP"
                o.Done(lDone, 0, 0, 0)
            Case "NOCOUNT"
                mbNoCount = oStmt.mbFlag : o.Done(lDone, 0, 0, 0)
            Case "FMTONLY"
                mbFmtOnly = oStmt.mbFlag : o.Done(lDone, 0, 0, 0)
            Case "BEGINTRAN"
                BeginTran() : o.Done(lDone, 0, 0, 0)
            Case "COMMIT"
                CommitTran() : o.Done(lDone, 0, 0, 0)
            Case "ROLLBACK"
                RollbackTran() : o.Done(lDone, 0, 0, 0)
            Case "USE"
                ' SQL Server allows USE inside a transaction; here it is refused, since switching
                ' closes the SQLite connection that holds the transaction.
                If mlTranCount > 0 Then Throw New SqlError(226, "USE statement not allowed within a transaction.")
                Dim sOld As String = msDatabase
                OpenDatabase(oStmt.msArg)
                o.EnvChange(1, msDatabase, sOld)
                o.Message(False, 5701, "Changed database context to '" & msDatabase & "'.", 0)
                o.Done(lDone, 0, 0, 0)
            Case "CREATEDB"
                ' CREATE DATABASE is also accepted inside a transaction here, while SQL Server
                ' refuses it there.
                If Not moServer.gbCreateDatabaseFile(oStmt.msArg) Then
                    Throw New SqlError(1801, "Database '" & oStmt.msArg & "' already exists. Choose a different database name.")
                End If
                o.Done(lDone, 0, 0, 0)
            Case Else
                DatabaseAdmin(o, oStmt, lDone)
        End Select
    End Sub

    ' DROP / BACKUP / RESTORE DATABASE, RESTORE FILELISTONLY: file operations on the data folder.
    Private Sub DatabaseAdmin(ByVal o As TdsWriter, ByVal oStmt As Statement, ByVal lDone As Integer)
        Dim sName As String = oStmt.msArg
        Dim sPath As String = oStmt.msArg2
        Select Case oStmt.msKind
            Case "DROPDB"
                Dim sFile As String = moServer.gsFindDatabaseFile(sName)
                If sFile = "" OrElse String.Equals(sName, "master", StringComparison.OrdinalIgnoreCase) Then
                    Throw New SqlError(3701, "Cannot drop the database '" & sName & "', because it does not exist or you do not have permission.")
                End If
                ' Only this session's own database is checked; another session using it does not
                ' stop the drop here, unlike SQL Server.
                If String.Equals(sName, msDatabase, StringComparison.OrdinalIgnoreCase) Then
                    Throw New SqlError(3702, "Cannot drop database """ & sName & """ because it is currently in use.")
                End If
                Detach(sName)
                DeleteDatabaseFiles(sFile)
                moServer.BumpGeneration(sName)
            Case "BACKUP"
                Dim sFile As String = moServer.gsFindDatabaseFile(sName)
                If sFile = "" Then Throw New SqlError(911, "Database '" & sName & "' does not exist. Make sure that the name is entered correctly.")
                ' An existing backup file is replaced here, while SQL Server by default appends
                ' the new backup to it.
                If File.Exists(sPath) Then File.Delete(sPath)
                Using oConn As New SqliteConnection("Data Source=" & sFile & ";FailIfMissing=True")
                    oConn.Open()
                    Using oCmd = oConn.CreateCommand()
                        oCmd.CommandText = "PRAGMA busy_timeout=10000; VACUUM INTO @path"
                        oCmd.Parameters.AddWithValue("@path", sPath)
                        oCmd.ExecuteNonQuery()
                    End Using
                End Using
                ' the backup remembers the database's name for RESTORE FILELISTONLY
                Using oConn As New SqliteConnection("Data Source=" & sPath & ";FailIfMissing=True")
                    oConn.Open()
                    Using oCmd = oConn.CreateCommand()
                        oCmd.CommandText = "CREATE TABLE " & gsBackupTable & " (DatabaseName nvarchar(128)); INSERT INTO " & gsBackupTable & " VALUES (@name)"
                        oCmd.Parameters.AddWithValue("@name", Path.GetFileNameWithoutExtension(sFile))
                        oCmd.ExecuteNonQuery()
                    End Using
                End Using
            Case "RESTORE"
                If Not File.Exists(sPath) Then Throw New SqlError(3201, "Cannot open backup device '" & sPath & "'. Operating system error 2(The system cannot find the file specified.).")
                ' Only this session is checked; other sessions using the database do not block the
                ' restore here, unlike SQL Server's need for exclusive access.
                If String.Equals(sName, msDatabase, StringComparison.OrdinalIgnoreCase) Then
                    Throw New SqlError(3101, "Exclusive access could not be obtained because the database is in use.")
                End If
                Detach(sName)
                Dim sFile As String = moServer.gsDatabaseFilePath(sName)
                DeleteDatabaseFiles(sFile)
                File.Copy(sPath, sFile)
                Using oConn As New SqliteConnection("Data Source=" & sFile & ";FailIfMissing=True")
                    oConn.Open()
                    Using oCmd = oConn.CreateCommand()
                        oCmd.CommandText = "DROP TABLE IF EXISTS " & gsBackupTable & "; PRAGMA journal_mode=WAL"
                        oCmd.ExecuteNonQuery()
                    End Using
                End Using
                moServer.BumpGeneration(sName)
            Case "RESTOREFILELISTONLY"
                If Not File.Exists(sPath) Then Throw New SqlError(3201, "Cannot open backup device '" & sPath & "'. Operating system error 2(The system cannot find the file specified.).")
                Dim sLogical As String = Path.GetFileNameWithoutExtension(sPath)
                Using oConn As New SqliteConnection("Data Source=" & sPath & ";FailIfMissing=True;Read Only=True")
                    oConn.Open()
                    Using oCmd = oConn.CreateCommand()
                        oCmd.CommandText = "SELECT DatabaseName FROM " & gsBackupTable
                        Try
                            sLogical = CStr(oCmd.ExecuteScalar())
                        Catch
                        End Try
                    End Using
                End Using
                Dim lSize As Long = New FileInfo(sPath).Length
                Dim oResult As New ResultSet()
                ' Only seven of SQL Server's RESTORE FILELISTONLY columns are sent, and the log
                ' row always has size 0.
                oResult.AddColumn("LogicalName", "nvarchar") : oResult.AddColumn("PhysicalName", "nvarchar") : oResult.AddColumn("Type", "nvarchar")
                oResult.AddColumn("FileGroupName", "nvarchar") : oResult.AddColumn("Size", "bigint") : oResult.AddColumn("MaxSize", "bigint") : oResult.AddColumn("FileId", "bigint")
                oResult.mcRows.Add(New Object() {sLogical, moServer.gsDatabaseFilePath(sLogical), "D", "PRIMARY", lSize, -1L, 1L})
                oResult.mcRows.Add(New Object() {sLogical & "_log", Path.ChangeExtension(moServer.gsDatabaseFilePath(sLogical), ".ldf"), "L", DBNull.Value, 0L, -1L, 2L})
                oResult.WriteMetadata(o)
                oResult.WriteRows(o)
                o.Done(lDone, &H10, &HC1, 2)
                Return
            Case Else
                Throw New SqlError(40000, "Statement not supported by the SQL Server stand-in: " & oStmt.msKind)
        End Select
        o.Done(lDone, 0, 0, 0)
    End Sub

    Private Const gsBackupTable As String = "sqlstandin_backup"

    Private Shared Sub DeleteDatabaseFiles(ByVal sFile As String)
        For Each sSuffix In {"", "-wal", "-shm", "-journal"}
            If File.Exists(sFile & sSuffix) Then File.Delete(sFile & sSuffix)
        Next
    End Sub

    ' The catalog of a database as temporary tables: sysobjects, sysreferences, syscolumns and
    ' INFORMATION_SCHEMA TABLES, COLUMNS, TABLE_CONSTRAINTS, KEY_COLUMN_USAGE (primary keys).
    Private Sub FillCatalog(ByVal sDb As String)
        Dim sFile As String = moServer.gsFindDatabaseFile(sDb)
        If sFile = "" Then Throw New SqlError(911, "Database '" & sDb & "' does not exist. Make sure that the name is entered correctly.")
        sDb = Path.GetFileNameWithoutExtension(sFile)
        Dim cObjects, cRefs, cColumns, cTables, cIsColumns, cConstraints, cKeys As New List(Of Object())
        Dim cIds As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Using oConn As New SqliteConnection("Data Source=" & sFile & ";FailIfMissing=True;Read Only=True")
            oConn.Open()
            Dim cNames As New List(Of String())
            Using oCmd = oConn.CreateCommand()
                oCmd.CommandText = "SELECT name, type FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%' ORDER BY name"
                Using oReader = oCmd.ExecuteReader()
                    While oReader.Read()
                        cNames.Add(New String() {oReader.GetString(0), oReader.GetString(1)})
                        ' Object ids are numbered from 1000 in name order, so they shift when a
                        ' table is added, unlike SQL Server's fixed object ids.
                        cIds(oReader.GetString(0)) = 1000 + cIds.Count
                    End While
                End Using
            End Using
            For Each asObj In cNames
                Dim sName As String = asObj(0)
                Dim bTable As Boolean = asObj(1) = "table"
                cObjects.Add(New Object() {sName, cIds(sName), If(bTable, "U", "V"), If(bTable, "U", "V"), 1, 0, "2000-01-01 00:00:00.000"})
                cTables.Add(New Object() {sDb, "dbo", sName, If(bTable, "BASE TABLE", "VIEW")})
                Dim sQuoted As String = """" & sName.Replace("""", """""") & """"
                Dim cPk As New SortedDictionary(Of Integer, String)
                Using oCmd = oConn.CreateCommand()
                    oCmd.CommandText = "PRAGMA table_info(" & sQuoted & ")"
                    Using oReader = oCmd.ExecuteReader()
                        While oReader.Read()
                            Dim lOrdinal As Integer = CInt(oReader.GetValue(0)) + 1
                            Dim sColumn As String = oReader.GetValue(1).ToString()
                            Dim sType As String = oReader.GetValue(2).ToString().ToLowerInvariant()
                            Dim lLength As Object = DBNull.Value
                            Dim lParen As Integer = sType.IndexOf("("c)
                            If lParen > 0 Then
                                Dim lValue As Integer
                                If Integer.TryParse(sType.Substring(lParen + 1).Split(","c, ")"c)(0), lValue) AndAlso sType.Contains("char") Then lLength = lValue
                                sType = sType.Substring(0, lParen)
                            End If
                            If sType.EndsWith(" text") Then sType = sType.Substring(0, sType.Length - 5)
                            Dim bNullable As Boolean = CLng(oReader.GetValue(3)) = 0
                            ' syscolumns.length is the declared character count for character
                            ' types and 0 for all others here, while SQL Server gives bytes, so
                            ' nvarchar(50) is 100 and int is 4.
                            cColumns.Add(New Object() {sColumn, cIds(sName), lOrdinal, If(lLength Is DBNull.Value, 0, lLength), If(bNullable, 1, 0)})
                            ' COLUMN_DEFAULT is SQLite's default text as declared, whereas SQL
                            ' Server stores defaults in parentheses such as ((0)).
                            cIsColumns.Add(New Object() {sDb, "dbo", sName, sColumn, lOrdinal, oReader.GetValue(4), If(bNullable, "YES", "NO"), sType.Trim(), lLength})
                            Dim lPk As Integer = CInt(oReader.GetValue(5))
                            If lPk > 0 Then cPk(lPk) = sColumn
                        End While
                    End Using
                End Using
                If cPk.Count > 0 Then
                    ' Only primary keys are listed, named PK_ plus the table, while SQL Server
                    ' also lists foreign key, unique and check constraints under their own names.
                    cConstraints.Add(New Object() {sDb, "dbo", "PK_" & sName, sDb, "dbo", sName, "PRIMARY KEY"})
                    Dim lKey As Integer = 0
                    For Each sKey In cPk.Values
                        lKey += 1
                        cKeys.Add(New Object() {sDb, "dbo", "PK_" & sName, sDb, "dbo", sName, sKey, lKey})
                    Next
                End If
                If Not bTable Then Continue For
                Using oCmd = oConn.CreateCommand()
                    oCmd.CommandText = "PRAGMA foreign_key_list(" & sQuoted & ")"
                    Using oReader = oCmd.ExecuteReader()
                        While oReader.Read()
                            If cIds.ContainsKey(oReader.GetString(2)) Then cRefs.Add(New Object() {0, cIds(sName), cIds(oReader.GetString(2))})
                        End While
                    End Using
                End Using
            Next
        End Using
        Const sText As String = "nvarchar(128) COLLATE NOCASE"
        FillTemp("sysobjects", sDb, "name " & sText & ", id int, xtype " & sText & ", type " & sText & ", uid int, parent_obj int, crdate DATETIME TEXT", cObjects)
        FillTemp("sysreferences", sDb, "constid int, fkeyid int, rkeyid int", cRefs)
        FillTemp("syscolumns", sDb, "name " & sText & ", id int, colid int, length int, isnullable int", cColumns)
        FillTemp("is_tables", sDb, "TABLE_CATALOG " & sText & ", TABLE_SCHEMA " & sText & ", TABLE_NAME " & sText & ", TABLE_TYPE " & sText, cTables)
        FillTemp("is_columns", sDb, "TABLE_CATALOG " & sText & ", TABLE_SCHEMA " & sText & ", TABLE_NAME " & sText & ", COLUMN_NAME " & sText & ", ORDINAL_POSITION int, COLUMN_DEFAULT " & sText & ", IS_NULLABLE " & sText & ", DATA_TYPE " & sText & ", CHARACTER_MAXIMUM_LENGTH int", cIsColumns)
        FillTemp("is_table_constraints", sDb, "CONSTRAINT_CATALOG " & sText & ", CONSTRAINT_SCHEMA " & sText & ", CONSTRAINT_NAME " & sText & ", TABLE_CATALOG " & sText & ", TABLE_SCHEMA " & sText & ", TABLE_NAME " & sText & ", CONSTRAINT_TYPE " & sText, cConstraints)
        FillTemp("is_key_column_usage", sDb, "CONSTRAINT_CATALOG " & sText & ", CONSTRAINT_SCHEMA " & sText & ", CONSTRAINT_NAME " & sText & ", TABLE_CATALOG " & sText & ", TABLE_SCHEMA " & sText & ", TABLE_NAME " & sText & ", COLUMN_NAME " & sText & ", ORDINAL_POSITION int", cKeys)
    End Sub

    Private Sub FillTemp(ByVal sCatalog As String, ByVal sDb As String, ByVal sColumns As String, ByVal cRows As List(Of Object()))
        Dim sTable As String = "temp.""" & sCatalog & "__" & sDb.ToLowerInvariant() & """"
        Exec("CREATE TABLE IF NOT EXISTS " & sTable & " (" & sColumns & "); DELETE FROM " & sTable)
        For Each ao In cRows
            Using oCmd = moDb.CreateCommand()
                Dim asNames As New List(Of String)
                For i As Integer = 0 To ao.Length - 1
                    asNames.Add("@v" & i)
                    oCmd.Parameters.AddWithValue("@v" & i, ao(i))
                Next
                oCmd.CommandText = "INSERT INTO " & sTable & " VALUES (" & String.Join(", ", asNames) & ")"
                oCmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ' master..sysdatabases: the database files of the data folder, as a temporary table
    Private Sub FillSysDatabases()
        ' Only the data folder's database files are listed, so tempdb, model and msdb appear only
        ' if their files are there.
        Exec("CREATE TEMP TABLE IF NOT EXISTS sysdatabases (name nvarchar(128) COLLATE NOCASE, dbid int, filename nvarchar(260) COLLATE NOCASE, crdate DATETIME TEXT, cmptlevel int, status int, version int)")
        Exec("DELETE FROM temp.sysdatabases")
        Dim lId As Integer = 0
        For Each sName In moServer.gcDatabaseNames()
            lId += 1
            Using oCmd = moDb.CreateCommand()
                oCmd.CommandText = "INSERT INTO temp.sysdatabases VALUES (@name, @id, @file, @date, 120, 0, 782)"
                Dim sFile As String = moServer.gsDatabaseFilePath(sName)
                oCmd.Parameters.AddWithValue("@name", sName)
                ' master gets dbid 1 and each other database its place in name order plus 4, e.g.
                ' a, master, z give 5, 1 and 7, so ids shift when a database is added, unlike SQL
                ' Server's fixed dbids.
                oCmd.Parameters.AddWithValue("@id", If(String.Equals(sName, "master", StringComparison.OrdinalIgnoreCase), 1, lId + 4))
                oCmd.Parameters.AddWithValue("@file", sFile)
                oCmd.Parameters.AddWithValue("@date", File.GetCreationTime(sFile).ToString(ResultSet.gsDateFormat, CultureInfo.InvariantCulture))
                oCmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

End Class

' An error with SQL Server's number and text.
Friend Class SqlError
    Inherits Exception

    Public Number As Integer

    Public Sub New(ByVal lNumber As Integer, ByVal sMessage As String)
        MyBase.New(sMessage)
        Number = lNumber
    End Sub

End Class
