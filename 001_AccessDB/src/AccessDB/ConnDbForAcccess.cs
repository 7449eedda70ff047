using System.Data;
using System.Data.OleDb;


namespace AccessDB
{
    /// <summary>
    /// Thin wrapper over one OleDbConnection that is opened and closed around each call, so calls
    /// must not overlap.
    /// </summary>
    public class ConnDbForAcccess
    {
        public string connectionString;
        protected System.Data.OleDb.OleDbConnection Connection;

        /// <summary>
        /// The default constructor fixes a Jet .mdb path and leaves the connectionString field
        /// null.
        /// </summary>
        public ConnDbForAcccess()
        {
            Connection = new OleDbConnection(@"Provider=Microsoft.Jet.OLEDB.4.0;Data Source=D:\Melrodor\Data.mdb");
        }
        
        public ConnDbForAcccess(string newConnectionString)
        {
            connectionString = newConnectionString;
            Connection = new OleDbConnection(connectionString);
        }

        public string ConnectionString
        {
            get
            {
                return connectionString;
            }
        }

        /// <summary>
        /// Returns the number of rows affected, or 0 when an OleDbException happens; other
        /// exceptions are passed on and can leave the connection open.
        /// </summary>
        public long ExecuteNonQuery(string SQLString)
        {
            long val = 0;
            try
            {
                Connection.Open();
                OleDbCommand cmd = new OleDbCommand(SQLString, Connection);
                int temp = cmd.ExecuteNonQuery();
                val = temp;
                Connection.Close();
                return (temp);
            }
            catch (OleDbException)
            {
                Connection.Close();
                return (val);
            }
        }

        /// <summary>
        /// Fills a new DataSet and returns its first table; an exception after Open leaves the
        /// connection open.
        /// </summary>
        public DataTable ExecuteQuery(string strSQL)
        {
            Connection.Open();
            DataSet objDataSet = new DataSet();
            OleDbDataAdapter myCommand = new OleDbDataAdapter(strSQL, Connection);
            myCommand.Fill(objDataSet, "objDataSet");
            DataTable newDataTable = objDataSet.Tables[0];
            Connection.Close();
            return newDataTable;
        }
    }
}
