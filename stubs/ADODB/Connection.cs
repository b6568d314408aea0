// Stand-in of Microsoft ADO (the COM library ADODB) for ObsaTix.ADOTools and LorriNo.clsDocMonitor.
// A Connection opens the SQL Server database its connection string names as a SQLite file of the
// DI stand-in: every server name is the folder SAPbobsCOM.CompanyDb.DataDir (a setting), the
// catalog is the file CompanyDb.FilePath(catalog). SQL Server's dialect goes through
// CompanyDb.Translate. Errors are COMExceptions carrying the HRESULTs ADO and the SQL Server OLE DB
// provider raise, so VB's Err.Number/Description/Source read as with the real library.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Runtime.InteropServices;
using SAPbobsCOM;

namespace ADODB
{
    public enum CursorLocationEnum { adUseServer = 2, adUseClient = 3, adUseClientBatch = 3 }
    public enum ExecuteOptionEnum { adExecuteNoRecords = 128 }
    public enum CommandTypeEnum { adCmdText = 1 }

    internal static class AdoError
    {
        // An error of ADO itself (adErr* codes, facility 0x800A).
        internal static COMException Ado(int code, string message, string source)
        {
            return new COMException(message, unchecked((int)0x800A0000) | code) { Source = source };
        }

        internal const int E_FAIL = unchecked((int)0x80004005);

        // An error of the server, as the SQL Server OLE DB provider reports it.
        internal static COMException Provider(Exception e, string source)
        {
            string m = e.Message.Trim();
            int nl = m.LastIndexOf('\n');
            if (nl >= 0) m = m.Substring(nl + 1).Trim();
            int hr = unchecked((int)0x80040E14);               // DB_E_ERRORSINCOMMAND
            if (m.StartsWith("no such table: "))
            {
                hr = unchecked((int)0x80040E37);               // DB_E_NOTABLE
                m = "Invalid object name '" + m.Substring(15) + "'.";
            }
            else if (m.StartsWith("no such column: "))
                m = "Invalid column name '" + m.Substring(16) + "'.";
            else if (m.EndsWith(": syntax error") && m.StartsWith("near \""))
                m = "Incorrect syntax near '" + m.Substring(6, m.Length - 6 - 15) + "'.";
            else if (m.Contains("constraint failed"))
                hr = unchecked((int)0x80040E2F);               // DB_E_INTEGRITYVIOLATION
            else if (m.Contains("locked") || m.Contains("busy"))
                hr = E_FAIL;
            return new COMException(m, hr) { Source = source };
        }
    }

    public class Connection
    {
        public string ConnectionString { get; set; } = "";
        public CursorLocationEnum CursorLocation { get; set; } = CursorLocationEnum.adUseServer;

        internal DbConnection Db;
        internal string ProviderName = "Microsoft OLE DB Provider for SQL Server";

        public void Open()
        {
            if (Db != null) throw AdoError.Ado(3705, "Operation is not allowed when the object is open.", "ADODB.Connection");
            var keys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string part in ConnectionString.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0) keys[part.Substring(0, eq).Trim()] = part.Substring(eq + 1).Trim();
            }
            string provider, server, catalog;
            keys.TryGetValue("Provider", out provider);
            // Only SQL Server's OLE DB providers are installed here; a string without Provider goes
            // to the ODBC bridge, which has no driver for it.
            if (provider == null)
                throw new COMException("[Microsoft][ODBC Driver Manager] Data source name not found and no default driver specified", AdoError.E_FAIL) { Source = "Microsoft OLE DB Provider for ODBC Drivers" };
            if (!(provider.StartsWith("SQLNCLI", StringComparison.OrdinalIgnoreCase) || provider.Equals("SQLOLEDB", StringComparison.OrdinalIgnoreCase)))
                throw AdoError.Ado(3706, "Provider cannot be found. It may not be properly installed.", "ADODB.Connection");
            if (provider.StartsWith("SQLNCLI", StringComparison.OrdinalIgnoreCase))
                ProviderName = ("Microsoft SQL Server Native Client " + (provider.Length > 7 ? provider.Substring(7) + ".0" : "")).TrimEnd();
            if (!keys.TryGetValue("Data Source", out server) && !keys.TryGetValue("Server", out server) || server == "")
                throw new COMException("[DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied.", AdoError.E_FAIL) { Source = ProviderName };
            if (!keys.TryGetValue("Initial Catalog", out catalog) && !keys.TryGetValue("Database", out catalog) || catalog == "")
                catalog = "master";
            if (catalog.Equals(CompanyDb.CompanyName, StringComparison.OrdinalIgnoreCase))
                Db = CompanyDb.Connection;
            else if (catalog.Equals("master", StringComparison.OrdinalIgnoreCase) || File.Exists(CompanyDb.FilePath(catalog)))
                Db = CompanyDb.Connect(CompanyDb.FilePath(catalog));
            else
                throw new COMException("Cannot open database \"" + catalog + "\" requested by the login. The login failed.", AdoError.E_FAIL) { Source = ProviderName };
        }

        // With adExecuteNoRecords nothing is returned; otherwise a recordset, closed when the
        // statement gives no rows.
        public Recordset Execute(string CommandText, object RecordsAffected = null, int Options = -1)
        {
            var rs = new Recordset();
            rs.Run(this, CommandText, CursorLocation, false);
            if (Options != -1 && (Options & (int)ExecuteOptionEnum.adExecuteNoRecords) != 0) return null;
            return rs;
        }

        internal DbConnection Opened()
        {
            if (Db == null) throw AdoError.Ado(3704, "Operation is not allowed when the object is closed.", "ADODB.Connection");
            return Db;
        }
    }
}
