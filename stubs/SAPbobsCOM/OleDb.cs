// Stand-in of the OLE DB (ADO.NET) command and data adapter, for the add-on's Word merge queries on the company
// database (frmSelectionModeleContrat: New OleDb.OleDbCommand(sql, ADOcnSBO), ADOda.Fill(DataSet, name)). Mono has no
// OLE DB: its OleDbCommand throws when made and its finalizer then ends the process. In Visual Basic this namespace is
// found before OleDb of the imported System.Data (as Runtime.InteropServices in Release.cs). The T-SQL runs on the
// company database through CompanyDb, whatever OLE DB connection the command was given.
using System.Data;

namespace OleDb
{
    public class OleDbCommand
    {
        public string CommandText { get; set; }
        public System.Data.OleDb.OleDbConnection Connection { get; set; }

        public OleDbCommand(string cmdText, System.Data.OleDb.OleDbConnection connection)
        {
            CommandText = cmdText;
            Connection = connection;
        }
    }

    public class OleDbDataAdapter
    {
        public OleDbCommand SelectCommand { get; set; }

        /// <summary>Adds the rows of the query to the data set's table of that name (made when missing).</summary>
        public int Fill(DataSet dataSet, string srcTable)
        {
            DataTable t = SAPbobsCOM.CompanyDb.Query(SAPbobsCOM.CompanyDb.Connection, SelectCommand.CommandText);
            t.TableName = srcTable;
            dataSet.Merge(t, false, MissingSchemaAction.Add);
            return t.Rows.Count;
        }
    }
}
