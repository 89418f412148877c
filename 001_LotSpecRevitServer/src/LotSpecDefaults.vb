''' <summary>
''' Holds the shared application identifier and GUID strings as public, writable module fields.
''' </summary>
Public Module LotSpecDefaults
    Public LotSpecAppId As String = "YOUR-APP-ID"
    Public LotSpecGuid As String = "00000000-0000-0000-0000-000000000000"
End Module
