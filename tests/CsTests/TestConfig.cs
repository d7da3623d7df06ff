/*
 * Replaces ConfigurationManager's private static configSystem with one that serves sections from
 * the test assembly's own .config file, so later reads such as ConfigurationManager.AppSettings
 * see the test settings. The swap happens at most once per process through the Lazy, and
 * RendavioTests triggers it by calling Use in its constructor.
 */
using System;
using System.Configuration;
using System.Configuration.Internal;
using System.Reflection;

namespace CsTests
{
    /// <summary>
    /// Makes the code under test read this test assembly's App.config (CsTests.dll.config), also when the console
    /// runner runs with -noappdomain and the process is on xunit.console.exe.config.
    /// </summary>
    internal static class TestConfig
    {
        private static readonly Lazy<bool> Installed = new Lazy<bool>(Install);

        internal static void Use() => _ = Installed.Value;

        private static bool Install()
        {
            var path = typeof(TestConfig).Assembly.Location + ".config";
            // If the domain is already configured from this file, ConfigurationManager reads it as
            // it is and nothing is swapped; the comparison ignores case.
            if (string.Equals(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, path, StringComparison.OrdinalIgnoreCase)) return true;
            var cfg = ConfigurationManager.OpenMappedExeConfiguration(new ExeConfigurationFileMap { ExeConfigFilename = path }, ConfigurationUserLevel.None);
            typeof(ConfigurationManager).GetField("configSystem", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, new FileConfigSystem(cfg));
            return true;
        }

        private sealed class FileConfigSystem : IInternalConfigSystem
        {
            private static readonly MethodInfo RuntimeObject = typeof(ConfigurationSection).GetMethod("GetRuntimeObject", BindingFlags.Instance | BindingFlags.NonPublic);
            private readonly Configuration _cfg;

            public FileConfigSystem(Configuration cfg) { _cfg = cfg; }

            public bool SupportsUserConfig => false;

            public object GetSection(string configKey)
            {
                var section = _cfg.GetSection(configKey);
                // GetRuntimeObject gives what ConfigurationManager.GetSection normally returns;
                // for appSettings, for example, that is a NameValueCollection rather than the
                // AppSettingsSection.
                return section == null ? null : RuntimeObject.Invoke(section, null);
            }

            /// <summary>
            /// Nothing is reloaded: sections keep coming from the Configuration opened in Install.
            /// </summary>
            public void RefreshConfig(string sectionName) { }
        }
    }
}
