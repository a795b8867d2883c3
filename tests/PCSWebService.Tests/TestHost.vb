Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Makes a PCSWebServices instance as ASP.NET would for a request from 127.0.0.1, with
''' HttpContext.Current set, since LogAccess reads the caller's address from it.
''' </summary>
Friend Module TestHost

    Private ReadOnly ms_blnSettingsLoaded As Boolean = LoadSettings()

    ''' <summary>
    ''' Mono's settings provider reads only the runner's own config file, so the values of the
    ''' tests' config are copied into My.Settings.
    ''' </summary>
    Private Function LoadSettings() As Boolean
        Dim cssSection = CType(ConfigurationManager.GetSection("applicationSettings/PCSWebService.My.MySettings"), ClientSettingsSection)
        For Each seSetting As SettingElement In cssSection.Settings
            Global.PCSWebService.My.MySettings.Default(seSetting.Name) = seSetting.Value.ValueXml.InnerText
        Next
        Return True
    End Function

    ''' <summary>
    ''' My.Settings with the tests' values; reading the field first has them loaded.
    ''' </summary>
    Friend Function Settings() As Global.PCSWebService.My.MySettings
        If Not ms_blnSettingsLoaded Then Throw New InvalidOperationException("The tests' settings are not loaded.")
        Return Global.PCSWebService.My.MySettings.Default
    End Function

    Friend Function NewService() As PCSWebServices
        Settings()
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("/", Path.GetTempPath(), "PCSWebServices.asmx", "", New StringWriter()))
        Return New PCSWebServices()
    End Function

    ''' <summary>
    ''' Runs a statement on database PCS, or SMS, to set up or read back a test's rows.
    ''' </summary>
    Friend Function RunSql(strSql As String, Optional blnSMS As Boolean = False) As Object
        Using scConnection As New SqlConnection(If(blnSMS, Settings().ConnectionStringSMS, Settings().ConnectionString))
            scConnection.Open()
            Using cmd As New SqlCommand(strSql, scConnection)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Friend Sub SetConfig(strKey As String, strValue As String)
        RunSql("DELETE FROM CONFIG WHERE fldConfigKey = '" & strKey & "'")
        RunSql("INSERT INTO CONFIG (fldConfigKey, fldConfigValue) VALUES ('" & strKey & "', '" & strValue & "')")
    End Sub

    Friend Function LogText() As String
        Dim strFile As String = Path.Combine(Settings().LogPath, "Log.log")
        Return If(File.Exists(strFile), File.ReadAllText(strFile), "")
    End Function

End Module
