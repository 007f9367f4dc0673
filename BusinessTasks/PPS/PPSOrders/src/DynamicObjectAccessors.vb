''' <summary>
''' The accessor form o.set_Prop(n, v) for the files of this part that import nothing from
''' dorrador.Sys.Tools (the framework's extension is only seen where that namespace is imported).
''' </summary>
Friend Module DynamicObjectAccessors

    <System.Runtime.CompilerServices.Extension()>
    Friend Sub set_Prop(ByVal oObject As dorrador.Sys.Tools.DynamicObject, ByVal sName As String, ByVal vntValue As Object)
        oObject.Prop(sName) = vntValue
    End Sub

End Module
