''' <summary>
''' Klasse zum Auflösen von Parametern für eine Site.
''' (Ein Boxeltyp oder Menüzweig)
''' </summary>
Public Class ASPCMSMenu

    '########################################################################################################
    '# Klassen/Konstanten-Variable
    'Sammelt die Klassen, bzw Businessobjekte
    Private mcolContentClasses As New dorrador.Sys.Tools.Collection
    'Sammelt die Showclasse einer ContentType-ID für das Caching
    Private mcolCacheShowClass As New dorrador.Sys.Tools.Collection

    '########################################################################################################
    '# Klassen-Funktion /gibt menüspezifisch den Inhalt zurück
    ''' <summary>
    ''' Gibt ein Menü als Html-Code zurück.
    ''' </summary>
    Public Function sGetMenu(ByVal oInfo As ASPCMSInfo, _
                             ByVal lMenuID As Integer, _
                             ByVal lContentID As Integer) As String
        ' Both start empty, so a stored value without ";" leaves the task name empty instead of
        ' failing.
        Dim sClassName As String = ""
        Dim sBusinessTaskFullName As String = ""
        Dim sCacheShowClass As String
        Dim lCacheMode As Integer
        Dim sMenuContent As String = ""

        '########################################################################################################
        'bei Vorhandensein Contentcache verwenden
        sMenuContent = oInfo.gsContentCache(lMenuID, oInfo.lCurrentFormatID, "")

        ' Any failure below, including one from the content type class, reaches the caller as a
        ' wfAppException.
        Try
            '########################################################################################################
            'Content erzeugen wenn nicht im Cache
            If String.IsNullOrEmpty(sMenuContent) Then

                '########################################################################################################
                'Klasse und Classtask bestimmen
                sCacheShowClass = Me.sCacheShowClass(oInfo, lMenuID)
                ' The value has the form "ShowClass;BusinessTaskFullName", or is empty when no row
                ' exists for this menu ID.
                Dim saSplit() As String = Sys.Tools.StringFunctions.Split(sCacheShowClass, ";")
                ' A value without a second part makes saSplit(1) throw; the error is swallowed and
                ' the task name stays empty.
                Try
                    sClassName = saSplit(0)
                    sBusinessTaskFullName = saSplit(1)
                Catch
                End Try

                '########################################################################################################
                'Objekt für Site ermitteln
                Dim oContentTypeClass As BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass = _
                    moContentTypeClass(oInfo, sClassName, sBusinessTaskFullName)

                '########################################################################################################
                'Content für Menü holen
                sMenuContent = oContentTypeClass.gsGetContent(oInfo, lContentID)

                '########################################################################################################
                'Cacheoption holen und Content eventuell abspeichern
                lCacheMode = Sys.Data.DataMethods.glGetDBValue(oInfo.oClientInfo, _
                                                               "CacheMode", _
                                                               "tdCMSContents", _
                                                               "ContentID=" & lContentID, _
                                                               0, _
                                                               Sys.Data.PublicEnums.wfEnumDataSources.wdDataSQLDB)

                'Content cachen
                If lCacheMode = 1 Then
                    ' Only content whose CacheMode is 1 is stored. The key is menu ID plus current
                    ' format ID, so each output format is cached separately. Empty content counts
                    ' as a miss above and is rebuilt on every call.
                    oInfo.gContentCache(lMenuID, oInfo.lCurrentFormatID, sMenuContent)
                End If

            End If

            '########################################################################################################
            'gibt Menucontent zurück
            sGetMenu = sMenuContent

        Catch ex As Exception

            sGetMenu = ""
            ' Only the message text of the original exception is passed on.
            Throw New Sys.Tools.wfAppException("Fehler beim Bestimmen des Menüs:" & ex.Message)

        End Try

    End Function

    '########################################################################################################
    '# Klassen-Funktion ->ViewClass
    ''' <summary>
    ''' Liefert die Eigenschaft der Site
    ''' </summary>
    ''' <param name="oInfo">ASPCMSInfo mit dem die Anwemdung stattfindet</param>
    ''' <param name="sClassName">Klasse</param>
    ''' <param name="sBusinessTaskFullName">Task</param>
    Private Function moContentTypeClass(ByVal oInfo As ASPCMSInfo, _
                                        ByVal sClassName As String, _
                                        ByVal sBusinessTaskFullName As String _
                                        ) As BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass

        ' Stays Nothing when the task name is empty or the class is not found.
        Dim oClass As BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes.ICMSContentTypeClass = Nothing

        'Site aus der Collection holen
        '(Klassenname für Site benötigen -> Tabellentrick)
        If mcolContentClasses.bItemExists(sClassName & "-" & sBusinessTaskFullName) Then
            ' One instance per class and task pair is kept for the lifetime of this ASPCMSMenu and
            ' reused for every menu that uses the same pair.
            oClass = mcolContentClasses.Item(sClassName & "-" & sBusinessTaskFullName)
        End If

        'Site instanziieren und in Collection speichern
        If oClass Is Nothing Then

            'erstes Token ist Klassename
            Dim saValues() As String = Sys.Tools.StringFunctions.Split(sClassName, ".")

            'Klasse instanziieren
            On Error Resume Next
            ' On Error Resume Next covers only the logging branch; an error from CreateObject is
            ' passed on to the caller.
            If sBusinessTaskFullName = "" Then
                oInfo.oClientInfo.LogSysEvent("Fehlender BusinessTaskFullName")
            Else
                ' Only the first dot-separated token of ShowClass is used, e.g. "Menu.Tree" gives
                ' "Menu".
                On Error GoTo 0
                oClass = Sys.Tools.BasicFunctions.CreateObject( _
                    saValues(0), _
                    sBusinessTaskFullName)
                If oClass Is Nothing Then
                    oInfo.oClientInfo.LogSysEvent("Fehler bei Erzeugung von Funktionscontainer - BusinessTaskFullName:" & sBusinessTaskFullName & " in der DLL: " & saValues(0))
                End If
            End If

            'Klasse in Collection
            mcolContentClasses.Add( _
                oClass, _
                sClassName & "-" & sBusinessTaskFullName, _
                -1, _
                -1)

        End If

        'Rückgabewert
        moContentTypeClass = oClass
        oClass = Nothing

    End Function

    '########################################################################################################
    '# Klassen-Eigentschsfts ->ShowClass -> um zu sehen ob cachen geht
    ''' <summary>
    ''' ShowClass eines ContentTypes holen und cachen
    ''' </summary>
    Public ReadOnly Property sCacheShowClass(ByVal oInfo As ASPCMSInfo, _
                                             ByVal lMenuID As Integer _
                                             ) As String
        Get

            ' Empty when the query finds no row. The empty result is cached as well, so the
            ' database is not asked again for this menu ID.
            Dim sReturn As String = ""
            Dim rs As Sys.Data.Recordset

            'pruefen ob Eigenschaft schon gecacht
            If mcolCacheShowClass.bItemExists("ID" & lMenuID) Then

                sReturn = CStr(mcolCacheShowClass.Item("ID" & lMenuID))

            Else

                ' The menu ID is matched against ContentTypeID.
                rs = Sys.Data.DataMethods.grsGetDBRecordset( _
                    oInfo.oClientInfo, _
                    "ShowClass,BusinessTaskFullName", _
                    "tdCMSContentTypeClasses inner join tdCMSContentTypes on tdCMSContentTypeClasses.ContentTypeClassID=tdCMSContentTypes.ContentTypeClassID", _
                    "tdCMSContentTypes.ContentTypeID=" & lMenuID, _
                    "", _
                    "", _
                    Sys.Data.PublicEnums.wfEnumDataSources.wdDataSQLDB)

                'context aufbauen wenn vorhanden
                If Not rs.EOF Then
                    ' This ";" is the separator that sGetMenu splits on.
                    sReturn = rs.Item("ShowClass").sValue & ";" _
                            & rs.Item("BusinessTaskFullName").sValue

                End If
                ' Closed on both paths before the value is cached.
                rs.Close()

                'In den Cache
                mcolCacheShowClass.Add(sReturn, "ID" & lMenuID, -1, -1)

            End If

            'Return
            Return sReturn

        End Get
    End Property

End Class
