Imports System.Configuration
Imports System.Configuration.Internal
Imports System.Reflection

''' <summary>
''' Makes the code under test read this test assembly's App.config (VbTests.dll.config). The console
''' runner with -noappdomain leaves the process on xunit.console.exe.config, so the configuration
''' system is switched to the test assembly's file once, before the first test reads a setting.
''' </summary>
Public NotInheritable Class TestConfig
    Private Shared ReadOnly Installed As Boolean = Install()

    ''' <summary>Call before a test reads settings; it installs the test configuration once.</summary>
    Public Shared Sub Use()
        If Not Installed Then Throw New InvalidOperationException("test configuration not installed")
    End Sub

    ''' <summary>Changes a setting of the test configuration, for the code that reads it next.</summary>
    Public Shared Sub SetAppSetting(name As String, value As String)
        Use()
        _cfg.AppSettings.Settings(name).Value = value
    End Sub

    Private Shared _cfg As Configuration

    Private Shared Function Install() As Boolean
        Dim path = GetType(TestConfig).Assembly.Location & ".config"
        If String.Equals(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, path, StringComparison.OrdinalIgnoreCase) Then Return True
        ' Mono's System.Web puts its own configuration system in place the first time it encodes text,
        ' so that happens first, and this one goes in after it.
        System.Web.HttpUtility.UrlEncode("a b")
        Dim cfg = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {.ExeConfigFilename = path}, ConfigurationUserLevel.None)
        _cfg = cfg
        Dim field = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic)
        field.SetValue(Nothing, New FileConfigSystem(cfg))
        Return True
    End Function

    Private Class FileConfigSystem
        Implements IInternalConfigSystem
        Private Shared ReadOnly RuntimeObject As MethodInfo = GetType(ConfigurationSection).GetMethod("GetRuntimeObject", BindingFlags.Instance Or BindingFlags.NonPublic)
        Private ReadOnly _cfg As Configuration

        Public Sub New(cfg As Configuration)
            _cfg = cfg
        End Sub

        Public ReadOnly Property SupportsUserConfig As Boolean Implements IInternalConfigSystem.SupportsUserConfig
            Get
                Return False
            End Get
        End Property

        Public Function GetSection(configKey As String) As Object Implements IInternalConfigSystem.GetSection
            Dim section = _cfg.GetSection(configKey)
            Return If(section Is Nothing, Nothing, RuntimeObject.Invoke(section, Nothing))
        End Function

        Public Sub RefreshConfig(sectionName As String) Implements IInternalConfigSystem.RefreshConfig
        End Sub
    End Class
End Class
