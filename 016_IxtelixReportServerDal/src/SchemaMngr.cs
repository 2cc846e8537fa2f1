/*
 * Builds an empty DataTable from the XML schema stored under the given name in the embedded
 * TableSchemas resource. A schema that is missing, or one that declares no primary key, causes an
 * InvalidOperationException.
 */
using System;
using System.Globalization;
using Microsoft.VisualBasic.CompilerServices;
using System.Resources;
using System.Data;
using System.IO;
using Ixtelix.Data.Core;

namespace Ixtelix.ReportServer.Dal
{
    /// <summary>
    /// Schema-Vorlage für die Datenquellen im Modul <see cref="N:Ixtelix.ReportServer.Dal">IXTELIX Report Server</see>.
    /// </summary>
    internal static class SchemaMngr
    {
        /// <summary>
        /// Created once per process; the base name is "Ixtelix.ReportServer.Dal.TableSchemas" in
        /// this assembly.
        /// </summary>
        private static readonly ResourceManager resMngr = new ResourceManager(typeof(SchemaMngr).Namespace + ".TableSchemas", typeof(SchemaMngr).Assembly);

        #region Table Schemas

        public static DataTable GetTableSchema(string schemaName)
        {
            DataTable result;
            using (DataTable dt = new DataTable(schemaName))
            {
                // Invariant locale, so string comparison and sorting in the table do not depend on
                // the thread's culture.
                dt.Locale = CultureInfo.InvariantCulture;

                using (MemoryStream strm = new MemoryStream())
                {
                    // The invariant culture selects the neutral resources; GetString returns null
                    // when no entry has this name.
                    string xmlSchema = resMngr.GetString(schemaName, CultureInfo.InvariantCulture);
                    if ((xmlSchema is object & !string.IsNullOrEmpty(xmlSchema)))
                    {
                        System.Text.Encoding bEncoder = System.Text.Encoding.Default;
                        // The XML text is encoded with Encoding.Default, then the stream is
                        // rewound so ReadXmlSchema starts at byte 0; without the Seek it would
                        // read from the end and find nothing.
                        strm.Write(bEncoder.GetBytes(xmlSchema), 0, bEncoder.GetBytes(xmlSchema).Length);
                        strm.Seek(0L, SeekOrigin.Begin);

                        dt.ReadXmlSchema(strm);
                        result = dt;
                    }
                    else
                    {
                        throw new InvalidOperationException("Schema für die Tabelle wurde nicht gefunden!");
                    }
                }
            }

            // A schema that defines columns but no key is rejected with a message naming
            // schemaName.
            if (result.PrimaryKey.Length > 0)
            {
                return result;
            }
            else
            {
                throw new InvalidOperationException(string.Format("Bei der Tabelle \"{0}\" wurde kein Primärschlüssel gefunden! Bitte überprüfen Sie das XML-Schema.", schemaName));
            }
        }
        #endregion
    }
}
