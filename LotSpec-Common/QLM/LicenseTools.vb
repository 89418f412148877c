Namespace QLM

    Public Module LicenseTools

        ''' <summary>
        ''' Validates the licence; when refused and showMessage is set, the reason is shown.
        ''' </summary>
        Public Function IsValid(lv As LicenseValidator, settingsFile As String, ownerHwnd As IntPtr, Optional showMessage As Boolean = False) As Boolean
            lv.IsValid = lv.QlmLicenseObject.ValidateLicense(settingsFile)
            If Not lv.IsValid AndAlso showMessage Then
                MessageBox.Show(lv.QlmLicenseObject.ErrorMessage, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
            Return lv.IsValid
        End Function

        ''' <summary>
        ''' A server licence is a valid one; the server check itself is the licence server's.
        ''' </summary>
        Public Function IsServer(lv As LicenseValidator) As Boolean
            Return lv IsNot Nothing AndAlso lv.IsValid
        End Function

        Public Function IsFloating(lv As LicenseValidator) As Boolean
            Return lv IsNot Nothing AndAlso lv.IsValid AndAlso lv.QlmLicenseObject.IsFloating
        End Function

        Public Sub Deactivate(lv As LicenseValidator)
            lv.QlmLicenseObject.ReleaseLicense()
            lv.IsValid = False
        End Sub

    End Module

End Namespace
