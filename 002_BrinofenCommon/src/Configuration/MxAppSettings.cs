/*
 * Reads typed settings from an in-memory copy of the appSettings collection. MxAppSettingsBase
 * keeps one shared MxSettingsProvider, built on first use, and every Get and Set method goes
 * through it, so assigning a new Provider redirects all later reads and writes. MxAppSettings
 * exposes each key as a static property that looks the value up again on every access.
 * ConfigurationHelper finds a custom section by a name taken from its type.
 */
using System;
using System.Collections.Specialized;
using System.Configuration;

namespace Brinofen.Configuration
{
    /// <summary>
    /// Where the settings are read from: a copy of the program's app.config appSettings, so that
    /// the Set...Value methods can change a value for the running process.
    /// </summary>
    public class MxSettingsProvider
    {
        /// <summary>
        /// The copy is taken once, when the provider is built, so later edits to the config file
        /// are not seen by this instance.
        /// </summary>
        public MxSettingsProvider() : this(new NameValueCollection(ConfigurationManager.AppSettings)) { }

        /// <summary>
        /// The given collection is stored as is, not copied, so the caller and the provider share
        /// it; a null collection makes every later Get or Set throw.
        /// </summary>
        public MxSettingsProvider(NameValueCollection appSettings)
        {
            AppSettings = appSettings;
        }

        public NameValueCollection AppSettings { get; private set; }
    }

    /// <summary>
    /// Typed access to the appSettings keys; a missing or unreadable value gives the fallback.
    /// </summary>
    public class MxAppSettingsBase
    {
        private static MxSettingsProvider _provider;

        public static MxSettingsProvider Provider
        {
            // Built lazily on the first read; setting Provider to null makes the next read build a
            // fresh copy of app.config again.
            get { return _provider ?? (_provider = new MxSettingsProvider()); }
            set { _provider = value; }
        }

        public static string GetStringValue(string key, string defaultValue)
        {
            // The indexer returns null only for an absent key, so a key that is present but blank
            // returns the blank text rather than defaultValue.
            return Provider.AppSettings[key] ?? defaultValue;
        }

        public static bool GetBooleanValue(string key, bool defaultValue)
        {
            bool value;
            // bool.TryParse accepts true or false in any letter case, with surrounding spaces;
            // "1", "yes", or a missing key (null) gives defaultValue.
            return bool.TryParse(Provider.AppSettings[key], out value) ? value : defaultValue;
        }

        public static int GetIntegerValue(string key, int defaultValue)
        {
            int value;
            // Parsed with the current culture's integer rules: "25" gives 25, while "25.0" or a
            // value beyond int range gives defaultValue.
            return int.TryParse(Provider.AppSettings[key], out value) ? value : defaultValue;
        }

        public static short GetShortValue(string key, short defaultValue)
        {
            short value;
            // Bounded to short: "40000" overflows and falls back to defaultValue.
            return short.TryParse(Provider.AppSettings[key], out value) ? value : defaultValue;
        }

        public static void SetStringValue(string key, string value)
        {
            // Adds the key when absent and replaces all its values when present; the change lives
            // only in this process's copy.
            Provider.AppSettings[key] = value;
        }

        public static void SetBooleanValue(string key, bool value)
        {
            // bool.ToString writes "True" or "False", which GetBooleanValue parses back.
            SetStringValue(key, value.ToString());
        }

        public static void SetIntegerValue(string key, int value)
        {
            SetStringValue(key, value.ToString());
        }

        public static void SetShortValue(string key, short value)
        {
            SetStringValue(key, value.ToString());
        }
    }

