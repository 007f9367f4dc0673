Imports System.Collections.Generic

Namespace Global.dorrador.Sys.Tools

    ''' <summary>
    ''' A bag of named values (names case-insensitive). Typed readers convert leniently; a missing
    ''' property reads as Nothing / "" / 0 / False / Date.MinValue or the default given.
    ''' </summary>
    Public Class DynamicObject
        Private moProps As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Prop(ByVal sName As String) As Object
            Get
                Dim vntValue As Object = Nothing
                moProps.TryGetValue(sName, vntValue)
                Return vntValue
            End Get
            Set(ByVal value As Object)
                moProps(sName) = value
            End Set
        End Property

        Public Function bPropExists(ByVal sName As String) As Boolean
            Return moProps.ContainsKey(sName)
        End Function

        Public Function sProp(ByVal sName As String, Optional ByVal sDefault As String = "") As String
            If Not moProps.ContainsKey(sName) Then Return sDefault
            Return DataTypeFunctions.gsCStr(moProps(sName))
        End Function

        Public Function lProp(ByVal sName As String, Optional ByVal lDefault As Integer = 0) As Integer
            If Not moProps.ContainsKey(sName) Then Return lDefault
            Return DataTypeFunctions.glCInt(moProps(sName))
        End Function

        Public Function cProp(ByVal sName As String, Optional ByVal cDefault As Decimal = 0) As Decimal
            If Not moProps.ContainsKey(sName) Then Return cDefault
            Return DataTypeFunctions.gcCCur(moProps(sName))
        End Function

        Public Function dProp(ByVal sName As String, Optional ByVal dDefault As Double = 0) As Double
            If Not moProps.ContainsKey(sName) Then Return dDefault
            Return DataTypeFunctions.gdCDbl(moProps(sName))
        End Function

        Public Function bProp(ByVal sName As String, Optional ByVal bDefault As Boolean = False) As Boolean
            If Not moProps.ContainsKey(sName) Then Return bDefault
            Return DataTypeFunctions.gbCBool(moProps(sName))
        End Function

        Public Function dtProp(ByVal sName As String) As Date
            If Not moProps.ContainsKey(sName) Then Return Date.MinValue
            Return DataTypeFunctions.gdtCDate(moProps(sName))
        End Function

        Public Function oProp(ByVal sName As String) As Object
            Return Prop(sName)
        End Function

        Public Function vntProp(ByVal sName As String, Optional ByVal vntDefault As Object = Nothing) As Object
            If Not moProps.ContainsKey(sName) Then Return vntDefault
            Return moProps(sName)
        End Function

        ''' <summary>Names of all properties, in the order they were first set.</summary>
        Public Function gcolGetNames() As List(Of String)
            Return New List(Of String)(moProps.Keys)
        End Function

        Public Function gbClear() As Boolean
            moProps.Clear()
            Return True
        End Function

        ''' <summary>Copies every property of oSource into this object.</summary>
        Public Function gbNew(ByVal oSource As DynamicObject) As Boolean
            If oSource Is Nothing Then Return False
            For Each sName As String In oSource.gcolGetNames()
                moProps(sName) = oSource.Prop(sName)
            Next
            Return True
        End Function
    End Class

End Namespace
