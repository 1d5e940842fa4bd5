/*
 * Gives tests one connection string, taken from RENVATEC_CONNECTION when that variable is set, and
 * a helper that runs one SQL statement. UseSettings installs the string as the ConnectionString
 * setting, so the code under test connects to the same database.
 */
using System;
using System.Collections.Specialized;
using System.Data.SqlClient;
using Brinofen.Configuration;

namespace Brinofen.Common.Tests
{
    /// <summary>The test database through the SQL Server stand-in (RENVATEC_CONNECTION overrides it).</summary>
    public static class TestDatabase
    {
        public static readonly string ConnectionString = Environment.GetEnvironmentVariable("RENVATEC_CONNECTION")
            ?? "Data Source=127.0.0.1;Initial Catalog=RENVATEC;User ID=renvatec;Password=renvatec";

        public static void UseSettings()
        {
            MxAppSettingsBase.Provider = new MxSettingsProvider(new NameValueCollection { { "ConnectionString", ConnectionString } });
        }

        /// <summary>Runs SQL whose values are @p0, @p1, ...; returns the first value.</summary>
        public static object Scalar(string sql, params object[] values)
        {
            using (var conn = new SqlConnection(ConnectionString))
            using (var command = new SqlCommand(sql, conn))
            {
                for (var i = 0; i < values.Length; i++)
                    command.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
                conn.Open();
                // Each call opens its own connection, disposed afterwards. ExecuteScalar gives the
                // first column of the first row, or null when no rows come back.
                return command.ExecuteScalar();
            }
        }
    }
}