    /// <summary>
    /// The settings the shared library and the tasks read, each under the key of its own name.
    /// </summary>
    public class MxAppSettings : MxAppSettingsBase
    {
        /// <summary>
        /// Each property reads its key on every access, so a SetStringValue or a replaced Provider
        /// takes effect on the next read.
        /// </summary>
        public static string ConnectionString { get { return GetStringValue("ConnectionString", ""); } }
        public static string RenletecConnectionString { get { return GetStringValue("RenletecConnectionString", ""); } }
        public static string JirehConnectionString { get { return GetStringValue("JirehConnectionString", ""); } }
        public static string ReportDBName { get { return GetStringValue("ReportDBName", ""); } }
        public static string ReportPortalDomain { get { return GetStringValue("ReportPortalDomain", ""); } }
        public static string ReportPortalNtGroup { get { return GetStringValue("ReportPortalNtGroup", ""); } }
        public static string CubeSecurityHosts { get { return GetStringValue("CubeSecurityHosts", ""); } }
        public static string JDEDir { get { return GetStringValue("JDEDir", ""); } }
        public static string SyscoAckDir { get { return GetStringValue("SyscoAckDir", ""); } }
        public static string StockTakeFileDir { get { return GetStringValue("StockTakeFileDir", ""); } }
        /// <summary>
        /// An absent key gives the system temp folder.
        /// </summary>
        public static string TempReportFolder { get { return GetStringValue("TempReportFolder", System.IO.Path.GetTempPath()); } }
        public static string ReportFilePath { get { return GetStringValue("ReportFilePath", ""); } }
        /// <summary>WinZip's command line; a relative path is taken from the program's folder.</summary>
        public static string WinZipPath { get { return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, GetStringValue("WinZipPath", @"C:\Program Files\winzip\wzzip.exe")); } }
        public static string InternalServiceBaseUrl { get { return GetStringValue("InternalServiceBaseUrl", ""); } }
        public static string SMSUser { get { return GetStringValue("SMSUser", ""); } }
        public static string SMSPassword { get { return GetStringValue("SMSPassword", ""); } }
        public static string SmtpServer { get { return GetStringValue("SmtpServer", "localhost"); } }
        /// <summary>
        /// An absent or non-numeric SmtpPort gives 25.
        /// </summary>
        public static int SmtpPort { get { return GetIntegerValue("SmtpPort", 25); } }
        public static string SmtpFrom { get { return GetStringValue("SmtpFrom", "DoNotReply@notifications.example"); } }
        public static string LoyaltyEmailFrom { get { return GetStringValue("LoyaltyEmailFrom", "loyalty@localhost"); } }
        public static string SAPExportDir { get { return GetStringValue("SAPExportDir", ""); } }
        /// <summary>
        /// Off unless the key parses as true.
        /// </summary>
        public static bool IncidentLoggingEnabled { get { return GetBooleanValue("IncidentLoggingEnabled", false); } }
        public static string IncidentLoggingEntityFilter { get { return GetStringValue("IncidentLoggingEntityFilter", ""); } }
        public static string IncidentLoggingEmailNotification { get { return GetStringValue("IncidentLoggingEmailNotification", ""); } }
        /// <summary>
        /// Tells an absent key apart from one present with an empty value, which the property above
        /// cannot do because both read back the same there.
        /// </summary>
        public static bool IncidentLoggingEmailNotification_KeyExists { get { return Provider.AppSettings["IncidentLoggingEmailNotification"] != null; } }
        public static string ServicePointTLDPath { get { return GetStringValue("ServicePointTLDPath", ""); } }
    }

    public static class ConfigurationHelper
    {
        /// <summary>
        /// The section of type T under the name of its type without "ConfigurationSection"
        /// (WorkManagerConfigurationSection is read from &lt;WorkManager&gt;), or null.
        /// </summary>
        public static T GetSection<T>() where T : ConfigurationSection
        {
            // Replace removes every occurrence of the text, not only a trailing one.
            var name = typeof(T).Name.Replace("ConfigurationSection", "");
            // The as cast yields null both when the section is missing and when it is declared
            // with another type.
            return ConfigurationManager.GetSection(name) as T;
        }
    }
}
