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
        /// Returns the number of rows affected. An OleDbException closes the connection and is
        /// passed on; other exceptions are passed on and can leave the connection open.
        /// </summary>
        public long ExecuteNonQuery(string SQLString)
        {
            try
            {
                Connection.Open();
                OleDbCommand cmd = new OleDbCommand(SQLString, Connection);
                int rowsAffected = cmd.ExecuteNonQuery();
                Connection.Close();
                return rowsAffected;
            }
            catch (OleDbException)
            {
                Connection.Close();
                throw;
            }
        }

        /// <summary>
        /// Fills a new DataSet and returns its first table; the connection is closed even when
        /// the fill throws.
        /// </summary>
        public DataTable ExecuteQuery(string strSQL)
        {
            Connection.Open();
            try
            {
                DataSet objDataSet = new DataSet();
                OleDbDataAdapter adapter = new OleDbDataAdapter(strSQL, Connection);
                adapter.Fill(objDataSet, "objDataSet");
                return objDataSet.Tables[0];
            }
            finally
            {
                Connection.Close();
            }
        }
    }
}
