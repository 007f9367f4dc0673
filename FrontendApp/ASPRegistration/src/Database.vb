' Represents one SQL Server database, named by server and catalog, and runs text queries on it
' over a SqlConnection that uses the login held by AdminInfo. Callers open the connection with
' bConnect and then run lExecute or rsOpenRecordset, optionally between bBeginTrans and
' bCommitTrans or bRollbackTrans, and finish with bCloseConnection; the query methods never
' connect on their own. Both query methods pass their SQL through msUnicode first. bExists and
' oDocumentsDB look databases up through the Database that AdminInfo.oMasterDB returns for the
' same server.
Option Strict Off
Option Explicit On 


Imports System.Data.SqlClient
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data

Public Class Database
	Implements ICommandInterface
	
	
	Private moAppInstance As AppInstance
	Private moAdminInfo As AdminInfo
	
	Private mbValid As Boolean
	Private mbValidChecked As Boolean
	
	Private msDBName As String
	Private msServer As String
	Private mlDatabaseType As wfEnumAdminDatabaseTypes
	
	Private moDocumentsDB As Database
	Private mbDocumentsDBChecked As Boolean
	
	Private moCommands As Commands
	
	Private mcnn As System.Data.IDbConnection
	''' <summary>
	''' The current transaction, which is handed to every command so queries join it; it is Nothing
	''' when no transaction is open.
	''' </summary>
	Private moTrans As System.Data.IDbTransaction
	
	Friend msKeyName As String
	Friend msDesc As String
	
	Public ReadOnly Property sDBName() As String
		Get
			sDBName = msDBName
		End Get
	End Property
	
	Public ReadOnly Property sServer() As String
		Get
			sServer = msServer
		End Get
	End Property
	
	Public ReadOnly Property lDatabaseType() As wfEnumAdminDatabaseTypes
		Get
			lDatabaseType = mlDatabaseType
		End Get
	End Property
	
	''' <summary>
	''' Looks the name up in sysdatabases with single quotes doubled so the literal stays closed;
	''' stays False when the server connection cannot be opened.
	''' </summary>
	Public ReadOnly Property bExists() As Boolean
		Get
			Dim oServer As Database
			oServer = moAdminInfo.oMasterDB(sServer)
			
			If oServer.bConnect() Then
				Dim rs As Recordset
				
				rs = oServer.rsOpenRecordset("SELECT * FROM sysdatabases WHERE Name='" & Replace(sDBName, "'", "''", False) & "'")
				
				bExists = rs.RecordCount > 0
				
				oServer.bCloseConnection()
			End If
		End Get
	End Property
	
	Public ReadOnly Property bValid() As Boolean
		Get
			
			' Only the first completed attempt connects here, and bConnect caches its outcome. If
			' the name or server is empty, bConnect returns before recording anything, so each
			' read retries and yields False.
			If Not mbValidChecked Then
				bConnect()
				bCloseConnection()
			End If
			bValid = mbValid
			
		End Get
	End Property
	
	Public ReadOnly Property sKeyName() As String
		Get
			sKeyName = msKeyName
		End Get
	End Property
	
	Public ReadOnly Property sDesc() As String
		Get
			sDesc = msDesc
		End Get
	End Property
	
	'Dokumentendatenbank zu dieser Benutzerdatenbank
	Public ReadOnly Property oDocumentsDB() As Database
		Get
			If Not mbDocumentsDBChecked Then
				Dim DBName As String
				' Derives the name from this one, e.g. wfUser_Sales becomes wfUserDocuments_Sales.
				DBName = "wfUserDocuments_" & Replace(sDBName, "wfUser_", "", False)
				If moAppInstance Is Nothing Then
					moDocumentsDB = New Database(moAdminInfo, wfEnumAdminDatabaseTypes.wfDatabaseTypeDocuments, DBName, sServer)
				Else
					moDocumentsDB = New Database(moAppInstance, wfEnumAdminDatabaseTypes.wfDatabaseTypeDocuments, DBName, sServer)
				End If
				' Yields Nothing when the derived database is not on the server.
				If Not moDocumentsDB.bExists Then
					moDocumentsDB = Nothing
				End If
			End If
			oDocumentsDB = moDocumentsDB
		End Get
	End Property
	
	Public ReadOnly Property oCommands() As Commands Implements ICommandInterface.oCommands
		Get
			If moCommands Is Nothing Then moCommands = New Commands(moAdminInfo, wfEnumAdminCommandTypes.wfCommandTypeAppDatabase, mlDatabaseType)
			oCommands = moCommands
		End Get
	End Property
	
	Public ReadOnly Property oAppInstance() As AppInstance
		Get
			oAppInstance = moAppInstance
		End Get
	End Property
	
	Public Function bConnected() As Boolean
		If Not (mcnn Is Nothing) Then
			If mcnn.State = ConnectionState.Open Then
				bConnected = True
			Else
				
			End If
		Else
			
		End If
	End Function
	
	''' <summary>
	''' Reuses an open connection; otherwise needs both name and server, and returns False without
	''' trying if either is empty.
	''' </summary>
	Public Function bConnect() As Boolean
		Dim DBString As String
		
		If bConnected Then
			bConnect = True
		Else
			If msDBName = "" Or msServer = "" Then Exit Function
			DBString = "Data Source=" & msServer & ";" & "Initial Catalog=" & msDBName & ";" & "User ID=" & moAdminInfo.sDBUser & ";" & "Password=" & moAdminInfo.sDBPwd & ";" & "Integrated Security=false"
			Try
				mcnn = New SqlConnection(DBString)
				mcnn.Open()
			Catch 
				' The password is left out of the log text; the failure shows up below as
				' bConnected being False.
				LogSysEvent("Error connecting:" & "Data Source=" & msServer & ";" & "Initial Catalog=" & msDBName & ";" & "User ID=" & moAdminInfo.sDBUser, "dorrador", wfEnumEventLogEntryTypes.wfEventTypeError, 0)
			End Try
			mbValidChecked = True
			mbValid = bConnected
			bConnect = bConnected
		End If
		
	End Function
	
	''' <summary>
	''' If Close throws, returns False and keeps mcnn.
	''' </summary>
	Public Function bCloseConnection() As Boolean
		If Not bConnected Then
			bCloseConnection = True
		Else
			Try
				mcnn.Close()
			Catch 
				bCloseConnection = False
				Exit Function
			End Try
			mcnn = Nothing
			bCloseConnection = True
		End If
		
	End Function
	
	Public Function lExecute(ByVal sQry As String) As Integer
		Dim cmd As System.Data.IDbCommand
		' Needs an open connection from bConnect, since the command is bound to mcnn as it is.
		sQry = msUnicode(sQry)

		cmd = New SqlCommand(sQry, mcnn)
		cmd.CommandTimeout = 10 * 60
		cmd.CommandType = CommandType.Text
		cmd.Transaction = moTrans
		lExecute = cmd.ExecuteNonQuery()
	End Function
	
	Public Function rsOpenRecordset(ByVal sQry As String) As Recordset
		Dim cmd As System.Data.IDbCommand
		Dim rsData As System.Data.IDataReader
		' Queries without ' JOIN ' get a WITH (UPDLOCK) hint before WHERE, so the rows they read
		' stay update-locked until the transaction ends.
		If InStr(1, sQry, " JOIN ", False) = 0 Then sQry = Replace(sQry, " WHERE", " WITH (UPDLOCK) WHERE", True)
		sQry = msUnicode(sQry)

		cmd = New SqlCommand(sQry, mcnn)
		cmd.CommandType = CommandType.Text
		cmd.Transaction = moTrans
		rsData = cmd.ExecuteReader
		rsOpenRecordset = New Recordset(rsData)
	End Function
	
	''' <summary>
	''' Returns False when not connected or when a transaction is already open, because transactions
	''' do not nest.
	''' </summary>
	Public Function bBeginTrans() As Boolean
		If Not bConnected Then
		ElseIf Not (moTrans Is Nothing) Then 
			'Already in transaction:
		Else
			Try 
				moTrans = mcnn.BeginTransaction
			Catch 
				bBeginTrans = False
				Exit Function
			End Try 
			bBeginTrans = True
		End If
	End Function
	
	''' <summary>
	''' moTrans is cleared only after a successful commit; a Commit that throws returns False and
	''' leaves it set.
	''' </summary>
	Public Function bCommitTrans() As Boolean
		If Not bConnected Then
		ElseIf moTrans Is Nothing Then 
		Else
			Try 
				moTrans.Commit()
			Catch 
				bCommitTrans = False
				Exit Function
			End Try 
			moTrans = Nothing
			bCommitTrans = True
		End If
	End Function
	
	Public Function bRollbackTrans() As Boolean
		If Not bConnected Then
		ElseIf moTrans Is Nothing Then 
		Else
			Try 
				moTrans.Rollback()
			Catch 
				bRollbackTrans = False
				Exit Function
			End Try 
			moTrans = Nothing
			bRollbackTrans = True
		End If
	End Function
	
	''' <summary>
	''' Takes AdminInfo from the app instance, which therefore must not be Nothing.
	''' </summary>
	Public Sub New(ByVal oAppInstance As AppInstance, ByVal lDatabaseType As wfEnumAdminDatabaseTypes, ByVal sDBName As String, ByVal sServer As String)
		MyBase.New()
		moAppInstance = oAppInstance
		moAdminInfo = oAppInstance.oAdminInfo
		mlDatabaseType = lDatabaseType
		msDBName = sDBName
		Me.msServer = sServer
	End Sub
	
	'UPGRADE_NOTE: Das Ereignis Class_Initialize wurde aktualisiert. Wechseln Sie zu "New". Klicken Sie, um weitere Informationen zu erhalten.
	Public Sub New(ByVal oAdminInfo As AdminInfo, ByVal lDatabaseType As wfEnumAdminDatabaseTypes, ByVal sDBName As String, ByVal sServer As String)
		MyBase.New()
		moAppInstance = Nothing
		moAdminInfo = oAdminInfo
		mlDatabaseType = lDatabaseType
		msDBName = sDBName
		Me.msServer = sServer
	End Sub
	
	''' <summary>
	''' Puts N before each opening string literal that lacks one, so literals are sent as nvarchar;
	''' a doubled quote inside a string is skipped as escaped. E.g. WHERE a='x' becomes WHERE
	''' a=N'x': the first quote follows '=', so N is inserted and the scan steps past it, and the
	''' quote after x, not followed by another quote, closes the string.
	''' </summary>
	Private Shared Function msUnicode(ByRef sQry As String) As String
		Dim bInString As Boolean
		Dim lPos As Integer
		Dim sFixedQry As String
		
		sFixedQry = sQry
		lPos = InStr(1, sFixedQry, "'", True)
		While lPos <> 0
			If bInString Then
				If Mid(sFixedQry, lPos + 1, 1) <> "'" Then
					bInString = False
				Else
					
					lPos = lPos + 1
				End If
			Else
				If Mid(sFixedQry, lPos - 1, 1) <> "N" Then
					sFixedQry = Left(sFixedQry, lPos - 1) & "N" & Mid(sFixedQry, lPos)
					lPos = lPos + 1
				End If
				bInString = True
			End If
			
			lPos = InStr(lPos + 1, sFixedQry, "'", True)
		End While

		Return sFixedQry
    End Function

End Class
