Namespace QLM

    ''' <summary>
    ''' Holds the licence object for the product settings file.
    ''' </summary>
    Public Class LicenseValidator
        Public Sub New(settingsFile As String)
            QlmLicenseObject = New QlmLicenseLib.QlmLicense
        End Sub

        Public ReadOnly Property QlmLicenseObject As QlmLicenseLib.QlmLicense
        Public Property IsValid As Boolean
    End Class

End Namespace
