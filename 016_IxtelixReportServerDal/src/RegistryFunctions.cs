/*
 * Reads and writes the module's settings in the per-user registry key
 * Software\IXTELIX\ReportServer under HKEY_CURRENT_USER. The stored values are two connection
 * strings and two provider names, a report path and a template number. For the connection strings
 * and providers, the main value and the report-data value sit side by side, and the
 * isRepDataConnStr flag picks which one is used. Getters open the key read-only and fall back to a
 * default ("", sqlClient or 0) when the key or value is missing; three of them also create the key
 * when it is absent. Setters open the key for writing, creating it if needed, and store the value.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.Win32;
using Microsoft.VisualBasic.CompilerServices;
using Ixtelix.ReportServer.Dal.My;
using Ixtelix.Data.Core;

namespace Ixtelix.ReportServer.Dal
{
    
    /// <summary>
    /// Funktionen, die die Registrierungseinstellungen für das Modul <see cref="N:Ixtelix.ReportServer.Dal">IXTELIX Report Server</see> schreiben und lesen.
    /// </summary>
    internal static class RegistryFunctions
    {
        
        #region Constants
        
        /// <summary>
        /// Path relative to HKEY_CURRENT_USER, so each Windows account the process runs under has
        /// its own settings.
        /// </summary>
        private const string constAppRegKeyPath = "Software\\IXTELIX\\ReportServer";
        /// <summary>
        /// Value names inside the key; the RepData names hold the report-data connection, the
        /// others the main connection.
        /// </summary>
        private const string constConnStrValueName = "ConnectionString";
        private const string constRepDataConnStrValueName = "RepDataConnectionString";
        private const string constProviderValueName = "Provider";
        private const string constRepDataProviderValueName = "RepDataProvider";
        private const string constRepPathValueName = "ReportPath";
        private const string constRepTemplateValueName = "TemplateNr";
        
        #endregion
        
        /// <summary>
        /// Lädt die Datenbankverbindungszeichenfolge für den ReportServerService aus dem Registry.
        /// </summary>
        /// <returns>Gibt die Verbindungszeichenfolge zur Datenbank zurück.</returns>
        public static string GetRepSrvConnStrFromRegistry(bool isRepDataConnStr = false)
        {
            Microsoft.Win32.RegistryKey regKeyAppRoot;
            string conn;
            // OpenSubKey without the writable flag opens read-only and returns null when the key
            // does not exist yet.
            regKeyAppRoot = Registry.CurrentUser.OpenSubKey(constAppRegKeyPath);

            // A using statement accepts a null key, so the null case below still reaches the
            // shared return.
            using (Microsoft.Win32.RegistryKey regKeyActive = regKeyAppRoot) {
                string _str_Conn = "";
                if ((regKeyActive != null)) {
                    if ((isRepDataConnStr)) {
                        _str_Conn = Conversions.ToString(regKeyActive.GetValue(constRepDataConnStrValueName, ""));
                    }
                    else {
                        _str_Conn = Conversions.ToString(regKeyActive.GetValue(constConnStrValueName, ""));
                    }
                }
                else {
                    // With no key present, the key is created empty and the method returns "" for
                    // either connection string.
                    Registry.CurrentUser.CreateSubKey(constAppRegKeyPath);
                }
                conn = _str_Conn;
            }
            return conn;
        }

        /// <summary>
        /// Setzt die Datenbankverbindungszeichenfolge für den ReportServerService in das Registry.
        /// </summary>
        /// <param name="connStr">Die Verbindungszeichenfolge zur Datenbank.</param>
        public static void SetRepSrvConnStrToRegistry(string connStr, bool isRepDataConnStr = false)
        {
            // CreateSubKey opens an existing key for writing or creates it, so the first save
            // works on a fresh profile.
            using (Microsoft.Win32.RegistryKey regKeyAppRoot = Registry.CurrentUser.CreateSubKey(constAppRegKeyPath, RegistryKeyPermissionCheck.Default))
            {
                if ((regKeyAppRoot != null))
                {
                    if ((isRepDataConnStr))
                    {
                        // The string is stored as-is; RegistryKey.SetValue throws
                        // ArgumentNullException when connStr is null.
                        regKeyAppRoot.SetValue(constRepDataConnStrValueName, connStr);
                    }
                    else
                    {
                        regKeyAppRoot.SetValue(constConnStrValueName, connStr);
                    }
                }
            }
        }

        /// <summary>
        /// Lädt den Datenbank-Provider für den ReportServerService aus dem Registry.
        /// </summary>
        /// <returns>Gibt den Datenbank-Provider zurück.</returns>
        public static Ixtelix.Data.Core.ProviderName GetRepSrvProviderFromRegistry(bool isRepDataConnStr = false)
        {
            Microsoft.Win32.RegistryKey regKeyAppRoot;
            regKeyAppRoot = Registry.CurrentUser.OpenSubKey(constAppRegKeyPath);

            using (Microsoft.Win32.RegistryKey regKeyActive = regKeyAppRoot) {
                // sqlClient is the result when the key is missing.
                ProviderName provider = ProviderName.sqlClient;
                if ((regKeyActive != null)) {
                    if ((isRepDataConnStr)) {
                        // A missing value reads as the text "sqlClient"; parsing ignores case, and
                        // an unparseable text leaves provider at the enum's zero value, because
                        // TryParse always assigns its out argument.
                        Enum.TryParse(Conversions.ToString(regKeyActive.GetValue(constRepDataProviderValueName, ProviderName.sqlClient.ToString())), true, out provider);
                        return provider;
                    }
                    else {
                        Enum.TryParse(Conversions.ToString(regKeyActive.GetValue(constProviderValueName, ProviderName.sqlClient.ToString())), true, out provider);
                        return provider;
                    }
                }
                else {
                    Registry.CurrentUser.CreateSubKey(constAppRegKeyPath);
                }
                return provider;
            }
        }

        /// <summary>
        /// Setzt den Datenbank-Provider für den ReportServerService in das Registry.
        /// </summary>
        /// <param name="provider">Der Datenbank-Provider.</param>
        public static void SetRepSrvProviderToRegistry(Ixtelix.Data.Core.ProviderName provider, bool isRepDataConnStr = false)
        {
            using (Microsoft.Win32.RegistryKey regKeyAppRoot = Registry.CurrentUser.CreateSubKey(constAppRegKeyPath, RegistryKeyPermissionCheck.Default))
            {
                if ((regKeyAppRoot != null))
                {
                    if ((isRepDataConnStr))
                    {
                        // Stored as the enum member name, which is the form the getter parses
                        // back.
                        regKeyAppRoot.SetValue(constRepDataProviderValueName, provider.ToString());
                    }
                    else
                    {
                        regKeyAppRoot.SetValue(constProviderValueName, provider.ToString());
                    }
                }
            }
        }
        
        /// <summary>
        /// Liest den Namen des Verzeichnisses, in dem die Berichte abgelegt werden, aus der Registry.
        /// </summary>
        /// <returns>Name des Berichtsverzeichnisses</returns>
        internal static string GetReportPathFromRegistry()
        {
            Microsoft.Win32.RegistryKey regKeyAppRoot;
            regKeyAppRoot = Registry.CurrentUser.OpenSubKey(constAppRegKeyPath);
            using (Microsoft.Win32.RegistryKey regKeyActive = regKeyAppRoot) {
                // Unlike the other getters, a missing key yields "" without creating the key.
                if (regKeyActive == null) {
                    return "";
                }
                // GetValue without a default returns null for a missing value; GetObjectValue does
                // not change a string.
                object repPath = RuntimeHelpers.GetObjectValue(regKeyActive.GetValue(constRepPathValueName));
                if (repPath == null) {
                    return "";
                }
                // Any stored kind becomes text, e.g. a DWord 5 reads back as "5".
                return repPath.ToString();
            }
        }
        
        /// <summary>
        /// Schreibt den Namen des Verzeichnisses, in dem die Berichte abgelegt werden, in die Registry.
        /// </summary>
        /// <param name="repPath">Name des Berichtsverzeichnisses</param>
        internal static void SetReportPathToRegistry(string repPath)
        {
            using (Microsoft.Win32.RegistryKey regKeyAppRoot = Registry.CurrentUser.CreateSubKey(constAppRegKeyPath, RegistryKeyPermissionCheck.Default))
            {
                if ((regKeyAppRoot != null))
                {
                    regKeyAppRoot.SetValue(constRepPathValueName, repPath);
                }
            }
        }
        
        
        /// <summary>
        /// Liest die Nummer der Berichtsvorlage aus der Registry.
        /// </summary>
        /// <returns>Nummer der Berichtsvorlage</returns>
        internal static int GetTemplateNrFromRegistry()
        {
            Microsoft.Win32.RegistryKey regKeyAppRoot;
            regKeyAppRoot = Registry.CurrentUser.OpenSubKey(constAppRegKeyPath);
            using (Microsoft.Win32.RegistryKey regKeyActive = regKeyAppRoot) {
                // First call on a fresh profile: creates the key, seeds TemplateNr = 0 as a DWord
                // through the key's full name, and returns 0.
                if (regKeyActive == null) {
                    Microsoft.Win32.RegistryKey newKey;
                    newKey = Registry.CurrentUser.CreateSubKey(constAppRegKeyPath);
                    if ((newKey != null)) {
                        Registry.SetValue(newKey.Name, constRepTemplateValueName, 0, Microsoft.Win32.RegistryValueKind.DWord);
                        return 0;
                    }
                }
                // A missing value gives 0; Conversions.ToInteger also turns a string value such as
                // "3" into 3.
                return Conversions.ToInteger(regKeyActive.GetValue(constRepTemplateValueName, 0));
            }
        }
        
        /// <summary>
        /// Schreibt die Nummer der Berichtsvorlage in die Registry.
        /// </summary>
        /// <param name="templateNr">Nummer der Berichtsvorlage</param>
        internal static void SetTemplateNrToRegistry(int templateNr)
        {
            using (Microsoft.Win32.RegistryKey regKeyAppRoot = Registry.CurrentUser.CreateSubKey(constAppRegKeyPath, RegistryKeyPermissionCheck.Default))
            {
                if ((regKeyAppRoot != null))
                {
                    // The static Registry.SetValue addresses the key by its full name (including
                    // the HKEY_CURRENT_USER root) and forces the DWord kind, which the getter
                    // reads back as an integer.
                    Registry.SetValue(regKeyAppRoot.Name, constRepTemplateValueName, templateNr, Microsoft.Win32.RegistryValueKind.DWord);
                }
            }
        }
    }
}
