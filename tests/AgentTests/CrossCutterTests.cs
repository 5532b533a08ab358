/*
 * Tests ConfigReader's layered registry lookup and typed parsing, Logger's default log file, and
 * Logging's level filter and file rollover, writing real values under HKEY_LOCAL_MACHINE and
 * HKEY_CURRENT_USER. xUnit calls Dispose after each test, removing those values so the next test
 * starts from the defaults.
 */
using System;
using System.IO;
using GARRADEX.PeldevioCrossCutter;
using Microsoft.Win32;
using Xunit;

namespace AgentTests
{
    public class CrossCutterTests : IDisposable
    {
        static readonly ConfigurationKeys Key = ConfigurationKeys.ToolTipDurationInSeconds;

        /// <summary>
        /// DeleteValue with false ignores a missing value, and ?. skips a key that does not exist,
        /// so cleanup works however far the test got. The user-key names are the three values the
        /// tests write through Set.
        /// </summary>
        public void Dispose()
        {
            foreach (var path in new[] { DefaultSettings.AgentPolicyKey, DefaultSettings.AgentSoftwareKey })
                Registry.LocalMachine.OpenSubKey(path, true)?.DeleteValue(Key.ToString(), false);
            using (var user = Registry.CurrentUser.OpenSubKey(DefaultSettings.AgentUserKey, true))
                foreach (var name in new[] { Key.ToString(), ConfigurationKeys.ProcessesToKill.ToString(), ConfigurationKeys.CardRemovalCheck.ToString() })
                    user?.DeleteValue(name, false);
        }

        static void SetMachine(string path, string value)
        {
            using (var key = Registry.LocalMachine.CreateSubKey(path))
                key.SetValue(Key.ToString(), value);
        }

        [Fact]
        public void SettingComesFromPolicyThenMachineThenUserThenDefault()
        {
            // The default is 5. Each later write goes to a higher level and must win: user 7, then
            // machine 8, then policy 9.
            Assert.Equal("5", ConfigReader.GetString(Key));
            ConfigReader.Set(Key, "7");
            Assert.Equal(7, ConfigReader.GetInt32(Key));
            SetMachine(DefaultSettings.AgentSoftwareKey, "8");
            Assert.Equal(8, ConfigReader.GetInt32(Key));
            SetMachine(DefaultSettings.AgentPolicyKey, "9");
            Assert.Equal(9, ConfigReader.GetInt32(Key));
        }

        [Fact]
        public void TypedReadsParseTheStoredText()
        {
            ConfigReader.Set(Key, "-3");
            Assert.Equal(-3, ConfigReader.GetInt32(Key));
            // A negative stored number reads as 0 when read unsigned, not as an exception.
            Assert.Equal(0u, ConfigReader.GetUInt32(Key));
            ConfigReader.Set(Key, "90");
            Assert.Equal(TimeSpan.FromSeconds(90), ConfigReader.GetTimeSpan(Key));
            ConfigReader.Set(Key, "yes");
            // Only text that parses as a boolean, in any letter case, is true: "yes" reads as
            // false, and as the integer 0.
            Assert.False(ConfigReader.GetBool(Key));
            Assert.Equal(0, ConfigReader.GetInt32(Key));
            ConfigReader.Set(Key, "TRUE");
            Assert.True(ConfigReader.GetBool(Key));
            // Semicolons and line breaks both split the list, and empty entries are dropped, so
            // "a;b\r\nc;" gives three items.
            ConfigReader.Set(ConfigurationKeys.ProcessesToKill, "a;b\r\nc;");
            Assert.Equal(new[] { "a", "b", "c" }, ConfigReader.GetStringArray(ConfigurationKeys.ProcessesToKill));
        }

        [Fact]
        public void SetStoresBooleansAsDWordAndRejectsOtherTypes()
        {
            // A bool is stored as a DWORD 0 or 1, which the registry returns as an int; an int
            // argument throws NotImplementedException.
            ConfigReader.Set(ConfigurationKeys.CardRemovalCheck, false);
            using (var user = Registry.CurrentUser.OpenSubKey(DefaultSettings.AgentUserKey))
                Assert.Equal(0, user.GetValue(ConfigurationKeys.CardRemovalCheck.ToString()));
            Assert.False(ConfigReader.GetBool(ConfigurationKeys.CardRemovalCheck));
            Assert.Throws<NotImplementedException>(() => ConfigReader.Set(Key, 3));
        }

        [Fact]
        public void InitialiseWritesTheDefaultLogFile()
        {
            string file = Environment.ExpandEnvironmentVariables(DefaultSettings.LoggingFileName);
            Logger.Initialise();
            Logger.LogData(System.Diagnostics.TraceEventType.Warning, EventId.SessionElapsed, "initialised");
            Assert.Contains("Warning: SessionElapsed: initialised", File.ReadAllText(file));
            // The overload taking an exception logs at Error level with an "Error occurred:"
            // prefix.
            Logger.LogData(EventId.SessionElapsed, "WaitForConnection failed", new InvalidOperationException());
            Assert.Contains("Error: Error occurred: WaitForConnection failed", File.ReadAllText(file));
        }

        [Fact]
        public void LoggingFiltersByLevelAndWrapsTheFile()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "test.log");
            var log = new Logging(MessageType.Error, MessageType.Warning, "test", "test", file, 1);
            log.Log(MessageType.Information, "dropped");
            log.Log(MessageType.Warning, "kept {0}", "\u0007x");
            string text = File.ReadAllText(file);
            Assert.DoesNotContain("dropped", text);
            Assert.Contains("Warning: kept x", text);

            // With 1 as the last constructor argument, one 1100-character message is enough for
            // the next write to move the file to file + ".old" and start a new file that holds
            // "after wrap".
            log.Log(MessageType.Error, new string('e', 1100));
            log.Log(MessageType.Error, "after wrap");
            Assert.True(File.Exists(file + ".old"));
            Assert.DoesNotContain("after wrap", File.ReadAllText(file + ".old"));
            Assert.Contains("after wrap", File.ReadAllText(file));
        }
    }
}
