' Holds an ordered list of Print objects and renders them as one master report through
' DataFunctions.gfsGetMasterReportHTML. Prints are added by ID, as ready objects, or as a report
' with its sub-reports through bLoadReport. The list is created lazily, so members cope with it
' being Nothing. The client info is stored only when fsHTML runs.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.Tools

Public Class PrintOutput
    Implements IEnumerable

    Private mcolPrints As dorrador.Sys.Tools.Collection
    Private moClientinfo As ClientInfo


    Default Public ReadOnly Property oItem(ByVal lIndex As Integer) As Object
        Get
            Return CType(mcolPrints.Item(lIndex), Print)
        End Get
    End Property

    Public Function lCount() As Integer
        ' With no list yet, Exit Function leaves the result at 0.
        If mcolPrints Is Nothing Then Exit Function

        lCount = mcolPrints.Count()
    End Function


    Public Function bAdd(ByVal lID As Integer, Optional ByVal lPos As Integer = -1) As Boolean
        Dim oPrint As Print

        oPrint = New Print
        ' An ID of 0 or less still adds a Print, but it is never initialised. The list has no client
        ' before fsHTML, so the report's form is looked up there.
        If lID > 0 Then oPrint.gbNew(moClientinfo, lID, -1, DataFunctions.wfDesignModeEnum.Report)

        If mcolPrints Is Nothing Then mcolPrints = New dorrador.Sys.Tools.Collection
        ' Below 0 or past the end appends. With 3 items, lPos 5 appends while lPos 2 is passed on
        ' as the insert position.
        If lPos < 0 Or lPos > mcolPrints.Count() Then
            mcolPrints.Add(oPrint, "", -1, -1)
        Else
            mcolPrints.Add(oPrint, "", lPos, -1)
        End If

        Return True
    End Function

    Public Function bAdd(ByVal oPrint As Print, Optional ByVal lPos As Integer = -1) As Boolean
        If mcolPrints Is Nothing Then mcolPrints = New dorrador.Sys.Tools.Collection
        If lPos < 0 Or lPos > mcolPrints.Count() Then
            mcolPrints.Add(oPrint, "", -1, -1)
        Else
            mcolPrints.Add(oPrint, "", lPos, -1)
        End If

        Return True
    End Function


    Public Function bRemove(ByVal lIndex As Integer) As Boolean
        If mcolPrints Is Nothing Then Exit Function
        ' Returns False when there is no list or the index exceeds the count.
        If lIndex > mcolPrints.Count() Then Exit Function

        mcolPrints.Remove(lIndex)
        Return True
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' An empty list lets For Each over a new or cleared PrintOutput run zero times.
        If mcolPrints Is Nothing Then mcolPrints = New dorrador.Sys.Tools.Collection
        GetEnumerator = mcolPrints.GetEnumerator()
    End Function


    Public Function bClear() As Boolean
        mcolPrints = Nothing
        Return True
    End Function


    Public Function fsHTML(ByVal oClientinfo As ClientInfo) As FastString
        Dim oFS As FastString
        oFS = New FastString

        moClientinfo = oClientinfo
        ' Any Print whose lFormID is still -1 is initialised with form 0 using the client info
        ' just stored.
        For Each oPrint As Print In Me
            If oPrint.lFormID = -1 Then oPrint.gbNew(moClientinfo, oPrint.lID, 0, oPrint.lPrintType)
        Next

        oFS.bAppend(DataFunctions.gfsGetMasterReportHTML(moClientinfo, Me, False, 100).sString)
        Return oFS
    End Function

    Public Function bLoadReport(ByVal oClientinfo As ClientInfo, ByVal lID As Integer) As Boolean
        Dim oPrint As Print
        oPrint = New Print
        ' The main report goes first, with its form from tdCustomReports (0 if the row is
        ' missing). Each sub-report follows in recordset order with the FormID from the join.
        oPrint.gbNew(oClientinfo, lID, glGetDBValue(oClientinfo, "FormID", "tdCustomReports", "ReportID=" & lID, 0, PublicEnums.wfEnumDataSources.wfDataSourceDefault), DataFunctions.wfDesignModeEnum.Report)
        bAdd(oPrint)
        Dim sSQL As String
        sSQL = " SELECT * FROM tdCustomReportsSub JOIN tdCustomReports ON tdCustomReportsSub.SubReportID=tdCustomReports.ReportID " & _
                " WHERE tdCustomReportsSub.ReportID=" & lID
        Dim oRS As Recordset
        oRS = grsGetDBRecordsetDirect(oClientinfo, sSQL)

        While Not oRS.EOF
            oPrint = New Print()
            oPrint.gbNew(oClientinfo, oRS.Item("SubReportID").lValue, oRS.Item("FormID").lValue, DataFunctions.wfDesignModeEnum.Report)
            bAdd(oPrint)
            oRS.MoveNext()
        End While

        Return True
    End Function

    Private Function mbSetReportParams(ByVal sReportParamsXML As String) As Boolean
        Dim bTemp As Boolean
        If sReportParamsXML <> "" Then
            ' Writes only for non-empty XML, otherwise returning False, and uses the client info
            ' stored by fsHTML.
            bTemp = gbSetClientValue(moClientinfo, "ReportParams", sReportParamsXML)
        End If
        Return bTemp
    End Function

End Class
