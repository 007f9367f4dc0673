' Records how much of a removed position is assigned to a product produced by a PPS order, in
' tdPPSOrderFollowUpAssignments. A row is identified by eight values: the order, the added
' product, variant and ident group, and the removed position, product, variant and ident group.
' The single method first rejects products that have dimensions when neither a variant nor an
' ident group is given. It then upserts QuantityRemove for that key and finally deletes the row
' when the quantity is zero. Errors are collected in oErrors and reported as False.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataMethods3
Imports dorrador.Sys.Main.Structures
Imports ValueTypeProperties = System.Collections.Specialized.ValueTypeProperties
Imports vbm = dorrador.Sys.Data.DataMethods
Imports vbm2 = dorrador.Sys.Data.DataMethods2
Imports vbm3 = dorrador.Sys.Data.DataMethods3

Public Class PPSOrderFollowUpFunctions
    Public Shared Function gbSetFollowUpAssignment(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lPPSOrderID As Int32, ByVal lPPSOrderAddPosProductID As Int32, ByVal lPPSOrderAddPosVariantID As Int32, ByVal lPPSOrderAddPosIdentGroup As Int32, ByVal lPPSOrderRemovePosID As Int32, ByVal lPPSOrderRemovePosProductID As Int32, ByVal lPPSOrderRemovePosVariantID As Int32, ByVal lPPSOrderRemovePosIdentGroup As Int32, ByVal cQuantityRemove As Decimal) As Boolean
        Try
            Dim sFilter As String
            Dim sSQL As String
            Dim bHasDimension As Boolean

            ' A produced product listed in tdProductDimensions needs either a variant or an ident
            ' group. A dimensioned product with both set to 0 is refused before any write.
            bHasDimension = vbm.gbDBExists(oClientInfo, "DimensionID", "tdProductDimensions", "ProductID=" & lPPSOrderAddPosProductID)
            If bHasDimension = True And lPPSOrderAddPosVariantID = 0 And lPPSOrderAddPosIdentGroup = 0 Then
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie eine Variante des produzierten Artikels. Die Zuordnung kann nicht erstellt werden."))
                Return False
            End If

            ' The same filter string serves the existence check, the update and the final delete,
            ' so all three address exactly one key combination.
            sFilter = "PPSOrderID=$1$ and PPSOrderAddPosProductID=$3$ and PPSOrderAddPosVariantID=$4$ and PPSOrderAddPosIdentGroup=$5$ and PPSOrderRemovePosID=$6$ and PPSOrderRemovePosProductID=$7$ and PPSOrderRemovePosVariantID=$8$ and PPSOrderRemovePosIdentGroup=$9$"
            sFilter = Replace(sFilter, "$1$", lPPSOrderID, True)
            sFilter = Replace(sFilter, "$3$", lPPSOrderAddPosProductID, True)
            sFilter = Replace(sFilter, "$4$", lPPSOrderAddPosVariantID, True)
            sFilter = Replace(sFilter, "$5$", lPPSOrderAddPosIdentGroup, True)
            sFilter = Replace(sFilter, "$6$", lPPSOrderRemovePosID, True)
            sFilter = Replace(sFilter, "$7$", lPPSOrderRemovePosProductID, True)
            sFilter = Replace(sFilter, "$8$", lPPSOrderRemovePosVariantID, True)
            sFilter = Replace(sFilter, "$9$", lPPSOrderRemovePosIdentGroup, True)

            If vbm.gbDBExists(oClientInfo, "PPSOrderID", "tdPPSOrderFollowUpAssignments", sFilter) = True Then
                ' Only QuantityRemove changes, because every other column is part of the key that
                ' matched.
                Call vbm2.glDBUpdate(oClientInfo, "tdPPSOrderFollowUpAssignments", "QuantityRemove=" & Str(cQuantityRemove), sFilter)
            Else
                ' "$1$" is replaced before "$10$" but cannot match inside it, because in "$10$"
                ' the "$1" is followed by "0" rather than "$".
                sSQL = "INSERT tdPPSOrderFollowUpAssignments(PPSOrderID,PPSOrderAddPosProductID,PPSOrderAddPosVariantID,PPSOrderAddPosIdentGroup,PPSOrderRemovePosID,PPSOrderRemovePosProductID,PPSOrderRemovePosVariantID,PPSOrderRemovePosIdentGroup,QuantityRemove) VALUES($1$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$)"
                sSQL = Replace(sSQL, "$1$", lPPSOrderID, True)
                sSQL = Replace(sSQL, "$3$", lPPSOrderAddPosProductID, True)
                sSQL = Replace(sSQL, "$4$", lPPSOrderAddPosVariantID, True)
                sSQL = Replace(sSQL, "$5$", lPPSOrderAddPosIdentGroup, True)

                sSQL = Replace(sSQL, "$6$", lPPSOrderRemovePosID, True)
                sSQL = Replace(sSQL, "$7$", lPPSOrderRemovePosProductID, True)
                sSQL = Replace(sSQL, "$8$", lPPSOrderRemovePosVariantID, True)
                sSQL = Replace(sSQL, "$9$", lPPSOrderRemovePosIdentGroup, True)

                ' Str keeps a period as the decimal separator whatever the culture.
                sSQL = Replace(sSQL, "$10$", Str(cQuantityRemove), True)
                Call vbm2.glDBExecute(oClientInfo, sSQL)
            End If

            ' Setting a quantity of zero therefore removes the assignment. For example,
            ' cQuantityRemove 0 first updates or inserts the row and then deletes it in the same
            ' call, leaving no row.
            sFilter = sFilter & " and QuantityRemove=0"
            Call vbm2.glDBDelete(oClientInfo, "tdPPSOrderFollowUpAssignments", sFilter)
            Return True
        Catch oEX As Exception
            oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bei dem Aktualisieren der Nachverfolgung ist ein Fehler aufgetreten:") & oEX.Message)
            Return False
        End Try
    End Function
End Class
