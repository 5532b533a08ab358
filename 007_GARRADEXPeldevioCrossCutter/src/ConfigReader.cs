/*
 * Reads settings by the name of their enum key, looking in three registry locations first and then
 * falling back to the DefaultSettings resource. Every typed getter parses the string from
 * GetString, so a missing or unreadable value becomes 0, false, an empty array or a zero span.
 * Writes go only to the current user's agent key, which is created on first need, and only string
 * and bool values are accepted. Reads check the machine keys before the user key, so a name
 * present in either machine key hides whatever Set writes.
 */
using System;
using System.Text;
using GARRADEX.PeldevioCrossCutter;
using Microsoft.Win32;

namespace GARRADEX.PeldevioCrossCutter
{
    /// <summary>
    /// Provides access to config settings from the registry and the config file
    /// </summary>
    public static class ConfigReader
    {
        /// <summary>
        /// Retrieves a string value from the configuration
        /// </summary>
        /// <param name="configurationKey">the key of the string to retrieve</param>
        /// <returns>the string's value</returns>
        public static string GetString(ConfigurationKeys configurationKey)
        {       
            // Any registry value found in the three locations wins over the resource default, even
            // if that value is an empty string.
            object registryValue = GetRegistryValue(configurationKey.ToString());
            if (registryValue != null)
            {
                return registryValue.ToString();
            }
            try
            {
                // The resource is looked up by the enum member name; a name that is absent yields
                // null, which the next line turns into an empty string.
                string value = DefaultSettings.ResourceManager.GetString(configurationKey.ToString());
               return string.IsNullOrEmpty(value) ? string.Empty : value;
            }
            catch (Exception ex)
            {
                // Logger.LogData only writes to the console until Logger.Initialise has run, and
                // Initialise itself reads its settings through this method.
                Logger.LogData(System.Diagnostics.TraceEventType.Error,
                    EventId.ConfigReaderGetConfigurationValue,
                    ("Unable to retrieve setting (" + configurationKey.ToString()
                    + ") from eith Registry or DefaultSettings: " + ex.Message));
            }

            return string.Empty;
        }

        /// <summary>
        /// Retrieves a string value from the configuration convert to an integer
        /// </summary>
        /// <param name="configurationKey">the key of the string to retrieve</param>
        /// <returns>the integer value</returns>
        public static int GetInt32(ConfigurationKeys configurationKey)
        {
            int result;
            // A missing or non-numeric value yields 0: "12" gives 12, but "12s" or "" gives 0.
            if (!int.TryParse(GetString(configurationKey), out result))
            {
                return 0;
            }
            return result;
        }
        
