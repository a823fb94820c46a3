Imports ProspectDirector.Core.Licensing

Namespace Licensing

    ''' <summary>
    ''' Reads a limit from the host's licence; the licensed feature is named after the validator T.
    ''' </summary>
    Friend MustInherit Class LicenseValidator(Of T)

        Friend Shared Function HasUnlimited() As Boolean
            Return HostLicense.IsUnlimited(GetType(T).Name)
        End Function

        Friend Shared Function GetMax() As Integer
            Return HostLicense.GetLimit(GetType(T).Name)
        End Function

    End Class

    ''' <summary>How many templates a package may import.</summary>
    Friend NotInheritable Class MaxTemplateValidator : Inherits LicenseValidator(Of MaxTemplateValidator)
    End Class

    ''' <summary>How many mappings (translations) a package may import.</summary>
    Friend NotInheritable Class MaxTranslationValidator : Inherits LicenseValidator(Of MaxTranslationValidator)
    End Class

End Namespace
