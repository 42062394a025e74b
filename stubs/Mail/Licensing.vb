' Stand-in for Limilabs Mail.dll, written for this project on MailKit/MimeKit (not the vendor's code).
Namespace Limilabs.Mail.Licensing

    Public Enum LicenseStatus
        NoLicense
    End Enum

    ''' <summary>This stand-in carries no Limilabs licence and says so.</summary>
    Public NotInheritable Class LicenseHelper

        Private Sub New()
        End Sub

        Public Shared Function GetLicenseStatus() As LicenseStatus
            Return LicenseStatus.NoLicense
        End Function

    End Class

End Namespace
