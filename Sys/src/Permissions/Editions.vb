Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Permissions

    ''' <summary>Licensed editions of the current user (tsUserEditions.Edition).</summary>
    Public Module Editions

        ''' <summary>
        ''' True if the user's editions grant sEdition. Editions are written module and bit mask, the
        ''' user's list comma-separated (e.g. "WWS8191,CRM511"): "WWS4" is granted by a WWS entry whose
        ''' mask has bit 4 set. A module without mask ("PPS", as the menu's edition tags may be written) is
        ''' granted by any entry of that module.
        ''' </summary>
        Public Function gbCheckUserEditions(ByVal oClientInfo As ClientInfo, ByVal sEdition As String) As Boolean
            Dim sModule As String = ""
            Dim lMask As Integer
            If Not mbSplitEdition(sEdition, sModule, lMask) Then Return False

            Dim sUserEditions As String = Tools.DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT Edition FROM tsUserEditions WHERE UserName=@p0", glDataSourceSystem, "", oClientInfo.oClientProperties.sCurrentUser))
            For Each sItem As String In sUserEditions.Split(","c, ";"c)
                Dim sItemModule As String = ""
                Dim lItemMask As Integer
                If mbSplitEdition(sItem, sItemModule, lItemMask) AndAlso String.Compare(sItemModule, sModule, True) = 0 Then
                    If (lItemMask And lMask) = lMask Then Return True
                End If
            Next
            Return False
        End Function

        Private Function mbSplitEdition(ByVal sEdition As String, ByRef sModule As String, ByRef lMask As Integer) As Boolean
            sEdition = If(sEdition, "").Trim()
            lMask = 0
            Dim lPos As Integer = 0
            While lPos < sEdition.Length AndAlso Char.IsLetter(sEdition(lPos))
                lPos += 1
            End While
            sModule = sEdition.Substring(0, lPos)
            Return sModule <> "" AndAlso (lPos = sEdition.Length OrElse Integer.TryParse(sEdition.Substring(lPos), lMask))
        End Function

    End Module

End Namespace
