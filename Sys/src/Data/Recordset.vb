Imports System.Globalization

Namespace Global.dorrador.Sys.Data

    ''' <summary>
    ''' A disconnected, writable result: all rows are read when it is made. Field names are case-insensitive
    ''' (the first of duplicate names wins; "alias.Name" finds "Name"); values may be changed, rows added (AddNew)
    ''' and removed (Delete) in memory only. Positions are 0-based; EOF after the last row, BOF before the first.
    ''' </summary>
    Public Class Recordset
        Implements IEnumerable

        Friend masNames As New List(Of String)
        Friend malTypes As New List(Of Integer)
        Friend malSizes As New List(Of Integer)
        Friend moRows As New List(Of Object())
        Friend mlPos As Integer
        Private moFields As Fields

        ''' <summary>An empty recordset (no columns, EOF).</summary>
        Public Sub New()
            moFields = New Fields(Me)
        End Sub

        ''' <summary>Reads every row of a data reader and closes it (the recordset holds the rows).</summary>
        Public Sub New(ByVal oReader As IDataReader)
            Me.New()
            gLoad(oReader, 0, -1)
            oReader.Close()
        End Sub

        ''' <summary>Reads the columns and, after skipping lSkip rows, at most lTake rows (-1 = all).</summary>
        Friend Sub gLoad(ByVal oReader As IDataReader, ByVal lSkip As Integer, ByVal lTake As Integer)
            Dim oSchema As DataTable = Nothing
            Try
                oSchema = oReader.GetSchemaTable()
            Catch ex As Exception
            End Try
            For lCol As Integer = 0 To oReader.FieldCount - 1
                masNames.Add(If(oReader.GetName(lCol), ""))
                malTypes.Add(glTypeOf(oReader.GetFieldType(lCol), oReader.GetDataTypeName(lCol)))
                Dim lSize As Integer = 0
                If oSchema IsNot Nothing AndAlso lCol < oSchema.Rows.Count AndAlso oSchema.Columns.Contains("ColumnSize") Then
                    If Not IsDBNull(oSchema.Rows(lCol)("ColumnSize")) Then lSize = CInt(oSchema.Rows(lCol)("ColumnSize"))
                End If
                malSizes.Add(lSize)
            Next
            Dim lRow As Integer = 0
            Do While (lTake < 0 OrElse moRows.Count < lTake) AndAlso oReader.Read()
                If lRow >= lSkip Then
                    Dim avValues(oReader.FieldCount - 1) As Object
                    oReader.GetValues(avValues)
                    moRows.Add(avValues)
                End If
                lRow += 1
            Loop
            mlPos = 0
        End Sub

        ''' <summary>Field type code as Sys.Tools.DataTypeFunctions.wfEnumDataTypes names it.</summary>
        Friend Shared Function glTypeOf(ByVal oType As Type, ByVal sDbType As String) As Integer
            If oType Is Nothing Then Return 0
            Select Case Type.GetTypeCode(oType)
                Case TypeCode.String, TypeCode.Char : Return 1
                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Byte, TypeCode.SByte, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64 : Return 2
                Case TypeCode.Decimal, TypeCode.Double, TypeCode.Single : Return 3
                Case TypeCode.DateTime
                    If sDbType IsNot Nothing AndAlso String.Equals(sDbType, "date", StringComparison.OrdinalIgnoreCase) Then Return 4
                    Return 6
                Case TypeCode.Boolean : Return 5
            End Select
            Return 0
        End Function

        Friend Function glColumnIndex(ByVal sName As String) As Integer
            Dim lIndex As Integer = masNames.FindIndex(Function(s) String.Equals(s, sName, StringComparison.OrdinalIgnoreCase))
            If lIndex < 0 AndAlso sName IsNot Nothing AndAlso sName.Contains(".") Then
                Dim sShort As String = sName.Substring(sName.LastIndexOf("."c) + 1)
                lIndex = masNames.FindIndex(Function(s) String.Equals(s, sShort, StringComparison.OrdinalIgnoreCase))
            End If
            Return lIndex
        End Function

        Public ReadOnly Property Fields As Fields
            Get
                Return moFields
            End Get
        End Property

        ''' <summary>The field of the current row by name or 0-based index.</summary>
        Default Public ReadOnly Property Fld(ByVal vntIndex As Object) As Field
            Get
                Return moFields(vntIndex)
            End Get
        End Property

        Public Function Item(ByVal vntIndex As Object) As Field
            Return moFields(vntIndex)
        End Function

        Public Function get_Item(ByVal vntIndex As Object) As Field
            Return moFields(vntIndex)
        End Function

        Public ReadOnly Property EOF As Boolean
            Get
                Return mlPos >= moRows.Count OrElse moRows.Count = 0
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return mlPos < 0 OrElse moRows.Count = 0
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                Return moRows.Count
            End Get
        End Property

        ''' <summary>0-based number of the current row.</summary>
        Public Property AbsolutePosition As Integer
            Get
                Return mlPos
            End Get
            Set(ByVal value As Integer)
                mlPos = value
            End Set
        End Property

        Public Sub MoveFirst()
            mlPos = 0
        End Sub

        Public Sub MoveNext()
            If mlPos < moRows.Count Then mlPos += 1
        End Sub

        Public Sub MovePrevious()
            If mlPos >= 0 Then mlPos -= 1
        End Sub

        Public Sub MoveLast()
            mlPos = moRows.Count - 1
        End Sub

        ''' <summary>Appends an empty row (all NULL) and makes it current.</summary>
        Public Sub AddNew()
            Dim avValues(masNames.Count - 1) As Object
            For lCol As Integer = 0 To avValues.Length - 1
                avValues(lCol) = DBNull.Value
            Next
            moRows.Add(avValues)
            mlPos = moRows.Count - 1
        End Sub

        ''' <summary>Removes the current row; the next row becomes current.</summary>
        Public Sub Delete()
            If mlPos >= 0 AndAlso mlPos < moRows.Count Then moRows.RemoveAt(mlPos)
        End Sub

        ''' <summary>Changes are in memory only; kept for the callers that end with Update.</summary>
        Public Sub Update()
        End Sub

        Public Sub Close()
        End Sub

        ''' <summary>A writable copy with the same columns and rows, positioned on the first row.</summary>
        Public Function goCopy() As Recordset
            Dim rsCopy As New Recordset
            rsCopy.masNames.AddRange(masNames)
            rsCopy.malTypes.AddRange(malTypes)
            rsCopy.malSizes.AddRange(malSizes)
            For Each avRow As Object() In moRows
                rsCopy.moRows.Add(CType(avRow.Clone(), Object()))
            Next
            Return rsCopy
        End Function

        Friend Function gvntGetValue(ByVal lCol As Integer) As Object
            If mlPos < 0 OrElse mlPos >= moRows.Count Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Return moRows(mlPos)(lCol)
        End Function

        Friend Sub gSetValue(ByVal lCol As Integer, ByVal vntValue As Object)
            If mlPos < 0 OrElse mlPos >= moRows.Count Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            moRows(mlPos)(lCol) = If(vntValue, DBNull.Value)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moFields.GetEnumerator()
        End Function
    End Class

    ''' <summary>The columns of a recordset; each Field reads and writes the current row.</summary>
    Public Class Fields
        Implements IEnumerable

        Private ReadOnly moRs As Recordset
        Private ReadOnly moFields As New Dictionary(Of Integer, Field)

        Friend Sub New(ByVal rs As Recordset)
            moRs = rs
        End Sub

        Default Public ReadOnly Property Item(ByVal vntIndex As Object) As Field
            Get
                Dim lIndex As Integer
                If TypeOf vntIndex Is String Then
                    lIndex = moRs.glColumnIndex(CStr(vntIndex))
                    If lIndex < 0 Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(vntIndex))
                Else
                    lIndex = CInt(vntIndex)
                    If lIndex < 0 OrElse lIndex >= moRs.masNames.Count Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & lIndex)
                End If
                Dim oField As Field = Nothing
                If Not moFields.TryGetValue(lIndex, oField) Then
                    oField = New Field(moRs, lIndex)
                    moFields(lIndex) = oField
                End If
                Return oField
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return moRs.masNames.Count
            End Get
        End Property

        Public Function bItemExists(ByVal sName As String) As Boolean
            Return moRs.glColumnIndex(sName) >= 0
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim colFields As New List(Of Field)
            For lIndex As Integer = 0 To Count - 1
                colFields.Add(Item(lIndex))
            Next
            Return colFields.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' One column of a recordset, read on its current row. NULL reads as ""/0/False/Date.MinValue through the
    ''' typed accessors; Value gives DBNull.
    ''' </summary>
    Public Class Field
        Private ReadOnly moRs As Recordset
        Private ReadOnly mlIndex As Integer

        Friend Sub New(ByVal rs As Recordset, ByVal lIndex As Integer)
            moRs = rs
            mlIndex = lIndex
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return moRs.masNames(mlIndex)
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return mlIndex
            End Get
        End Property

        ''' <summary>Column type (Sys.Tools.DataTypeFunctions.wfEnumDataTypes: 1 text, 2 integer, 3 number, 4 date, 5 bit, 6 date and time).</summary>
        Public ReadOnly Property Type As Integer
            Get
                Return moRs.malTypes(mlIndex)
            End Get
        End Property

        ''' <summary>Declared size of the column (characters for text).</summary>
        Public ReadOnly Property Size As Integer
            Get
                Return moRs.malSizes(mlIndex)
            End Get
        End Property

        ''' <summary>The framework never uses IDENTITY columns (IDs come from RecordID).</summary>
        Public ReadOnly Property IsAutoIncrement As Boolean
            Get
                Return False
            End Get
        End Property

        Public Property Value As Object
            Get
                Return moRs.gvntGetValue(mlIndex)
            End Get
            Set(ByVal vntValue As Object)
                moRs.gSetValue(mlIndex, vntValue)
            End Set
        End Property

        Private ReadOnly Property mvntValue As Object
            Get
                Dim vntValue As Object = Value
                If vntValue Is Nothing OrElse TypeOf vntValue Is DBNull Then Return Nothing
                Return vntValue
            End Get
        End Property

        Public ReadOnly Property sValue As String
            Get
                Dim vntValue As Object = mvntValue
                If vntValue Is Nothing Then Return ""
                Return CStr(vntValue)
            End Get
        End Property

        Public ReadOnly Property lValue As Integer
            Get
                Return Tools.DataTypeFunctions.glCInt(mvntValue)
            End Get
        End Property

        Public ReadOnly Property cValue As Decimal
            Get
                Return Tools.DataTypeFunctions.gcCCur(mvntValue)
            End Get
        End Property

        Public ReadOnly Property dValue As Double
            Get
                Return Tools.DataTypeFunctions.gdCDbl(mvntValue)
            End Get
        End Property

        Public ReadOnly Property bValue As Boolean
            Get
                Return Tools.DataTypeFunctions.gbCBool(mvntValue)
            End Get
        End Property

        ''' <summary>The date (Date.MinValue, i.e. Nothing, for NULL or a text that is no date).</summary>
        Public ReadOnly Property dtValue As Date
            Get
                Return Tools.DataTypeFunctions.gdtCDate(mvntValue)
            End Get
        End Property

        ''' <summary>The time of day of the value, on day zero.</summary>
        Public ReadOnly Property dtTimeValue As Date
            Get
                Return Date.MinValue.Add(dtValue.TimeOfDay)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return sValue
        End Function
    End Class

    ''' <summary>The forward reader of gfrsGetFastRecordset: the same disconnected rows as a Recordset.</summary>
    Public Class FastRecordset
        Inherits Recordset

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal oReader As IDataReader)
            MyBase.New(oReader)
        End Sub
    End Class

End Namespace
