// Stand-in for the Jet OLE DB provider (Microsoft.Jet.OLEDB.4.0), which exists on Windows only;
// not part of the product. It holds only what ConnDbForAcccess calls and hands the work on to
// SQLite through Microsoft.Data.Sqlite: the connection string's Data Source names the database
// file, the rest of a Jet connection string is ignored, and an error that the database reports
// surfaces as OleDbException. As with the real provider, Open throws on a connection that is
// already open.
using System.Data.Common;
using Microsoft.Data.Sqlite;

namespace System.Data.OleDb
{
    public class OleDbException : DbException
    {
        public OleDbException(SqliteException inner) : base(inner.Message, inner)
        {
        }
    }

    public class OleDbConnection
    {
        internal readonly SqliteConnection Sqlite;

        public OleDbConnection(string connectionString)
        {
            var jet = new DbConnectionStringBuilder { ConnectionString = connectionString };
            Sqlite = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = (string)jet["Data Source"] }.ToString());
        }

        public void Open()
        {
            if (Sqlite.State == ConnectionState.Open)
                throw new InvalidOperationException("The connection is already open.");
            try
            {
                Sqlite.Open();
            }
            catch (SqliteException e)
            {
                throw new OleDbException(e);
            }
        }

        public void Close()
        {
            Sqlite.Close();
        }
    }

    public class OleDbCommand
    {
        private readonly SqliteCommand sqlite;

        public OleDbCommand(string sql, OleDbConnection connection)
        {
            sqlite = new SqliteCommand(sql, connection.Sqlite);
        }

        public int ExecuteNonQuery()
        {
            try
            {
                return sqlite.ExecuteNonQuery();
            }
            catch (SqliteException e)
            {
                throw new OleDbException(e);
            }
        }

        internal DbDataReader ExecuteReader()
        {
            try
            {
                return sqlite.ExecuteReader();
            }
            catch (SqliteException e)
            {
                throw new OleDbException(e);
            }
        }
    }

    public class OleDbDataAdapter
    {
        private readonly OleDbCommand command;

        public OleDbDataAdapter(string sql, OleDbConnection connection)
        {
            command = new OleDbCommand(sql, connection);
        }

        /// <summary>Loads the query's rows into the table srcTable of dataSet, made if missing.</summary>
        public int Fill(DataSet dataSet, string srcTable)
        {
            DataTable table = dataSet.Tables.Contains(srcTable) ? dataSet.Tables[srcTable] : dataSet.Tables.Add(srcTable);
            using (DbDataReader reader = command.ExecuteReader())
                table.Load(reader);
            return table.Rows.Count;
        }
    }
}
