using System;
using System.Data;
using System.Data.OleDb;
using System.IO;

namespace Lorsavel.My
{
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "12.0.0.0")]
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)]
    internal sealed class MySettings : System.Configuration.ApplicationSettingsBase
    {
        private static MySettings defaultInstance = (MySettings)System.Configuration.SettingsBase.Synchronized(new MySettings());

        public MySettings()
        {
        }

        public static MySettings Default
        {
            get
            {
                return defaultInstance;
            }
        }
    }
}

namespace Lorsavel
{
    /// <summary>
    /// Class to retrieve the excel connection string
    /// </summary>
    public class ExcelConnStrings
    {
        public enum ExcelVer
        {
            Excel8 = 8,
            Excel12 = 12
        }

        public ExcelConnStrings()
        {
        }

        public string GetConnectionString(ExcelVer pVer, string pFile)
        {
            try
            {
                switch (pVer)
                {
                    case ExcelVer.Excel8:
                        return "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" + pFile + ";" + "Extended Properties='Excel 8.0;IMEX=1'";

                    case ExcelVer.Excel12:
                        return "Provider=Microsoft.ACE.OLEDB.14.0;Data Source=" + pFile + ";" + "Extended Properties='Excel 14.0 Xml;HDR=YES;IMEX=1'";

                    default:
                        return "";
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }

    /// <summary>
    /// Class to holds the loaders functions
    /// </summary>
    public class Loaders
    {
        public Loaders()
        {
        }

        /// <summary>
        /// Function to load an excel file
        /// </summary>
        public LoadExcelObject LoadExcel(ExcelConnStrings.ExcelVer pVer, string pFile, string pSheet)
        {
            LoadExcelObject vResult = new LoadExcelObject();
            OleDbCommand vCommand;
            DataSet vDataSet;
            string vConnectionString;
            OleDbConnection vConnection;

            try
            {
                if (File.Exists(pFile) == true)
                {
                    ExcelConnStrings vConnStrings = new ExcelConnStrings();
                    vConnectionString = vConnStrings.GetConnectionString(pVer, pFile);

                    vConnection = new OleDbConnection(vConnectionString);
                    vCommand = new OleDbCommand();

                    vCommand.CommandText = "SELECT * FROM [" + (pSheet ?? "").Replace("]", "") + "$]";
                    vCommand.Connection = vConnection;

                    OleDbDataAdapter vOleDbDataAdapter = new OleDbDataAdapter();

                    vOleDbDataAdapter.SelectCommand = vCommand;

                    vDataSet = new DataSet();

                    vOleDbDataAdapter.Fill(vDataSet, "Data");

                    vResult.Data = vDataSet.Tables[0];

                    vConnection.Close();

                    vResult.Result = true;
                    vResult.ResultMessage = "Ok";
                }
                else
                {
                    vResult.Result = false;
                    vResult.ResultMessage = "File doesn't exists";
                }

                return vResult;
            }
            catch (Exception ex)
            {
                vResult.Result = false;
                vResult.ResultException = ex;
                vResult.ResultMessage = ex.Message;

                return vResult;
            }
            finally
            {
                vCommand = null;
                vDataSet = null;
                vConnection = null;
            }
        }

        /// <summary>
        /// Function to get the excel sheets
        /// </summary>
        public LoadExcelObject GetExcelSheets(ExcelConnStrings.ExcelVer pVer, string pFile, bool pReplaceSheetChars = false)
        {
            LoadExcelObject vResult = new LoadExcelObject();
            string vConnectionString;

            OleDbConnection vConnection = null;

            try
            {
                if (File.Exists(pFile) == true)
                {
                    ExcelConnStrings vConnStrings = new ExcelConnStrings();
                    vConnectionString = vConnStrings.GetConnectionString(pVer, pFile);

                    vConnection = new OleDbConnection(vConnectionString);
                    vConnection.Open();

                    vResult.Data = vConnection.GetSchema("Tables");

                    if (pReplaceSheetChars == true)
                    {
                        DataTable vTable = vResult.Data;
                        ReplaceCharactersSheets(ref vTable);
                        vResult.Data = vTable;
                    }

                    vConnection.Close();

                    vResult.Result = true;
                    vResult.ResultMessage = "Ok";
                }
                else
                {
                    vResult.Result = false;
                    vResult.ResultMessage = "File doesn't exists";
                }

                return vResult;
            }
            catch (Exception ex)
            {
                vResult.Result = false;
                vResult.ResultException = ex;
                vResult.ResultMessage = ex.Message;

                return vResult;
            }
            finally
            {
                if (vConnection != null) vConnection.Close();
                vConnection = null;
            }
        }

        private void ReplaceCharactersSheets(ref DataTable pTable)
        {
            try
            {
                for (int i = 0; i <= pTable.Rows.Count - 1; i++)
                {
                    string vValue = pTable.Rows[i]["TABLE_NAME"].ToString();
                    if (vValue.Substring(0, 1) == "'") vValue = vValue.Substring(1, vValue.Length - 1);
                    if (vValue.Substring(vValue.Length - 1, 1) == "'") vValue = vValue.Substring(0, vValue.Length - 1);
                    if (vValue.Substring(vValue.Length - 1, 1) == "$") vValue = vValue.Substring(0, vValue.Length - 1);
                    pTable.Rows[i]["TABLE_NAME"] = vValue;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }

    public class LoadExcelObject
    {
        private bool _Result;
        private string _ResultMessage;
        private Exception _ResultException;
        private DataTable _Data;

        public LoadExcelObject()
        {
            _Result = false;
            _ResultMessage = "";
            _ResultException = null;
            _Data = null;
        }

        public bool Result
        {
            get
            {
                return _Result;
            }
            set
            {
                _Result = value;
            }
        }

        public string ResultMessage
        {
            get
            {
                return _ResultMessage;
            }
            set
            {
                _ResultMessage = value;
            }
        }

        public Exception ResultException
        {
            get
            {
                return _ResultException;
            }
            set
            {
                _ResultException = value;
            }
        }

        public DataTable Data
        {
            get
            {
                return _Data;
            }
            set
            {
                _Data = value;
            }
        }
    }

    internal static class Module1
    {
        public static void Main()
        {
        }
    }
}
