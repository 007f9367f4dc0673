Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Main

    ''' <summary>
    ''' Record numbers of the entities (orders, addresses, ...), drawn from the number formats in
    ''' tdBaseNumberFormats: a format holds a run of '#' for the running number, which is kept in
    ''' LastNumber, e.g. "PA#####" gives PA00001, PA00002, ...
    ''' </summary>
    Public Module BaseNumberFormat

        ''' <summary>
        ''' The next number of the entity. sFormat "*" takes the entity's stored format; any other
        ''' format is used as given. A format without '#' is returned as it is; an entity without
        ''' a stored format gets plain running numbers.
        ''' </summary>
        Public Function gsFormatBaseNumberNew(ByVal oClientInfo As ClientInfo, ByVal sFormat As String, ByVal sEntityName As String) As String
            Dim rs As Recordset
            Dim lNumber As Integer
            Dim lStart As Integer
            Dim lLength As Integer

            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT NumberFormat, LastNumber FROM tdBaseNumberFormats WHERE EntityName=@p0", Data.PublicEnums.glDataSourceCustomer, sEntityName)
            If rs.EOF Then
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdBaseNumberFormats (EntityName, EntityDesc, NumberFormat, LastNumber) VALUES (@p0, @p0, '#', 0)", Data.PublicEnums.glDataSourceCustomer, sEntityName)
                rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT NumberFormat, LastNumber FROM tdBaseNumberFormats WHERE EntityName=@p0", Data.PublicEnums.glDataSourceCustomer, sEntityName)
            End If
            If sFormat = "*" Then sFormat = rs("NumberFormat").sValue
            lStart = sFormat.IndexOf("#"c)
            If lStart < 0 Then Return sFormat

            lNumber = rs("LastNumber").lValue + 1
            DataParams.glParamExecute(oClientInfo, "UPDATE tdBaseNumberFormats SET LastNumber=@p0 WHERE EntityName=@p1", Data.PublicEnums.glDataSourceCustomer, lNumber, sEntityName)
            lLength = 0
            Do While lStart + lLength < sFormat.Length AndAlso sFormat.Chars(lStart + lLength) = "#"c
                lLength += 1
            Loop
            Return sFormat.Substring(0, lStart) & CStr(lNumber).PadLeft(lLength, "0"c) & sFormat.Substring(lStart + lLength)
        End Function

        ''' <summary>
        ''' A search text for the entity's number field in the entity's number format: a plain
        ''' number is padded into the run of '#' of the stored format ("12" with "A-#####" gives
        ''' "A-00012"); any other text, or an entity without a format, stays as it is.
        ''' </summary>
        Public Function gsFormatBaseNumberSearch(ByVal oClientInfo As ClientInfo, ByVal sSearch As String, ByVal sEntityName As String) As String
            Dim lNumber As Integer
            If sSearch Is Nothing OrElse Not Integer.TryParse(sSearch.Trim(), lNumber) OrElse lNumber < 0 Then Return sSearch
            Dim sFormat As String = Sys.Tools.DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT NumberFormat FROM tdBaseNumberFormats WHERE EntityName=@p0", Data.PublicEnums.glDataSourceCustomer, "", sEntityName))
            Dim lStart As Integer = sFormat.IndexOf("#"c)
            If lStart < 0 Then Return sSearch
            Dim lLength As Integer = 0
            Do While lStart + lLength < sFormat.Length AndAlso sFormat.Chars(lStart + lLength) = "#"c
                lLength += 1
            Loop
            Return sFormat.Substring(0, lStart) & CStr(lNumber).PadLeft(lLength, "0"c) & sFormat.Substring(lStart + lLength)
        End Function

    End Module

End Namespace
