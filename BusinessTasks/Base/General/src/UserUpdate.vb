' Copies the users and user groups registered for the current database into the tables
' tsDatabaseUsers, tsUserGroups and tsUserGroupMembers, and ensures every copied user belongs to
' the group AL001. OnBefore drives the work in a fixed order. It creates AL001 if needed, copies
' the users, then copies their groups with members and parent groups, and finally adds every
' database user to AL001. Each step is guarded by a general property and is skipped once that
' property holds 2. The users and groups flags are set to 2 only after their copy reports success.
' gbInsertCurrentUser applies the same user and AL001 rules to the current user alone.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main


Public Class UserUpdate
    Implements dorrador.Sys.Main.ISysEvents

    Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents.OnInfo
            
    End Sub

    ''' <summary>
    ''' The AL001 membership insert runs last so that users copied in this same call are included.
    ''' </summary>
    Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents.OnBefore
        Dim lIsUpdated As Integer
        Dim lMainUserGroupIsUpdated As Integer
        Dim sSql As String
        
        ' The flag is read once and reused for both AL001 steps, so the group creation and the
        ' membership fill are either both done or both skipped in one call.
        lMainUserGroupIsUpdated = GeneralProperties.glGetGeneralProperty(oClientInfo, "UpdateMainUserGroup")
        
        If Not lMainUserGroupIsUpdated = 2 Then
            sSql = "UserGroupInitials='AL001'"
            
            If Not DataMethods.gbDBExists(oClientInfo, "UserGroupInitials", "tsUserGroups", sSql) Then
                sSql = "INSERT INTO tsUserGroups(UserGroupInitials,UserGroupDesc) VALUES('AL001','Alle Benutzer')"
                DataMethods2.glDBExecute(oClientInfo,sSql)
            End If
        End If
        
        
        ' Any stored value other than 2, including a missing property, starts the user copy.
        lIsUpdated = GeneralProperties.glGetGeneralProperty(oClientInfo, "UpdateDatabaseUsers")
        If Not lIsUpdated = 2 Then
            'Benutzerdaten übertragen, wenn das noch nicht erfolgt ist
            If Not mbInsertUserData(oClientInfo) Then
                oClientInfo.LogSysEvent("Fehler bei UserUpdate")
                ' Only the message is returned; bCancel is left unchanged, so a failed copy does
                ' not cancel the event and is retried on the next call because the flag stays
                ' unset.
                sMsg = Dictionary.gsTranslate(oClientInfo, "Es ist ein Fehler beim Übernehmen der Benutzerdaten aufgetreten")
            Else
                'Statusvariable setzen, dass Benutzerdaten schon übertragen sind
                GeneralProperties.gbSetGeneralProperty(oClientInfo, "UpdateDatabaseUsers", "2")
            End If
        End If
        
        ' Runs after the user copy, whose rows the AL001 step below depends on.
        lIsUpdated = GeneralProperties.glGetGeneralProperty(oClientInfo, "UpdateDatabaseUserGroups")
        
        If Not lIsUpdated = 2 Then
            'Benutzergruppendaten übertragen, wenn das noch nicht erfolgt ist
            If Not mbInsertUserGroupData(oClientInfo) Then
                oClientInfo.LogSysEvent("Fehler bei UserGroupUpdate")
                sMsg = Dictionary.gsTranslate(oClientInfo, "Es ist ein Fehler beim Übernehmen der Benutzergruppendaten aufgetreten")
            Else
                'Statusvariable setzen, dass Benutzergruppendaten schon übertragen sind
                GeneralProperties.gbSetGeneralProperty(oClientInfo, "UpdateDatabaseUserGroups", "2")
            End If
        End If
        
        'Benutzer sicherstellen, dass es zumindest eine Hauptbenutzergruppe gibt
        If Not lMainUserGroupIsUpdated = 2 Then
            ' The NOT EXISTS clause skips users who already have a type 0 row in AL001, so
            ' repeating this statement adds no duplicates.
            sSql = "INSERT INTO tsUserGroupMembers(UserGroup,MemberName,MemberType ) " & _
                   "SELECT 'AL001',UserInitials, 0 as MemberType FROM tsDatabaseUsers " & _
                   " WHERE NOT EXISTS " & _
                   " (SELECT * FROM tsUserGroupMembers  " & _
                   " WHERE tsUserGroupMembers.MemberName=tsDatabaseUsers.UserInitials " & _
                   "   AND UserGroup='AL001' AND MemberType=0) "
            DataMethods2.glDBExecute(oClientInfo, sSql)
            ' This is set without checking the insert result, unlike the two flags above.
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "UpdateMainUserGroup", "2")
        End If
        
    End Sub

    Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents.OnAfter
           
    End Sub


    ''' <summary>
    ''' Existing users are updated and missing ones are inserted, so repeated runs refresh names
    ''' instead of duplicating rows.
    ''' </summary>
    Private Function mbInsertUserData(ByVal oClientInfo As ClientInfo) As Boolean
        Dim ors As Recordset
        Dim sViews As String
        Dim sDatabase As String
        Dim sUserName As String
        Dim sSql As String
    
        sViews = " tsUserDatabases UD INNER JOIN  tsUsers U ON UD.UserID = U.UserInitials "
        sDatabase = oClientInfo.oClientProperties.sCurrentDatabase
        ' Selects the users linked to the current database name through tsUserDatabases.
        ors = DataMethods.grsGetDBRecordset(oClientInfo, "U.UserInitials, U.UserDesc, U.UserName", sViews, "UD.DatabaseName=" & DataTools.gsStr2Sql(sDatabase), "", "")
            
        ors.MoveFirst()
        While Not ors.EOF
            sUserName = ors.Item("UserDesc").sValue
            ' Falls back to UserName when the description is empty, for example UserDesc "" and
            ' UserName "mk" store "mk".
            If sUserName = "" Then
                sUserName = ors.Item("UserName").sValue
            End If
            
            ' For a user already present, only UserName is rewritten and UserType is kept.
            If DataMethods.gbDBExists(oClientInfo, "UserInitials", "tsDatabaseUsers", "UserInitials=" & DataTools.gsStr2Sql(ors.Item("UserInitials").sValue)) Then
                sSql = "UserName=" & DataTools.gsStr2Sql(sUserName)
                DataMethods2.glDBUpdate(oClientInfo, "tsDatabaseUsers", sSql, "UserInitials=" & DataTools.gsStr2Sql(ors.Item("UserInitials").sValue))
            Else
                ' New users get UserType 0.
                sSql = "INSERT INTO tsDatabaseUsers(UserInitials,UserName,UserType) VALUES(" & DataTools.gsStr2Sql(ors.Item("UserInitials").sValue) & "," & DataTools.gsStr2Sql(sUserName) & ",0)"
                ' A failed insert is swallowed so that the remaining users are still processed.
                Try
                    DataMethods2.glDBExecute(oClientInfo,sSql)
                Catch ex As Exception
                End Try
            End If
            ors.MoveNext()
        End While
        Return True
    End Function
    
    ''' <summary>
    ''' Each type 0 membership of a user of the current database yields a row. A group with three
    ''' such members is therefore handed to mbInsertSingleUserGroup three times, and the existence
    ''' checks there make the repeats add nothing.
    ''' </summary>
    Private Function mbInsertUserGroupData(ByVal oClientInfo As ClientInfo) As Boolean
        Dim ols As Recordset
        Dim sViews As String
        Dim sCrit As String
    
        sViews = " tsUserDatabases ud INNER JOIN  tsUserGroupMembers ugm ON ud.UserID = ugm.Membername AND ugm.MemberType=0 "
        sCrit = " ud.DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase)
        ols = DataMethods.grsGetDBRecordset(oClientInfo, "ugm.UserGroup", sViews, sCrit, "", "")
            
        While Not ols.EOF
            mbInsertSingleUserGroup(oClientInfo, ols.Item(0).sValue)
            ols.MoveNext()
        End While
        Return True
    End Function
    
    ''' <summary>
    ''' For one group, this ensures the group row, copies its type 0 members that belong to the
    ''' current database, then walks the groups listing it as a type -1 member and copies those and
    ''' their links.
    ''' </summary>
    Private Function mbInsertSingleUserGroup(ByVal oClientInfo As ClientInfo, ByVal sUserGroup As String) As Boolean
        Dim ors As Recordset
        Dim sUserGroupDesc As String
        Dim sCrit As String
        Dim sSql As String
        Dim sViews As String
        
        ' The lookup runs in the current data source first; only when the group is missing there
        ' is its description read from the system data source.
        sCrit = "UserGroupInitials=" & DataTools.gsStr2Sql(sUserGroup)


        'Benutzergruppen füllen
    
        If Not DataMethods.gbDBExists(oClientInfo, "UserGroupInitials", "tsUserGroups", sCrit) Then
            'Beschreibung aus vorhandenen Daten holen
            sUserGroupDesc = DataMethods.gsGetDBValue(oClientInfo, "UserGroupDesc", "tsUserGroups", sCrit, "", wfEnumDataSources.wfDataSourceSystem)
            'einfügen
            sSql = "INSERT INTO tsUserGroups(UserGroupInitials,UserGroupDesc) " & _
                " VALUES (" & DataTools.gsStr2Sql(sUserGroup) & "," & DataTools.gsStr2Sql(sUserGroupDesc) & ")"
            ' As in the user copy, an insert error is ignored and processing continues.
            Try
                DataMethods2.glDBExecute(oClientInfo,sSql)
            Catch ex As Exception
            End Try
        End If
    
    
        'Benutzergruppenmitglieder
        sViews = " tsUserDatabases ud INNER JOIN  tsUserGroupMembers ugm ON ud.UserID = ugm.Membername AND ugm.MemberType=0 "
        ' Restricts members to users of the current database, so members of other databases are
        ' not copied.
        sCrit = "ugm.MemberType=0 AND ugm.UserGroup=" & DataTools.gsStr2Sql(sUserGroup) & " AND ud.DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase)
        ors = DataMethods.grsGetDBRecordset(oClientInfo, "MemberName", sViews, sCrit, "", "")
    
        While Not ors.EOF
            'Benutzer übernommen?
            sCrit = "MemberName=" & DataTools.gsStr2Sql(ors.Item(0).sValue) & " AND MemberType=0 AND UserGroup=" & DataTools.gsStr2Sql(sUserGroup)
            ' Prevents a second membership row when the same group is processed again.
            If Not DataMethods.gbDBExists(oClientInfo, "MemberName", "tsUserGroupMembers", sCrit) Then
                sSql = "INSERT INTO tsUserGroupMembers(UserGroup,MemberName,MemberType) " & _
                    " VALUES (" & DataTools.gsStr2Sql(sUserGroup) & "," & DataTools.gsStr2Sql(ors.Item(0).sValue) & ",0)"
                Try
                    DataMethods2.glDBExecute(oClientInfo,sSql)
                Catch ex As Exception
                End Try
            End If
            ors.MoveNext()
        End While
    
    
        'Unterbenutzergruppen
        sCrit = "MemberType=-1 AND MemberName=" & DataTools.gsStr2Sql(sUserGroup)
        ' Selects the groups that list sUserGroup as a member (MemberType -1) in the system database.
        ' Each one is handled recursively before its link row is checked.
        ors = DataMethods.grsGetDBRecordset(oClientInfo, "UserGroup", "tsUserGroupMembers", sCrit, "", "", wfEnumDataSources.wfDataSourceSystem)
    
        ' Each listed group is processed recursively first, so its own row exists before the link
        ' row naming it is inserted.
        While Not ors.EOF
            'Rekursiv mit den Untergruppen durchführen
            mbInsertSingleUserGroup(oClientInfo, ors.Item(0).sValue)
            
            'einfügen
            sCrit = "MemberName=" & DataTools.gsStr2Sql(sUserGroup) & " AND UserGroup=" & DataTools.gsStr2Sql(ors.Item(0).sValue) & " AND MemberType=-1"
            If Not DataMethods.gbDBExists(oClientInfo, "MemberName", "tsUserGroupMembers", sCrit) Then
                ' The column order differs from the member insert above: sUserGroup is stored as
                ' MemberName and the listed group as UserGroup, with MemberType -1.
                sSql = "INSERT INTO tsUserGroupMembers(MemberName,UserGroup,MemberType) " & _
                    " VALUES (" & DataTools.gsStr2Sql(sUserGroup) & "," & DataTools.gsStr2Sql(ors.Item(0).sValue) & ",-1)"
                Try
                    DataMethods2.glDBExecute(oClientInfo,sSql)
                Catch ex As Exception
                End Try
            End If
            
            ors.MoveNext()
        End While
    
        Return True
    End Function

    ''' <summary>
    '''   Holt den aktuelllen User und trägt ihn in der Tabelle 'tsDatabaseUsers' und 'tsUserGroupMembers' ein.
    ''' </summary>
    ''' <param name = "oClientInfo">Clients InfoObjekt</param>
    Public Shared Function gbInsertCurrentUser(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo) As Boolean
        
        ' The current user's initials act as the key in both tables.
        Dim sUser As String = oClientInfo.oClientProperties.sCurrentUser
        
        Dim sCrit As String
        sCrit = "UserInitials=" & DataTools.gsStr2Sql(sUser)
        
        ' Only missing users are inserted, and the stored name comes from User.gsGetUserDesc.
        If Not DataMethods.gbDBExists(oClientInfo, "UserInitials", "tsDatabaseUsers", sCrit) Then
            Dim sUserName As String = User.gsGetUserDesc(oClientInfo)
            Dim sSql As String = "INSERT INTO tsDatabaseUsers(UserInitials,UserName,UserType) VALUES(" & DataTools.gsStr2Sql(sUser) & ", " & DataTools.gsStr2Sql(sUserName) & ", 0)"
            DataMethods2.glDBExecute(oClientInfo, sSql)
        End If
        
        ' This mirrors the bulk AL001 fill for a single user.
        sCrit = "UserGroup='AL001' AND MemberType=0 AND MemberName=" & DataTools.gsStr2Sql(sUser)
        If Not DataMethods.gbDBExists(oClientInfo, "UserGroup", "tsUserGroupMembers", sCrit) Then
            Dim sSql As String = "INSERT INTO tsUserGroupMembers(UserGroup,MemberName,MemberType)VALUES('AL001'," & DataTools.gsStr2Sql(sUser) & ", 0)"
            DataMethods2.glDBExecute(oClientInfo, sSql)
        End If
        Return True

    End Function
End Class
