Imports System.Collections.Generic

Namespace Global.dorrador.Sys.Tools

    ''' <summary>
    ''' A bag of named values (names case-insensitive). Typed readers convert leniently; a missing
    ''' property reads as Nothing / "" / 0 / False / Date.MinValue or the default given (dtProp: also a NULL one).
    ''' </summary>
    Public Class DynamicObject
        Implements System.Collections.IEnumerable

        Private moProps As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Sets a property (o.Prop(n) = v). Read, it gives a handle whose Value reads and writes the
        ''' property, so o.Prop(n).Value = v works as well.
        ''' </summary>
        Default Public Property Prop(ByVal sName As String) As Object
            Get
                Return New DynamicObjectProperty(Me, sName)
            End Get
            Set(ByVal value As Object)
                If TypeOf value Is DynamicObjectProperty Then value = DirectCast(value, DynamicObjectProperty).vntValue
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

        Public Function dtProp(ByVal sName As String, Optional ByVal dtDefault As Date = Nothing) As Date
            If Not moProps.ContainsKey(sName) OrElse moProps(sName) Is Nothing OrElse TypeOf moProps(sName) Is DBNull Then Return dtDefault
            Return DataTypeFunctions.gdtCDate(moProps(sName))
        End Function

        ''' <summary>The accessor forms o.get_lProp(n, default) ... that files call directly.</summary>
        Public Function get_lProp(ByVal sName As String, ByVal lDefault As Integer) As Integer
            Return lProp(sName, lDefault)
        End Function

        Public Function get_sProp(ByVal sName As String, ByVal sDefault As String) As String
            Return sProp(sName, sDefault)
        End Function

        Public Function get_cProp(ByVal sName As String, ByVal cDefault As Decimal) As Decimal
            Return cProp(sName, cDefault)
        End Function

        Public Function get_dtProp(ByVal sName As String, ByVal dtDefault As Date) As Date
            Return dtProp(sName, dtDefault)
        End Function

        ''' <summary>For Each over the properties (DynamicObjectProperty), in the order they were first set.</summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Dim colProps As New List(Of DynamicObjectProperty)
            For Each sName As String In moProps.Keys
                colProps.Add(New DynamicObjectProperty(Me, sName))
            Next
            Return colProps.GetEnumerator()
        End Function

        ''' <summary>Removes a property; For Each walks a copy, so this may run inside the loop.</summary>
        Public Function gbRemoveProperty(ByVal sName As String) As Boolean
            Return moProps.Remove(sName)
        End Function

        Public Function oProp(ByVal sName As String) As Object
            Return vntProp(sName)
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
                moProps(sName) = oSource.vntProp(sName)
            Next
            Return True
        End Function
    End Class

    ''' <summary>One property of a DynamicObject: its name and its value (read and written through).</summary>
    Public Class DynamicObjectProperty
        Private moOwner As DynamicObject

        Public ReadOnly Property sName As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal oOwner As DynamicObject, ByVal sPropName As String)
            moOwner = oOwner
            sName = sPropName
        End Sub

        Public Property Value As Object
            Get
                Return moOwner.vntProp(sName)
            End Get
            Set(ByVal value As Object)
                moOwner.Prop(sName) = value
            End Set
        End Property

        Public ReadOnly Property vntValue As Object
            Get
                Return moOwner.vntProp(sName)
            End Get
        End Property
    End Class

    ''' <summary>The accessor form o.set_Prop(n, v) that files call directly.</summary>
    Public Module DynamicObjectExtensions
        <System.Runtime.CompilerServices.Extension()>
        Public Sub set_Prop(ByVal oObject As DynamicObject, ByVal sName As String, ByVal vntValue As Object)
            oObject.Prop(sName) = vntValue
        End Sub
    End Module

End Namespace
