' Holds Database objects of one database type for an app instance, keyed by name, enumerable and
' indexable by position or key, and supplies the Commands for that type.
Imports dorrador.Sys.Tools

Public Class Databases
    Implements IEnumerable, ICommandInterface
	
	
	Private moAppInstance As AppInstance
	Private moCommands As Commands
	
	'Collection der Datenbanken:
	Private mcolDatabases As Collection
	
	Private mlType As wfEnumAdminDatabaseTypes
	
	''' <summary>
	''' Positions are 1-based as in a VB Collection; a missing index or key yields Nothing because
	''' the error is swallowed.
	''' </summary>
	Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As Database
		Get
			On Error Resume Next
			oItem = mcolDatabases.Item(lIndex)
		End Get
	End Property
	
	Default Public ReadOnly Property oItem(ByVal sIndex As String) As Database
		Get
			On Error Resume Next
			oItem = mcolDatabases.Item(sIndex)
		End Get
	End Property
	
	Public ReadOnly Property lType() As wfEnumAdminDatabaseTypes
		Get
			lType = mlType
		End Get
	End Property
	
	Public Function lCount() As Integer
		If mcolDatabases Is Nothing Then
		Else
			lCount = mcolDatabases.Count
		End If
	End Function
	
	''' <summary>
	''' Creates the collection on first use; a name already present raises an error.
	''' </summary>
	Public Sub Add(ByVal oDatabase As Database, ByVal sName As String)
		If mcolDatabases Is Nothing Then mcolDatabases = New Collection
		mcolDatabases.Add(oDatabase, sName)
	End Sub
	
	
	''' <summary>
	''' Gives an empty enumeration before any Add.
	''' </summary>
	Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
		If mcolDatabases Is Nothing Then mcolDatabases = New Collection
		Return mcolDatabases.GetEnumerator
    End Function

	Public ReadOnly Property oCommands() As Commands Implements ICommandInterface.oCommands
		Get
			' Built lazily from the app instance's AdminInfo for this type, so the app instance
			' must not be Nothing.
			If moCommands Is Nothing Then moCommands = New Commands(moAppInstance.oAdminInfo, wfEnumAdminCommandTypes.wfCommandTypeAppDatabases, lType)
			oCommands = moCommands
		End Get
	End Property
	
	'   Schnittstellen von ICommandInterface
	Public ReadOnly Property oAppInstance() As AppInstance
		Get
			oAppInstance = moAppInstance
		End Get
	End Property
	
	'UPGRADE_NOTE: Das Ereignis Class_Initialize wurde aktualisiert. Wechseln Sie zu "New". Klicken Sie, um weitere Informationen zu erhalten.
	Public Sub New(ByVal oAppInstance As AppInstance, ByVal lType As wfEnumAdminDatabaseTypes)
		MyBase.New()
		moAppInstance = oAppInstance
		mlType = lType
	End Sub

End Class
