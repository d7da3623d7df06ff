Namespace Global.SqlUsers
    ''' <summary>
    ''' The connection strings of the practice database, read from ixmenex.json in the program's folder.
    ''' </summary>
    Public Class Connection
        Private Const SettingsFileName As String = "ixmenex.json"

        Public Shared Property MasterConnectionString As String
        Public Shared Property UserConnectionString As String
        ''' <summary>True when the practice's files are kept in the cloud rather than in DataStoragePath.</summary>
        Public Shared Property IsCloud As Boolean

        Private Class Settings
            Public Property Server As String
            Public Property Database As String
            Public Property UserId As String
            Public Property Password As String
            Public Property IsCloud As Boolean
        End Class

        Private Shared _settings As Settings

        ''' <summary>
        ''' (Re)reads ixmenex.json, sets MasterConnectionString and IsCloud, and hands the master string to
        ''' DAL.Properties.SlbeConnectionString.
        ''' </summary>
        Public Shared Sub InitializeMasterConnection()
            Dim fn = System.IO.Path.Combine(DAL.FileUtils.GetExecutingAssemblyLocation(), SettingsFileName)
            If Not System.IO.File.Exists(fn) Then Throw New System.IO.FileNotFoundException($"{SettingsFileName} not found", fn)
            _settings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Settings)(System.IO.File.ReadAllText(fn))
            IsCloud = _settings.IsCloud
            MasterConnectionString = BuildConnectionString(Nothing)
            DAL.Properties.SlbeConnectionString = MasterConnectionString
        End Sub

        ''' <summary>
        ''' Sets UserConnectionString for the given program. The settings file is read first if it has not been
        ''' read yet, or again when reload is True.
        ''' </summary>
        Public Shared Sub InitializeUserConnection(app As SlApps, reload As Boolean)
            If reload OrElse _settings Is Nothing Then InitializeMasterConnection()
            DAL.Properties.CurrentApp = app
            UserConnectionString = BuildConnectionString(app.ToString())
        End Sub

        Private Shared Function BuildConnectionString(applicationName As String) As String
            Dim csb As New System.Data.SqlClient.SqlConnectionStringBuilder With {
                .DataSource = _settings.Server,
                .InitialCatalog = _settings.Database,
                .UserID = _settings.UserId,
                .Password = _settings.Password
            }
            If Not String.IsNullOrEmpty(applicationName) Then csb.ApplicationName = applicationName
            Return csb.ConnectionString
        End Function
    End Class
End Namespace
