using System;
using System.Security;
using Microsoft.VisualBasic.CompilerServices;
using System.IO;
using Ixtelix.Data.Core;

namespace Ixtelix.ReportServer.Dal
{
    /// <summary>
    /// Erweiterungen aus dem Modul <see cref="N:Ixtelix.ReportServer.Dal">IXTELIX Report Server</see>.
    /// </summary>
    internal static class Extensions
    {

        #region Constants

        /// <summary>
        /// Shared for all users (ProgramData), unlike the per-user registry settings.
        /// </summary>
        internal static string LogDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Ixtelix", "ReportServer", "Log");

        #endregion

        #region SchemaFiles

        /// <summary>
        /// The schema file must sit next to this assembly; a missing file throws
        /// InvalidOperationException with the full path instead of returning a path that does not
        /// exist.
        /// </summary>
        internal static string GetSchemaFilePath()
        {
            // Get the path (URI) of the current assembly (dll)
            string path = Path.GetDirectoryName(typeof(Extensions).Assembly.Location);

            // create the schema file path
            path = Path.Combine(path, "CrReportServerDBShema.dbdf");

            // Get a normalized path (URI) out of the relative path (URI) and check that the file exists
            path = Path.GetFullPath(path);
            if (!File.Exists(path))
            {
                throw new InvalidOperationException(string.Format("Die angegebene Datei \"{0}\" konnte nicht gefunden werden.", path));
            }
            return path;
        }
        #endregion

        #region Columns

        /// <summary>
        /// True when the column's schema sets the extended property "IgnoreAutoFill" to true; the
        /// data set then leaves the column to the caller instead of stamping it (e.g. AppId).
        /// </summary>
        internal static bool IgnoreAutoFill(this System.Data.DataColumn column)
        {
            return column.ExtendedProperties.Contains("IgnoreAutoFill") && string.Equals(Conversions.ToString(column.ExtendedProperties["IgnoreAutoFill"]), "true", StringComparison.OrdinalIgnoreCase);
        }
        #endregion

    }
}
