Namespace Global.dorrador.Sys.Misc

    Public Module Enumerations

        ''' <summary>Modes of a CMS page request (query Mode) in which the layouts can be edited or maintained.</summary>
        Public Enum ASPCMSSiteMode
            Edit = 5
            Maintain = 6
        End Enum

    End Module

End Namespace
