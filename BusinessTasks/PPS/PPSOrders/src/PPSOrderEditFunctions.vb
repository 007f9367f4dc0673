' Keeps one scratch row per current user and PPS order in tsTempPPSOrderEdit that holds four
' open-state quantities. gbClearEntries deletes that row, and gbSetQuantity writes it as an
' upsert: it updates the row if one exists and inserts it otherwise. Both methods key the row by
' the user's initials plus PPSOrderID, so users editing the same order never touch each other's
' rows. Failures are not thrown: the translated message goes to oErrors and the method returns
' False.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main.Dictionary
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
Imports bt = dorrador.BusinessTasks.Base
Imports dorrador.BusinessTasks.Base.ProductVariants
Imports dorrador.BusinessTasks.Base.ProductUnits
Imports dorrador.BusinessTasks.Base.ProductUnits.ProductUnit
Imports dorrador.BusinessTasks.Base.ProductDimensions
Imports dorrador.BusinessTasks.Base.ProductIdentCodes
Imports dorrador.fxCloneMethods

Public Class PPSOrderEditFunctions
    Public Shared Function gbClearEntries(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Int32) As Boolean
        Try
            ' The user initials go through gsStr2Sql before being placed in the filter, while the
            ' integer order ID is concatenated directly.
            Call vbm2.glDBDelete(oclientinfo, "tsTempPPSOrderEdit", "UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & lPPSOrderID)
            Return True
        Catch oEX As Exception
            Call oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei dem Löschen der Erfassungseinträge:") & oEX.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Str formats each decimal with a period as the separator regardless of culture, plus a
    ''' leading space for non-negative values, so for example 2.5 becomes " 2.5", which is valid in
    ''' SQL.
    ''' </summary>
    Public Shared Function gbSetQuantity(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Int32, ByVal cOpenState2 As Decimal, ByVal cOpenState3 As Decimal, ByVal cOpenState5 As Decimal, ByVal cOpenStatePrint As Decimal) As Boolean
        Dim sSQL As String
        Try
            ' The existence check and the following write are separate statements, so the row's
            ' identity comes from the same user and order filter in both branches.
            If vbm.gbDBExists(oclientinfo, "PPSOrderID", "tsTempPPSOrderEdit", "UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & lPPSOrderID) = True Then
                Call vbm2.glDBUpdate(oclientinfo, "tsTempPPSOrderEdit", "OpenState2=" & Str(cOpenState2) & ",OpenState3=" & Str(cOpenState3) & ",OpenState5=" & Str(cOpenState5) & ",OpenStatePrint=" & Str(cOpenStatePrint), "UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & lPPSOrderID)
            Else
                ' Each numbered placeholder is replaced one by one. Values 3 to 6 map to
                ' OpenState2, OpenState3, OpenState5 and OpenStatePrint, in the same order as the
                ' column list.
                sSQL = "INSERT tsTempPPSOrderEdit(UserInitials,PPSOrderID,OpenState2,OpenState3,OpenState5,OpenStatePrint) VALUES($1$,$2$,$3$,$4$,$5$,$6$)"
                sSQL = Replace(sSQL, "$1$", gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser), True)
                sSQL = Replace(sSQL, "$2$", lPPSOrderID, True)
                sSQL = Replace(sSQL, "$3$", Str(cOpenState2), True)
                sSQL = Replace(sSQL, "$4$", Str(cOpenState3), True)
                sSQL = Replace(sSQL, "$5$", Str(cOpenState5), True)
                sSQL = Replace(sSQL, "$6$", Str(cOpenStatePrint), True)
                Call vbm2.glDBExecute(oclientinfo, sSQL)
            End If
            Return True
        Catch oEX As Exception
            Call oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei dem Setzen der Erfassungsmengen:") & oEX.Message)
            Return False
        End Try
    End Function
End Class
