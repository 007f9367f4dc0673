Imports System.Web

''' <summary>Request values of the pages that carry XML (dialog params): read without request validation.</summary>
Public Module PageParams

    ''' <summary>The posted value, else the query value; "" when neither is there.</summary>
    Public Function gsParam(ByVal oContext As HttpContext, ByVal sName As String) As String
        Dim sValue As String = oContext.Request.Unvalidated.Form(sName)
        If sValue Is Nothing Then sValue = oContext.Request.Unvalidated.QueryString(sName)
        Return If(sValue, "")
    End Function

End Module
