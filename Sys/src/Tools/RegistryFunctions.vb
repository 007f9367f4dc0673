Imports Microsoft.Win32

Namespace Global.dorrador.Sys.Tools

    ''' <summary>
    ''' Registry access of the program: keys lie below Software\dorrador of the machine
    ''' (bMachine) or of the current user. Under Mono this is Mono's own registry.
    ''' </summary>
    Public Module RegistryFunctions

        Public Const gsRegistryRoot As String = "Software\dorrador"

        Private Function moRoot(ByVal bMachine As Boolean) As RegistryKey
            If bMachine Then Return Registry.LocalMachine
            Return Registry.CurrentUser
        End Function

        ''' <summary>Reads a string value; False (and sValue = sDefault) when the key or value is missing.</summary>
        Public Function gbGetRegistryValueString(ByVal sKey As String, ByVal sName As String, ByRef sValue As String, ByVal bMachine As Boolean, Optional ByVal sDefault As String = "") As Boolean
            sValue = sDefault
            Try
                Using oKey As RegistryKey = moRoot(bMachine).OpenSubKey(gsRegistryRoot & "\" & sKey)
                    If oKey Is Nothing Then Return False
                    Dim vntValue As Object = oKey.GetValue(sName)
                    If vntValue Is Nothing Then Return False
                    sValue = CStr(vntValue)
                    Return True
                End Using
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Writes a string value, creating the key when it is missing.</summary>
        Public Function gbSetRegistryValueString(ByVal sKey As String, ByVal sName As String, ByVal sValue As String, ByVal bMachine As Boolean) As Boolean
            Try
                Using oKey As RegistryKey = moRoot(bMachine).CreateSubKey(gsRegistryRoot & "\" & sKey)
                    oKey.SetValue(sName, sValue)
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

    End Module

End Namespace
