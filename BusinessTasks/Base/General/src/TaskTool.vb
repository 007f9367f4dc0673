' Counts the open tasks visible to the current user that were created since that user's last
' recorded access, and offers the result as a flag or a number. The last access date is read from
' server table data, while the count runs against client table data. TaskUsers keeps an ordered
' list of TaskUser objects in a collection that is created on first add or enumeration. TaskUser
' hands out a DynamicObject that is likewise created on first access.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Public Class TaskTools
#Region "New Tasks"
	Public Shared Function gbNewTasksAvail(oClientInfo As ClientInfo) As Boolean
		'-------------------------------------------------------------------------------------------------------------
		'Purp.: Returns True if Tasks added from last login
		'-------------------------------------------------------------------------------------------------------------
		Dim dtCreationDate As Date

		dtCreationDate = mdtGetLastLogin(oClientInfo)
		' True as soon as one matching task exists, so any nonzero count counts as new.
		Return mlTaskCount(oClientInfo, dtCreationDate) > 0
	End Function

	Public Shared Function glNewTasksAvail(oClientInfo As ClientInfo) As Integer
		Dim lRes As Integer
		Dim dtCreationDate As Date

		dtCreationDate = mdtGetLastLogin(oClientInfo)
		lRes = mlTaskCount(oClientInfo, dtCreationDate)
		Return lRes
	End Function

	''' <summary>
	''' Prefers the latest LastAccess in tsClients for rows keyed by UserInitials. Only when no such
	''' row exists does it fall back to tsClientHistory, matched by UserName and the current
	''' database. Both filters use the same current-user string.
	''' </summary>
	Private Shared Function mdtGetLastLogin(oClientInfo As ClientInfo) As Date
		Dim dtRes As Date
		Dim sClause As String

		sClause = "UserInitials=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
		If DataMethods.gbDBExists(oClientInfo, "LastAccess", "tsClients", sClause, wfEnumDataSources.wfServerTableData) Then
			dtRes = DataMethods.gdtGetDBValue(oClientInfo, "MAX(LastAccess)", "tsClients", sClause, Nothing, wfEnumDataSources.wfServerTableData)
		Else
			sClause = "UserName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
			sClause = DataTools.gsClauseAnd(sClause, "DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)))
			dtRes = DataMethods.gdtGetDBValue(oClientInfo, "MAX(LastAccess)", "tsClientHistory", sClause, Nothing, wfEnumDataSources.wfServerTableData)
		End If

		Return dtRes
	End Function

	''' <summary>
	''' A task counts when the user owns it, or when it has TaskState 2 and the user has a
	''' tsTaskUsers row with CommitState 2. It must also be undone and created at or after
	''' dtCreationDate.
	''' </summary>
	Private Shared Function mlTaskCount(oClientInfo As ClientInfo, dtCreationDate As Date) As Integer
		Dim sClause As String
		Dim lRes As Integer
		' The outer parentheses group the OR, so TaskDone=0 limits both the owned and the shared
		' branch.
		sClause = "(UserName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) &
				  " OR (TaskState=2 AND Exists( SELECT UserInitials, CommitState FROM tsTaskUsers t1 WHERE CommitState=2 AND UserInitials=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & " AND tsTasks.TaskID=t1.TaskID)))  AND TaskDone=0"
		sClause = DataTools.gsClauseAnd(sClause, "CreationDate>=" & DataTools.gsDateTime2Sql(dtCreationDate))
		lRes = DataMethods.glGetDBCount(oClientInfo, "tsTasks", sClause, "*", wfEnumDataSources.wfClientTableData)
		Return lRes
	End Function

#End Region

End Class

Public Class TaskUsers
	Implements IEnumerable

	''' <summary>
	''' Nothing until the first bAdd or GetEnumerator, and set back to Nothing by bClear.
	''' </summary>
	Private mcolPositions As dorrador.Sys.Tools.Collection

	Default Public ReadOnly Property oItem(lIndex As Integer) As TaskUser
		Get
			Return mcolPositions.Item(lIndex)
		End Get
	End Property

	''' <summary>
	''' While the collection is Nothing the function falls through, so it returns the Integer
	''' default of 0.
	''' </summary>
	Public Function lCount() As Integer
		If mcolPositions Is Nothing Then
		Else
			Return mcolPositions.Count
		End If
	End Function

	Public Function bAdd(oTaskUser As TaskUser, Optional lPos As Integer = -1) As Boolean
		If mcolPositions Is Nothing Then mcolPositions = New dorrador.Sys.Tools.Collection
		' A negative or out-of-range position appends at the end (-1). For example, with 3 items
		' and lPos 5 the item is appended, while lPos 1 inserts at position 1.
		If lPos < 0 Or lPos > mcolPositions.Count Then
			mcolPositions.Add(oTaskUser, "", -1, -1)
		Else
			mcolPositions.Add(oTaskUser, "", lPos, -1)
		End If
		Return True
	End Function

	Public Function bRemove(lIndex As Integer) As Boolean
		If mcolPositions Is Nothing Then
			'Do Nothing
		Else
			' An index above Count, or a collection that is still Nothing, returns the Boolean
			' default False without removing anything.
			If lIndex > mcolPositions.Count Then
				Exit Function
			Else
				mcolPositions.Remove(lIndex)
				Return True
			End If
		End If
	End Function

	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		' Creating the collection here lets a For Each over an empty TaskUsers run without a
		' Nothing check.
		If mcolPositions Is Nothing Then mcolPositions = New dorrador.Sys.Tools.Collection
		Return Me.mcolPositions.GetEnumerator
	End Function

	''' <summary>
	''' Drops the whole collection, so lCount returns 0 and the next bAdd starts a fresh one.
	''' </summary>
	Public Function bClear() As Boolean
		mcolPositions = Nothing
		Return True
	End Function

End Class

Public Class TaskUser
	Private moDynamic As DynamicObject
	Private msUserInitials As String

	Public ReadOnly Property oMember As DynamicObject
		Get
			' Created lazily, so callers always get the same instance per TaskUser.
			If moDynamic Is Nothing Then moDynamic = New DynamicObject
			Return moDynamic
		End Get
	End Property
End Class
