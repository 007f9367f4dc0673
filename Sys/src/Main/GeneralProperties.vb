Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Main

    ''' <summary>
    ''' The customer database's settings in tdGeneralProperties (PropertyName, PropertyValue,
    ''' DivisionNr, FiscalYear). A value kept for the asked division or fiscal year wins over the
    ''' general one (division 0, fiscal year 0).
    ''' </summary>
    Public Module GeneralProperties

        ''' <summary>
        ''' Reads one setting and returns vDefault when no row matches or the chosen row's value is
        ''' NULL; the typed readers below all go through it.
        ''' </summary>
        Public Function gvntGetGeneralProperty(ByVal oClientInfo As ClientInfo, ByVal sName As String,
                                               Optional ByVal vDefault As Object = Nothing,
                                               Optional ByVal lDivisionNr As Integer = 0,
                                               Optional ByVal lFiscalYear As Integer = 0) As Object
            ' Each row with the general division/year (0) or the asked one matches, and the order
            ' puts the most specific first: for division 3, year 2026 the order is (3,2026),
            ' (3,0), (0,2026), (0,0), so a division value beats a year-only value.
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo,
                "SELECT PropertyValue FROM tdGeneralProperties WHERE PropertyName=@p0 AND DivisionNr IN (0,@p1) AND FiscalYear IN (0,@p2) ORDER BY DivisionNr DESC, FiscalYear DESC",
                wfEnumDataSources.wfDataSourceDB, sName, lDivisionNr, lFiscalYear)
            Dim vResult As Object = vDefault
            If Not rs.EOF Then
                ' Only the first row is read, so a NULL in the most specific row gives vDefault
                ' rather than falling back to a general row.
                If Not IsDBNull(rs.Fields("PropertyValue").Value) Then vResult = rs.Fields("PropertyValue").Value
            End If
            rs.Close()
            Return vResult
        End Function

        Public Function gsGetGeneralProperty(ByVal oClientInfo As ClientInfo, ByVal sName As String,
                                             Optional ByVal sDefault As String = "",
                                             Optional ByVal lDivisionNr As Integer = 0,
                                             Optional ByVal lFiscalYear As Integer = 0) As String
            ' Nothing is passed so that a missing or NULL value yields sDefault, while a stored
            ' empty string is returned as "" rather than the default.
            Dim vValue As Object = gvntGetGeneralProperty(oClientInfo, sName, Nothing, lDivisionNr, lFiscalYear)
            If vValue Is Nothing Then Return sDefault
            Return CStr(vValue)
        End Function

        Public Function glGetGeneralProperty(ByVal oClientInfo As ClientInfo, ByVal sName As String,
                                             Optional ByVal lDefault As Integer = 0,
                                             Optional ByVal lDivisionNr As Integer = 0,
                                             Optional ByVal lFiscalYear As Integer = 0) As Integer
            Dim lValue As Integer
            ' A stored value that does not parse, e.g. "abc" or "", also gives lDefault, the same
            ' as a missing property.
            If Integer.TryParse(gsGetGeneralProperty(oClientInfo, sName, CStr(lDefault), lDivisionNr, lFiscalYear), lValue) Then Return lValue
            Return lDefault
        End Function

        Public Function gbGetGeneralProperty(ByVal oClientInfo As ClientInfo, ByVal sName As String,
                                             Optional ByVal bDefault As Boolean = False,
                                             Optional ByVal lDivisionNr As Integer = 0,
                                             Optional ByVal lFiscalYear As Integer = 0) As Boolean
            Dim sValue As String = gsGetGeneralProperty(oClientInfo, sName, "", lDivisionNr, lFiscalYear)
            ' A missing, NULL or empty value gives bDefault.
            If sValue = "" Then Return bDefault
            ' Any other text gives False rather than bDefault, e.g. "0", "yes" or " 1", because
            ' the value is not trimmed.
            Return sValue = "-1" OrElse sValue = "1" OrElse String.Equals(sValue, "true", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Stores the general value (division 0, fiscal year 0) of a property.</summary>
        Public Function gbSetGeneralProperty(ByVal oClientInfo As ClientInfo, ByVal sName As String, ByVal vValue As Object) As Boolean
            ' Nothing is stored as an empty string, which the readers then treat as unset.
            Dim sValue As String = If(vValue Is Nothing, "", CStr(vValue))
            ' The general row is updated first, and a row is inserted only when no row was
            ' changed, so repeated calls do not add duplicates.
            If DataParams.glParamExecute(oClientInfo,
                "UPDATE tdGeneralProperties SET PropertyValue=@p1 WHERE PropertyName=@p0 AND DivisionNr=0 AND FiscalYear=0",
                wfEnumDataSources.wfDataSourceDB, sName, sValue) > 0 Then Return True
            Return DataParams.glParamExecute(oClientInfo,
                "INSERT INTO tdGeneralProperties(PropertyName,PropertyValue,DivisionNr,FiscalYear) VALUES (@p0,@p1,0,0)",
                wfEnumDataSources.wfDataSourceDB, sName, sValue) = 1
        End Function

        ''' <summary>The property's value for division lDivisionNr (else the general one), sDefault if it is not set.</summary>
        Public Function gsGetGeneralPropertyDefault(ByVal oClientInfo As ClientInfo, ByVal sName As String, ByVal sDefault As String,
                                                    Optional ByVal lDivisionNr As Integer = 0) As String
            ' No fiscal year is passed, so only rows with fiscal year 0 can match.
            Return gsGetGeneralProperty(oClientInfo, sName, sDefault, lDivisionNr)
        End Function

    End Module

End Namespace
