' Finds the free resource in a resource group that can fit a job of a given amount soonest, and
' computes planning dates on a single resource. Scheduling runs in one of two directions. Forward
' planning starts from a start date and computes an end date. Backward planning works back from an
' end date to a start date. Both functions load each resource as a PPSResource and then chain two
' of its calls: first a free block date is found, then the matching opposite date is derived from
' it. No state is shared between calls.
Option Explicit On
Option Strict On

Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml

Public Class PPSResourceFunctions

    ''' <summary>
    ''' Returns the ResourceID of the chosen resource, or 0 if the group has no active resources, if
    ''' any resource fails to load, or if an exception occurs. Forward planning picks the resource
    ''' with the earliest computed end date. Backward planning picks the one with the earliest
    ''' computed start date. For example, if A ends at 10:00 and B at 09:00, B is returned; on a tie
    ''' the first resource loaded is kept.
    ''' </summary>
    Public Shared Function glGetFreeResourceFromGroup(ByVal oclientinfo As ClientInfo, ByVal lResourceGroupID As Integer, ByVal bForwardPlanning As Boolean, ByVal dtStartDate As DateTime, ByVal dtEndDate As DateTime, ByVal lAmount As Integer, ByVal oSchedulingParams As DynamicObject) As Integer
        Dim oResource As PPSResource
        Dim oStartResource As PPSResource = Nothing
        Dim oEndResource As PPSResource = Nothing
        Dim oResources As Collection
        Dim dtCheckEndDate As DateTime
        Dim dtCheckStartDate As DateTime
        Dim dtBestStartDate As DateTime
        Dim dtBestEndDate As DateTime
        Dim rsData As Recordset

        Try

            oResources = New Collection

            'Alle Resourcen mit identischer ResourceGroupID laden
            rsData = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdResources", "ResourceGroupID=" & CStr(lResourceGroupID) & " and InActive=0")
            While Not rsData.EOF
                oResource = New PPSResource
                ' A single resource that cannot be loaded aborts the whole search with 0, rather
                ' than skipping that resource.
                If Not oResource.bLoad(oclientinfo, rsData("ResourceID").lValue) Then
                    Return 0
                End If
                oResources.Add(oResource)
                rsData.MoveNext()
            End While

            'Den frühesten Starttermin für alle Resourcen berechnen
            dtCheckEndDate = New DateTime
            For Each oResource In oResources
                If bForwardPlanning Then

                    'Neuen/Freien Starttermin berechnen
                    dtCheckStartDate = oResource.gdtGetStartBlockDate(oclientinfo, dtStartDate, lAmount, oSchedulingParams)
                    dtCheckEndDate = oResource.gdtGetStartEndDate(oclientinfo, dtCheckStartDate, lAmount)
                    ' While no best date is held, the current resource is taken outright, even if
                    ' its own date is the default value. A later resource then replaces it through
                    ' this same branch.
                    If dtBestEndDate = New DateTime Then
                        dtBestEndDate = dtCheckEndDate
                        oStartResource = oResource
                    End If

                    ' A candidate replaces the best only when it is strictly earlier and its date
                    ' is not the default, so a resource that yields no date never displaces a real
                    ' one.
                    If (dtBestEndDate > dtCheckEndDate) And (dtCheckEndDate <> New DateTime) Then
                        dtBestEndDate = dtCheckEndDate
                        oStartResource = oResource
                    End If
                Else

                    'Neuen/Freien Termin auf Maschine berechnen
                    dtCheckEndDate = oResource.gdtGetEndBlockDate(oclientinfo, dtEndDate, lAmount, oSchedulingParams)
                    dtCheckStartDate = oResource.gdtGetEndStartDate(oclientinfo, dtCheckEndDate, lAmount)
                    If dtBestStartDate = New DateTime Then
                        dtBestStartDate = dtCheckStartDate
                        oEndResource = oResource
                    End If

                    If (dtBestStartDate > dtCheckStartDate) And (dtCheckStartDate <> New DateTime) Then
                        dtBestStartDate = dtCheckStartDate
                        oEndResource = oResource
                    End If

                End If
            Next

            'Beste Resource finden
            If bForwardPlanning Then
                ' If the collection stayed empty, no resource was ever chosen and the result is 0.
                If Not (oStartResource Is Nothing) Then
                    'Resource zurückgeben
                    Return oStartResource.oMember.lProp("ResourceID")
                Else
                    Return 0
                End If
            Else
                If Not (oEndResource Is Nothing) Then
                    'Resource zurückgeben
                    Return oEndResource.oMember.lProp("ResourceID")
                Else
                    Return 0
                End If
            End If

        Catch ex As Exception
            ' Errors are recorded on the client's error list instead of being thrown, so callers
            ' only see the 0 return.
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei dem Bestimmen der Ressourcen einer Gruppe:") & ex.Message)
            Return 0
        End Try
    End Function

	''' <summary>
	''' Computes the dates for one known resource and returns them through the ByRef parameters. It
	''' returns False only when the resource cannot be loaded, in which case dtStartDate and
	''' dtEndDate keep their incoming values. Forward planning ignores dtCheckEndDate, and backward
	''' planning ignores dtCheckStartDate.
	''' </summary>
	Public Shared Function gbGetPlannungDates(ByVal oclientinfo As ClientInfo, ByVal lResourceID As Integer, ByVal bForwardPlanning As Boolean, _
	 ByVal dtCheckStartDate As DateTime, ByVal dtCheckEndDate As DateTime, ByVal lAmount As Integer, ByRef dtStartDate As DateTime, ByRef dtEndDate As DateTime, ByVal oSchedulingParams As DynamicObject) As Boolean
		Dim oResource As New PPSResource

		'Lade Resource
		If Not oResource.bLoad(oclientinfo, lResourceID) Then Return False

		' The second call in each branch is fed the first call's result, so the returned pair
		' always describes the same block on the resource.
		If bForwardPlanning Then

			'Neuen/Freien Starttermin berechnen
			dtStartDate = oResource.gdtGetStartBlockDate(oclientinfo, dtCheckStartDate, lAmount, oSchedulingParams)
			dtEndDate = oResource.gdtGetStartEndDate(oclientinfo, dtStartDate, lAmount)

		Else

			'Neuen/Freien Termin auf Maschine berechnen
			dtEndDate = oResource.gdtGetEndBlockDate(oclientinfo, dtCheckEndDate, lAmount, oSchedulingParams)
			dtStartDate = oResource.gdtGetEndStartDate(oclientinfo, dtEndDate, lAmount)

		End If

		Return True

	End Function

End Class
