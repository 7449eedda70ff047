/*
 * Checks ConnDbForAcccess against a database file in the temp folder. Each test instance creates
 * its own file and Contact table in the constructor, runs statements and queries through the
 * class, and deletes the file in Dispose.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using AccessDB;
using Xunit;

namespace AccessDB.Tests
{
    public class ConnDbForAcccessTests : IDisposable
    {
        /// <summary>
        /// The Guid makes the name unique, and xUnit builds a new instance for each test, so no
        /// test sees another's rows.
        /// </summary>
        readonly string file = Path.Combine(Path.GetTempPath(), "accessdb-test-" + Guid.NewGuid().ToString("N") + ".db");
        readonly ConnDbForAcccess db;

        public ConnDbForAcccessTests()
        {
            db = new ConnDbForAcccess("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + file);
            db.ExecuteNonQuery("CREATE TABLE Contact (Name TEXT, Age INTEGER)");
        }

        public void Dispose()
        {
            File.Delete(file);
        }

        [Fact]
        public void Insert_ReturnsRowsAffected_AndQueryGivesThemBack()
        {
            Assert.Equal(2, db.ExecuteNonQuery("INSERT INTO Contact (Name, Age) VALUES ('Anna', 31), ('Bob', 42)"));

            DataTable table = db.ExecuteQuery("SELECT Name, Age FROM Contact ORDER BY Name");
            Assert.Equal(new[] { "Anna:31", "Bob:42" }, table.Rows.Cast<DataRow>().Select(r => r["Name"] + ":" + r["Age"]));
        }

        [Fact]
        public void StatementOrQueryOnMissingTable_Throws_AndTheNextCallStillWorks()
        {
            // Each failing call is followed by one that should work. That passes only if the
            // failure closed the connection, because Open throws on a connection that is already
            // open.
            Assert.Throws<OleDbException>(() => db.ExecuteNonQuery("INSERT INTO Missing (Name) VALUES ('Anna')"));
            Assert.Equal(1, db.ExecuteNonQuery("INSERT INTO Contact (Name, Age) VALUES ('Carl', 25)"));
            Assert.Throws<OleDbException>(() => db.ExecuteQuery("SELECT Name FROM Missing"));
            Assert.Single(db.ExecuteQuery("SELECT Name FROM Contact").Rows);
        }
    }
}
