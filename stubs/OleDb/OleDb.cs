// Stand-in for the Jet/ACE Excel provider of System.Data.OleDb, which can't run off Windows
// (Mono's OleDb throws NotImplementedException). Compiled into Lorsavel only off Windows; the
// workbook itself is read by the NuGet package ExcelDataReader.
using System.IO;
using System.Text.RegularExpressions;
using ExcelDataReader;

namespace System.Data.OleDb
{
    public class OleDbConnection
    {
        private readonly string vFile;

        public OleDbConnection(string pConnectionString)
        {
            vFile = Regex.Match(pConnectionString, "Data Source=([^;]*)").Groups[1].Value;
        }

        /// <summary>
        /// The workbook is read by GetSchema and Fill, each of which throws for a file that isn't one.
        /// </summary>
        public void Open()
        {
        }

        public void Close()
        {
        }

        /// <summary>
        /// "Tables": a row per sheet, its name followed by "$" in TABLE_NAME, as the provider gives it.
        /// </summary>
        public DataTable GetSchema(string pCollection)
        {
            DataTable vTables = new DataTable(pCollection);
            vTables.Columns.Add("TABLE_CATALOG");
            vTables.Columns.Add("TABLE_SCHEMA");
            vTables.Columns.Add("TABLE_NAME");
            vTables.Columns.Add("TABLE_TYPE");
            foreach (string vSheet in Read(null).Keys)
                vTables.Rows.Add(null, null, vSheet + "$", "TABLE");
            return vTables;
        }

        /// <summary>
        /// The sheets by name (only pSheet's rows when given), the first row naming the columns and
        /// an empty cell giving DBNull. A file that isn't a workbook, or a sheet that isn't there, throws.
        /// </summary>
        internal System.Collections.Generic.Dictionary<string, DataTable> Read(string pSheet)
        {
            var vSheets = new System.Collections.Generic.Dictionary<string, DataTable>();
            using (FileStream vStream = File.OpenRead(vFile))
            using (IExcelDataReader vReader = ExcelReaderFactory.CreateReader(vStream))
            {
                do
                {
                    DataTable vTable = new DataTable(vReader.Name);
                    vSheets[vReader.Name] = vTable;
                    if (pSheet != vReader.Name || !vReader.Read()) continue;
                    for (int i = 0; i < vReader.FieldCount; i++)
                        vTable.Columns.Add(Convert.ToString(vReader.GetValue(i)) is string vName && vName != "" ? vName : "F" + (i + 1));
                    while (vReader.Read())
                    {
                        object[] vValues = new object[vReader.FieldCount];
                        for (int i = 0; i < vValues.Length; i++)
                            vValues[i] = vReader.GetValue(i) ?? DBNull.Value;
                        if (Array.Exists(vValues, v => v != DBNull.Value)) vTable.Rows.Add(vValues);
                    }
                } while (vReader.NextResult());
            }
            if (pSheet != null && !vSheets.ContainsKey(pSheet))
                throw new InvalidOperationException("The sheet '" + pSheet + "' doesn't exist in " + vFile + ".");
            return vSheets;
        }
    }

    public class OleDbCommand
    {
        public string CommandText { get; set; }
        public OleDbConnection Connection { get; set; }
    }

    public class OleDbDataAdapter
    {
        public OleDbCommand SelectCommand { get; set; }

        /// <summary>
        /// Reads the sheet named in "SELECT * FROM [sheet$]" into pDataSet as pTable.
        /// </summary>
        public int Fill(DataSet pDataSet, string pTable)
        {
            string vSheet = Regex.Match(SelectCommand.CommandText, @"\[(.*)\$\]").Groups[1].Value;
            DataTable vData = SelectCommand.Connection.Read(vSheet)[vSheet];
            vData.TableName = pTable;
            pDataSet.Tables.Add(vData);
            return vData.Rows.Count;
        }
    }
}