        public static UInt32 GetUInt32(ConfigurationKeys configurationKey)
        {
            UInt32 result;
            // The parse is unsigned, so "-5" fails just like text does and yields 0.
            if (!uint.TryParse(GetString(configurationKey), out result))
            {
                return 0;
            }
            return result;
        }
        public static string[] GetStringArray(ConfigurationKeys configurationKey)
        {
            string values = GetString(configurationKey);
            // Splits on carriage return, line feed and semicolon and drops empty pieces, so
            // "a;b\r\n;c" becomes the three items a, b and c.
            if (!string.IsNullOrEmpty(values))
                return values.Split("\r\n;".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

            return new string[0];
        }

        public static bool GetBool(ConfigurationKeys configurationKey)
        {
            // Only "true" in any case, or exactly "1", counts as true. The "1" matches the DWord
            // that Set stores for true, because a registry integer comes back through ToString as
            // "1".
            string value = GetString(configurationKey);
            return value.Equals(bool.TrueString, StringComparison.InvariantCultureIgnoreCase)
                || value.Equals("1");
        }

        public static TimeSpan GetTimeSpan(ConfigurationKeys configurationKey)
        {
            // The value is in whole seconds: 90 gives 00:01:30, and an unparseable value gives
            // TimeSpan.Zero.
            return new TimeSpan(0, 0, GetInt32(configurationKey));
        }

        public static void Set(ConfigurationKeys configurationKey, object value)
        {
            // The switch uses the lowercased full name of the runtime type, so only strings and
            // booleans are stored. Any other type is logged and then throws
            // NotImplementedException.
            switch (value.GetType().ToString().ToLower())
            {
                case "system.string":
                    SetRegistryValue(configurationKey.ToString(), value, RegistryValueKind.String);
                    break;

                case "system.boolean":
                    // Booleans are stored as DWord 1 or 0, which GetBool reads back through its
                    // "1" comparison.
                    SetRegistryValue(configurationKey.ToString(), (((bool)value).Equals(true) ? 1 : 0), RegistryValueKind.DWord);
                    break;
                default:
                    Logger.LogData(System.Diagnostics.TraceEventType.Verbose,
                     EventId.ConfigReaderSetConfigurationValue,
                     "ConfigReader set failed: NotImplemented for data type " + value.GetType().ToString());

                    throw new NotImplementedException();                    

            }
        }

        #region Registry Methods
        /// <summary>
        /// Looks up a value in the policy, machine and user registry keys, in that order
        /// </summary>
        /// <param name="key">the value name to search for</param>
        /// <returns>the registry value</returns>
        static object GetRegistryValue(string key)
        {
            // The first non-null result wins, in the order policy key, software key, user key.
            object value;

            // Check the policy key in LocalMachine
            value = GetValue(RegistryHive.LocalMachine, DefaultSettings.AgentPolicyKey, key, null);
            if (value == null)
            {
                // Check the agent software key in LocalMachine 
                value = GetValue(RegistryHive.LocalMachine, DefaultSettings.AgentSoftwareKey, key, null);

                if (value == null)
                {
                    // Check the agent user key in CurrentUser
                    value = GetValue(RegistryHive.CurrentUser, DefaultSettings.AgentUserKey, key, null);
                }
            }
            return value;
        }

        private static object GetValue(RegistryHive hive, string key, string valueName, object defaultValue)
        {
            object result = null;
            // The subkey is opened read-only in the default registry view; if the key is missing,
            // result stays null.
            using (RegistryKey subKey = RegistryKey.OpenBaseKey(hive, RegistryView.Default).OpenSubKey(key))
            {
                if (subKey != null)
                {
                    // Value names are compared case-insensitively, and a value is read only when a
                    // matching name is listed. An absent name therefore returns null rather than
                    // defaultValue.
                    foreach (string s in subKey.GetValueNames())
                    {
                        if (s.Equals(valueName, StringComparison.InvariantCultureIgnoreCase))
                        {
                            //found value - now retrieve
                            result = subKey.GetValue(valueName, defaultValue);
                        }
                        
                    }
                }
            }
            
            return result;
        }

        static void SetRegistryValue(string key, object value, RegistryValueKind kind)
        {
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose,
                EventId.ConfigReaderSetConfigurationValue,
                "ConfigReader SetConfigurationValue for key " + key);
            // keyCreated allows only one creation attempt. After the key is created, continue
            // reopens it. If creation failed, or the key still cannot be opened, the pass ends at
            // break without writing anything.
            bool keyCreated = false;
            while(true)
            {
                using (RegistryKey subKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(DefaultSettings.AgentUserKey, true))
                {
                    if(subKey == null && !keyCreated)
                    {
                        try
                        {
                            // no key - create default and set flag to prevent looping
                            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(DefaultSettings.AgentUserKey);
                            keyCreated = true;
                            continue;
                        }
                        catch(Exception ex)
                        {
                            // A failure to create the key is only logged; execution falls through
                            // to the null check, so nothing is written.
                            Logging.StaticLog.Log(MessageType.Warning,
                                                    ex,
                                                    "Error creating user key");
                        }
                    }
                    if(subKey != null)
                    {
                        subKey.SetValue(key, value, kind);
                    }
                }
                break;
            }
            
        }
        #endregion
    }
}
