Imports System.Configuration
Imports System.Reflection

''' <summary>
''' Settings live in appSettings of this assembly's own .config file beside the DLL, reopened on
''' every call. Keys are never added: reading or saving a missing key throws.
''' </summary>
Public Module ServerTools

    ''' <summary>
    ''' Return value of setting specified.
    ''' </summary>
    Public Function GetSetting(name As String) As String
        ' Get the current configuration file.
        Dim config As Configuration =
            ConfigurationManager.OpenExeConfiguration(Assembly.GetExecutingAssembly().Location)

        ' Read the Application Setting.
        Return config.AppSettings.Settings(name).Value
    End Function
    ''' <summary>
    ''' Save the value of a setting.
    ''' </summary>
    Public Sub SaveSetting(name As String, val As String)
        ' Get the current configuration file.
        Dim config As Configuration =
           ConfigurationManager.OpenExeConfiguration(Assembly.GetExecutingAssembly().Location)

        ' Set the Application Setting.
        config.AppSettings.Settings(name).Value = val

        ' Save the changes in App.config file.
        config.Save()
    End Sub

    ''' <summary>
    ''' Forward on Idle event to the host.
    ''' </summary>
    Public Sub OnIdle(sender As Object, e As EventArgs)
        ExtApp.thisApp.ExecuteIdleSolve()
    End Sub

End Module
