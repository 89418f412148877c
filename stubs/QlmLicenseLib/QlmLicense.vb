' Stand-in for the QLM licence library (QlmLicenseLib.dll). There is no licence server here:
' every validation is refused, no version is reported and no key is made.
Namespace QlmLicenseLib

    Public Class QlmLicense

        Public Property ProductID As Integer
        Public Property MajorVersion As Integer
        Public Property MinorVersion As Integer
        Public Property ErrorMessage As String = ""

        ''' <summary>
        ''' Refused: no licence can be validated without the licence server.
        ''' </summary>
        Public Function ValidateLicense(settingsFile As String) As Boolean
            ErrorMessage = "The licence could not be validated (no licence server)."
            Return False
        End Function

        Public Function IsFloating() As Boolean
            Return False
        End Function

        Public Sub ReleaseLicense()
        End Sub

        ''' <summary>
        ''' No newer version is known: returns "" and leaves the download and notes empty.
        ''' </summary>
        Public Function GetLatestVersion(webServiceUrl As String, productId As Integer, majorVersion As Integer, minorVersion As Integer,
                                         ByRef errorOrUrl As String, ByRef details As String, ByRef response As String) As String
            errorOrUrl = ""
            details = ""
            response = ""
            Return ""
        End Function

    End Class

End Namespace
