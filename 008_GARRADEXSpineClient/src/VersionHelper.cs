/*
 * Builds the GAC version string. Major and minor come from the configured GACVersion setting when
 * it supplies them, otherwise from this assembly's version. Build and revision always come from
 * the assembly.
 */
using System;
using System.Text;
using GARRADEX.PeldevioCrossCutter;
using System.Reflection;
namespace GARRADEX.SpineClient
{
    public static class VersionHelper
    {
        public static string GetGacVersion()
        {
            // Empty parts are dropped, so "5..2" counts as two parts, "5" and "2".
            string[] versions = ConfigReader.GetString(ConfigurationKeys.GACVersion).Split(".".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

            var spineClientVersion = Assembly.GetExecutingAssembly().GetName().Version;

            string gasMajorVersion = versions.Length >= 1 ? versions[0] : spineClientVersion.Major.ToString();

            string gasMinorVersion = versions.Length >= 2 ? versions[1] : spineClientVersion.Minor.ToString();
            
            string gacFullVersion = string.Format("{0}. {1}. {2}. {3}", gasMajorVersion, gasMinorVersion, spineClientVersion.Build, spineClientVersion.Revision);

            return gacFullVersion;
        }
    }
}
