Imports System.Windows.Interop
Imports LotSpec.Common.QLM

Namespace Views

    ''' <summary>
    ''' Shows the version and the licence state. IsValid is the state LicenseTools reports when the
    ''' window opens; the window itself never changes it.
    ''' </summary>
    Public Class About
        ''' <summary>
        ''' The constructor keeps these values so that validation can run in Window_Loaded, once the
        ''' window exists.
        ''' </summary>
        Private ReadOnly lv As LicenseValidator
        Private ReadOnly qlmSettingsFilePath As String
        Private ReadOnly showMessage As Boolean

        Public Property IsValid As Boolean

        Public Sub New(lv As LicenseValidator, version As String, qlmSettingsFilePath As String, releaseNotesUrl As String, showMessage As Boolean)
            InitializeComponent()
            Me.lv = lv
            Me.qlmSettingsFilePath = qlmSettingsFilePath
            Me.showMessage = showMessage
            tbVersion.Text = "Version " & version
            If String.IsNullOrEmpty(releaseNotesUrl) Then
                tbReleaseNotes.Visibility = Visibility.Collapsed
            Else
                ' A non-empty value must be an absolute URI, because this Uri constructor rejects
                ' relative ones.
                hlReleaseNotes.NavigateUri = New Uri(releaseNotesUrl)
            End If
        End Sub

        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            ' Validation runs on every load. With showMessage set, a refused licence also shows a
            ' message box before the text is written.
            IsValid = LicenseTools.IsValid(lv, qlmSettingsFilePath, New WindowInteropHelper(Me).Handle, showMessage)
            If IsValid Then
                ' The floating check runs only after validation succeeded, since IsFloating also
                ' requires IsValid.
                tbLicence.Text = "Licensed" & If(LicenseTools.IsFloating(lv), " (floating)", "")
            Else
                tbLicence.Text = "Not licensed. " & lv.QlmLicenseObject.ErrorMessage
            End If
        End Sub

        Private Sub ReleaseNotes_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
            ' The link opens in the shell's default handler. Setting Handled stops the hyperlink
            ' from navigating by itself.
            Process.Start(e.Uri.AbsoluteUri)
            e.Handled = True
        End Sub
    End Class

End Namespace
