/*
 * Each test runs on a new instance, so every test first configures the database settings and
 * creates its own uniquely named table. The tests then go through DataHelper's commands,
 * parameters, dataset fills, typed reads, transactions, mapping of SQL errors to Mx exceptions,
 * and two bulk-insert paths. TestDatabase.Scalar is used both to seed data and to check results
 * outside DataHelper.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using Brinofen.Common.Data;
using Brinofen.Common.Exceptions;
using Brinofen.Common.Persistence.BulkCopy;
using Xunit;

namespace Brinofen.Common.Tests
{
    /// <summary>DataHelper and bulk insert, through SqlClient and the SQL Server stand-in.</summary>
    public class DataHelperTests
    {
        public class Row { public int Id { get; set; } public string Name { get; set; } public decimal? Amount { get; set; } }

        /// <summary>
        /// Eight hex characters of a new Guid give each instance its own table name, so tests do
        /// not see each other's rows.
        /// </summary>
        private readonly string _table = "tbDataHelperTest" + Guid.NewGuid().ToString("N").Substring(0, 8);

        public DataHelperTests()
        {
            TestDatabase.UseSettings();
            // Name is NOT NULL and Amount is nullable, and the error-mapping and bulk-insert tests
            // rely on both.
            TestDatabase.Scalar("CREATE TABLE " + _table + " (Id int PRIMARY KEY, Name varchar(50) NOT NULL, Amount numeric(18, 2))");
        }

        private int Count() { return Convert.ToInt32(TestDatabase.Scalar("SELECT count(*) FROM " + _table)); }

        private void Insert(SqlTransaction transaction, int id, string name)
        {
            // The command is bound to the transaction's own connection and to the transaction
            // itself. Without the transaction, a command on that connection could not run while
            // the transaction is open.
            var command = DataHelper.CreateCommand("INSERT INTO " + _table + " (Id, Name) VALUES (@id, @name)",
                transaction.Connection, CommandType.Text, transaction);
            command.Parameters.Add(DataHelper.CreateParameter("@id", SqlDbType.Int, DataHelper.ParameterDbValue(id)));
            command.Parameters.Add(DataHelper.CreateParameter("@name", SqlDbType.VarChar, DataHelper.ParameterDbValue(name)));
            command.ExecuteNonQuery();
        }

        [Fact]
        public void CommandsParametersFillAndTypedReads()
        {
            TestDatabase.Scalar("INSERT INTO " + _table + " VALUES (1, 'one', 2.50), (2, 'two', NULL)");
            using (var conn = DataHelper.CreateSqlConnection())
            {
                conn.Open();
                var command = DataHelper.CreateCommand("SELECT Id, Name, Amount FROM " + _table + " WHERE Id >= @from ORDER BY Id", conn, CommandType.Text, null);
                command.Parameters.Add(DataHelper.CreateParameter("@from", 1));
                DataSet ds = null;
                // ds starts out null and is passed by ref, so FillDataset must create the DataSet
                // and its "Rows" table.
                DataHelper.FillDataset(ref ds, command, "Rows", true);
                var rows = ds.Tables["Rows"].Rows;
                Assert.Equal(new[] { "one", "two" }, rows.Cast<DataRow>().Select(r => DataHelper.TryGetValueFromRow(r, "Name", "")));
                // Row 2 was inserted with a NULL Amount, so the DBNull is replaced by the supplied
                // default of -1.
                Assert.Equal(-1m, DataHelper.TryGetValueFromRow(rows[1], "Amount", -1m));

                using (var reader = command.ExecuteReader())
                {
                    Assert.True(reader.Read());
                    Assert.Equal(1, DataHelper.TryGetValueFromReader<int?>(reader, "Id", null));
                    Assert.Equal(2.5m, DataHelper.TryGetValueFromReader(reader, "Amount", 0m));
                    // A column that is not in the result set returns the default "x" instead of
                    // throwing.
                    Assert.Equal("x", DataHelper.TryGetValueFromReader(reader, "Missing", "x"));
                }
            }
            Assert.True(DataHelper.IsDatabaseDoubleByte);
        }

        [Fact]
        public void TransactionsCommitAndRollBack()
        {
            // An empty name with an explicit isolation level, and later a named transaction with
            // the default level, cover both BeginTransaction overloads.
            var rolledBack = DataHelper.BeginTransaction("", IsolationLevel.RepeatableRead);
            Insert(rolledBack, 1, "gone");
            DataHelper.RollbackTransaction(rolledBack);
            var committed = DataHelper.BeginTransaction("named");
            Insert(committed, 2, "kept");
            DataHelper.CommitTransaction(committed);

            // Only the committed "kept" row remains. Row 1 vanished with the rollback, which Count
            // then confirms as 1.
            Assert.Equal("kept", TestDatabase.Scalar("SELECT Name FROM " + _table));
            Assert.Equal(1, Count());
        }

        [Fact]
        public void SqlErrorsBecomeMxExceptions()
        {
            TestDatabase.Scalar("INSERT INTO " + _table + " (Id, Name) VALUES (1, 'one')");
            // Fail returns the exception HandleException throws for a failing statement. It
            // returns null when the SQL succeeds or when HandleException returns without throwing.
            Exception Fail(string sql)
            {
                try { TestDatabase.Scalar(sql); }
                catch (Exception ex) { try { DataHelper.HandleException(ex); } catch (Exception mapped) { return mapped; } }
                return null;
            }
            // Reusing Id 1 breaks the primary key and must map to MxUniqueIndexException.
            Assert.IsType<MxUniqueIndexException>(Fail("INSERT INTO " + _table + " (Id, Name) VALUES (1, 'again')"));
            Assert.IsType<MxConstraintException>(Fail("INSERT INTO dbo.tbTaskSchedule (TaskNameId) VALUES (-1)"));
            // Null Name breaks NOT NULL, and the test expects HandleException to let this error
            // pass without throwing.
            Assert.Null(Fail("INSERT INTO " + _table + " (Id, Name) VALUES (2, NULL)"));
            // A user-raised error whose text begins with a number must map to MxDataException and
            // keep the error text in its message.
            var data = Assert.IsType<MxDataException>(Fail("CREATE FUNCTION pg_temp.fail() RETURNS int LANGUAGE plpgsql AS 'BEGIN RAISE EXCEPTION ''50010: custom''; END'; SELECT pg_temp.fail()"));
            Assert.Contains("custom", data.Message);
        }

        [Fact]
        public void BulkInsertFromAReaderAndThroughAMap()
        {
            var source = new DataTable();
            source.Columns.Add("Key", typeof(int));
            source.Columns.Add("Text", typeof(string));
            source.Rows.Add(1, "a");
            source.Rows.Add(2, "b");
            // The map renames source columns Key to Id and Text to Name. Amount is not mapped, so
            // rows 1 and 2 get NULL.
            DataHelper.BulkInsert(source.CreateDataReader(), _table, new Dictionary<string, string> { { "Key", "Id" }, { "Text", "Name" } }, null);

            var transaction = DataHelper.BeginTransaction();
            // Columns are bound by ordinal to properties. HavingDefaultValue(9m) applies to
            // Amount, so row 4, whose Amount is null, is written with 9.
            SqlBulkCopyMap<Row>.Create(transaction.Connection, transaction)
                .WithColumn(0, x => x.Id).And.WithColumn(1, x => x.Name).And.WithColumn(2, x => x.Amount).HavingDefaultValue(9m).And
                .Write(_table, new[] { new Row { Id = 3, Name = "c", Amount = 1.25m }, new Row { Id = 4, Name = "d" } });
            DataHelper.CommitTransaction(transaction);

            Assert.Equal(4, Count());
            // NULLs are ignored by sum, so the total is 1.25 from row 3 plus the default 9 from
            // row 4, which is 10.25.
            Assert.Equal(10.25m, Convert.ToDecimal(TestDatabase.Scalar("SELECT sum(Amount) FROM " + _table)));
        }
    }
}
