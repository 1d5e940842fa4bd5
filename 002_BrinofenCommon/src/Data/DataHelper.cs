using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Net.Mail;
using System.Xml;
using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;
using Brinofen.Common.Exceptions;
using Brinofen.Configuration;
using Newtonsoft.Json.Linq;

namespace Brinofen.Common.Data
{
	/// <summary>
	///		Class to provide helper methods for data access operations
	/// </summary>
	/// <remarks>
	/// All methods are statics so there is no need to instantiate an object of this class
	/// </remarks>
	public class DataHelper
	{
        /// <summary>
        /// The starting number for which error numbers are clearly user-defined (rather than SQL Server defined)
        /// </summary>
        const int UserError = 50000;
        /// <summary>
        /// Cached on first use for the lifetime of the process; the three type fields below are
        /// derived from this flag and cached the same way.
        /// </summary>
        static bool? _isDatabaseDoubleByte;
        static SqlDbType? _sqlVarCharType;
        static SqlDbType? _sqlCharType;
        static SqlDbType? _sqlTextType;

        /// <summary>
        /// Forces NHibernate to clear all cached data and requires it to reload any requested data from the database.
        /// </summary>
		public static void ClearCurrentNHibernateSession()
        {
            var session = IoC.Resolve<NHibernate.ISession>();
            if (session != null)
            {
                session.Clear();
            }
        }

        /// <summary>
        /// Forces NHibernate to flush queued changes to the database.
        /// </summary>
        public static void FlushCurrentNHibernateSession()
        {
            var session = IoC.Resolve<NHibernate.ISession>();
            if (session != null)
            {
                session.Flush();
            }
        }

       /// <summary>
        /// Obsolete. Has no effect.
        /// </summary>
        /// <param name="connectionString"></param>
        [Obsolete("Do not use this, use the targetConnection attribute")]
        public static void SetConnection(string connectionString)
        {
        }

	    /// <summary>
	    ///		Create a System.Data.SqlClient.SqlConnection object configured with the default connection string.
	    /// </summary>
	    /// <returns>System.Data.SqlClient.SqlConnection</returns>
	    public static SqlConnection CreateSqlConnection()
	    {
	        return CreateSqlConnection(MxAppSettings.ConnectionString);
	    }

	    /// <summary>
		///		Create a System.Data.SqlClient.SqlConnection object
		/// </summary>
        /// <param name="connectionString">Database connection string.</param>
		/// <returns>System.Data.SqlClient.SqlConnection</returns>
		public static SqlConnection CreateSqlConnection(string connectionString)
		{
			return new SqlConnection(connectionString);
		}

	    public static IDbConnection CreateDbConnection(string connectionString)
	    {
	        return CreateSqlConnection(connectionString);
	    }

        /// <summary>
        ///		Create a System.Data.SqlClient.SqlConnection object
        /// </summary>
        /// <returns>System.Data.SqlClient.SqlConnection</returns>
	    public static IDbConnection CreateDbConnection()
	    {
	        return CreateDbConnection(MxAppSettings.ConnectionString);
	    }

        /// <summary>
        ///		Create and open a System.Data.SqlClient.SqlConnection object
        /// </summary>
        /// <returns>System.Data.SqlClient.SqlConnection</returns>
        public static IDbTransaction CreateConnectionHolder()
		{
			return CreateConnectionHolder(MxAppSettings.ConnectionString);
		}

        /// <summary>
		///		Create and open a System.Data.SqlClient.SqlConnection object
		/// </summary>
        /// <param name="connectionString">Database connection string.</param>
		/// <returns>System.Data.SqlClient.SqlConnection</returns>
		public static IDbTransaction CreateConnectionHolder(string connectionString)
		{
		    var t = new ConnectionHolder
			    {
			        Connection = CreateDbConnection(connectionString)
			    };
            t.Connection.Open();
			return t;
		}

        /// <summary>
        ///		Create a System.Data.SqlClient.SqlCommand object configured with the needed parameters
        /// </summary>
        /// <param name="sprocName">Stored procedure or text command to execute</param>
        /// <param name="connection">System.Data.SqlClient.SqlConnection object to be used with the command.</param>
        /// <param name="commandType">Defines what type of command this will be.</param>
        /// <param name="transaction">System.Data.SqlClient.SqlTransaction object to be used with the command.</param>
        /// <returns>System.Data.SqlClient.SqlCommand</returns>
        public static SqlCommand CreateCommand(string sprocName, SqlConnection connection, CommandType commandType, SqlTransaction transaction)
		{
			return CreateCommand(sprocName, connection, commandType, transaction, 0);
		}

        /// <summary>
        ///		Create a System.Data.SqlClient.SqlCommand object configured with the needed parameters
        /// </summary>
        /// <param name="sprocName">Stored procedure or text command to execute</param>
        /// <param name="connection">System.Data.SqlClient.SqlConnection object to be used with the command.</param>
        /// <param name="commandType">Defines what type of command this will be.</param>
        /// <param name="transaction">System.Data.SqlClient.SqlTransaction object to be used with the command.</param>
        /// <param name="timeout">Amount of time (in minutes) that the command is allowed to run.  Default is 20 minutes.</param>
        /// <returns>System.Data.SqlClient.SqlCommand</returns>
        public static SqlCommand CreateCommand(string sprocName, SqlConnection connection, CommandType commandType, SqlTransaction transaction, int timeout)
		{
			var cmd = new SqlCommand(sprocName, connection, transaction);
		    SetTimeout(cmd, timeout);
			cmd.CommandType = commandType;
			return cmd;
		}

        private static void SetTimeout(IDbCommand command, int timeout)
	    {
	        if (timeout != 0)
	        {
	            // command.CommandTimeout is in seconds, the function is supposed to be in minutes, so we * 60
	            command.CommandTimeout = timeout * 60;
	        }
	        else
	        {
	            command.CommandTimeout = 20 * 60;
	        }
	    }

	    public static IDbCommand CreateCommand(string sprocName, IDbConnection connection, CommandType commandType,
	        IDbTransaction transaction, int timeout)
	    {
	        // The casts throw InvalidCastException unless the connection and transaction are
	        // SqlClient objects; a null transaction casts without error.
	        var cmd = new SqlCommand(sprocName, (SqlConnection) connection, (SqlTransaction) transaction);
            SetTimeout(cmd, timeout);
	        cmd.CommandType = commandType;
	        return cmd;
	    }

	    public static IDbCommand CreateCommand(string sprocName, IDbConnection connection, CommandType commandType,
	        IDbTransaction transaction)
	    {
	        return CreateCommand(sprocName, connection, commandType, transaction, 0);
	    }

        /// <summary>
		///		Create a System.Data.SqlClient.SqlParameter object configured with the needed parameters
		/// </summary>
		/// <param name="parameterName">Stored Procedure parameter associated with this object.</param>
		/// <param name="dbType">System.Data.SqlDbType datatype that represents the database column this parameter is associated with.</param>
        /// <param name="value">Value to assign to this parameter.</param>
		/// <returns>System.Data.SqlClient.SqlParameter</returns>
        public static IDbDataParameter CreateParameter(string parameterName, SqlDbType dbType, object value)
		{
            return CreateParameter(parameterName, dbType, null, value, false, null);
		}

        /// <summary>
        ///		Create a System.Data.SqlClient.SqlParameter object configured with the needed parameters
        /// </summary>
        /// <param name="parameterName">Stored Procedure parameter associated with this object.</param>
        /// <param name="dbType">System.Data.SqlDbType datatype that represents the database column this parameter is associated with.</param>
        /// <param name="size">The size of character or other parameters data plus 1 if it is not null.</param>
        /// <param name="value">Value to assign to this parameter.</param>
        /// <returns>System.Data.SqlClient.SqlParameter</returns>
        public static IDbDataParameter CreateParameter(string parameterName, SqlDbType dbType, int? size, object value)
        {
            return CreateParameter(parameterName, dbType, size, value, false, null);
        }

        public static IDbDataParameter CreateParameter(string parameterName, SqlDbType dbType, object value, string typeName)
        {
            return CreateParameter(parameterName, dbType, null, value, false, typeName);
        }

        /// <summary>
        ///		Create a System.Data.SqlClient.SqlParameter object configured with the needed parameters
        /// </summary>
        /// <param name="parameterName">Stored Procedure parameter associated with this object.</param>
        /// <param name="dbType">System.Data.SqlDbType datatype that represents the database column this parameter is associated with.</param>
        /// <param name="size">The size of the parameter.  See SqlParamter.Size</param>
        /// <param name="value">Value to assign to this parameter.</param>
        /// <param name="isOutput">Set to true if this is an output parameter</param>
        /// <returns>System.Data.SqlClient.SqlParameter</returns>
        public static IDbDataParameter CreateParameter(string parameterName, SqlDbType dbType, int? size, object value, bool isOutput)
        {
            return CreateParameter(parameterName, dbType, size, value, isOutput, null);
        }

        /// <summary>
        ///		Create a System.Data.SqlClient.SqlParameter object configured with the needed parameters
        /// </summary>
        /// <param name="parameterName">Stored Procedure parameter associated with this object.</param>
        /// <param name="dbType">System.Data.SqlDbType datatype that represents the database column this parameter is associated with.</param>
        /// <param name="value">Value to assign to this parameter.</param>
        /// <param name="isOutput">Set to true if this is an output parameter.</param>
        /// <returns>System.Data.SqlClient.SqlParameter</returns>
        public static IDbDataParameter CreateParameter(string parameterName, SqlDbType dbType, object value, bool isOutput)
        {
            return CreateParameter(parameterName, dbType, null, value, isOutput, null);
        }

        /// <summary>
        ///		Create a System.Data.SqlClient.SqlParameter object configured with the needed parameters
        /// </summary>
        /// <param name="parameterName">Stored Procedure parameter associated with this object.</param>
        /// <param name="dbType">System.Data.SqlDbType datatype that represents the database column this parameter is associated with.</param>
        /// <param name="size">The size of the parameter.  See SqlParamter.Size</param>
        /// <param name="value">Value to assign to this parameter.</param>
        /// <param name="isOutput">Set to true if this is an output parameter.</param>
        /// <returns>System.Data.SqlClient.SqlParameter</returns>
	    public static IDbDataParameter CreateParameter(string parameterName, SqlDbType dbType, int? size, object value, bool isOutput, string typeName)
        {
            SqlParameter param;
            // Size is only passed when given, so otherwise SqlParameter infers it from the value.
            if (size.HasValue)
            {
                param = new SqlParameter(parameterName, dbType, size.Value);
            }
            else
            {
                param = new SqlParameter(parameterName, dbType);
            }
            
            // The value is stored as given; null is not turned into DBNull here, unlike the
            // two-argument overload below.
            param.Value = value;
            if (isOutput)
            {
                param.Direction = ParameterDirection.Output;
            }
            // TypeName is only set for a non-empty name, as needed for table-valued parameters.
            if(!string.IsNullOrEmpty(typeName))
            {
                param.TypeName = typeName;
            }
            return param;
        }

        /// <summary>
		///		Create a System.Data.SqlClient.SqlParameter object configured with the needed parameters
		/// </summary>
		/// <param name="parameterName">Stored Procedure parameter associated with this object.</param>
		/// <param name="value">Value to assign to this parameter.</param>
		/// <returns>System.Data.SqlClient.SqlParameter</returns>
        public static IDbDataParameter CreateParameter(string parameterName, object value)
		{
		    // Null becomes DBNull.Value and the SQL type is inferred from the value.
		    return new SqlParameter(parameterName, value ?? DBNull.Value);
		}

        /// <summary>
        ///		Builds a statement that selects Scope_Identity() into the given parameter
        /// </summary>
        /// <param name="parameterName">Stored Procedure parameter associated with this object.</param>
        /// <returns>SQL statement text</returns>
		public static string GetIdentity(string parameterName)
		{
			// Example: "@Id" yields "    Select @Id = Scope_Identity()", meant to be appended to
			// an insert batch.
			return string.Format("    Select {0} = Scope_Identity()", parameterName);
		}

        /// <summary>
        ///		Close a database connection
        /// </summary>
        /// <param name="connection">Connection object to close</param>
        public static void CloseConnection(IDbConnection connection)
        {
            if (connection != null && connection.State == ConnectionState.Open)
            {
                connection.Close();
            }
        }

	    /// <summary>
	    ///		Copies the data in a datareader to another table in the database. bypasses tricky conversion problems around date/time formats
	    /// </summary>
	    /// <param name="reader">Some data reader</param>
	    /// <param name="tableName">Table to copy to</param>
	    /// <param name="columnMappings"></param>
	    /// <param name="transaction">The database transaction for this operation</param>
	    public static void BulkInsert(IDataReader reader, string tableName, Dictionary<string, string> columnMappings, SqlTransaction transaction)
	    {
	        BulkInsert(reader, tableName, columnMappings, transaction, MxAppSettings.ConnectionString);
	    }

        /// <summary>
        ///		Copies the data in a datareader to another table in the database. bypasses tricky conversion problems around date/time formats
        /// </summary>
        /// <param name="reader">Some data reader</param>
        /// <param name="tableName">Table to copy to</param>
        /// <param name="columnMappings"></param>
        /// <param name="transaction">The database transaction for this operation</param>
        /// <param name="connectionString">Database connection string</param>
	    public static void BulkInsert(IDataReader reader, string tableName, Dictionary<string, string> columnMappings, SqlTransaction transaction, string connectionString)
	    {
	        SqlConnection connection = null;
	        try
	        {
	            // Without a transaction a new connection is opened here and closed in finally;
	            // with one, the transaction's connection is borrowed and left open for the caller.
	            if (transaction == null)
	            {
	                connection = CreateSqlConnection(connectionString);
	                connection.Open();
	            }
	            else
	            {
	                connection = transaction.Connection;
	            }

	            using (var bulkCopy = new SqlBulkCopy(connection,
	                SqlBulkCopyOptions.Default, transaction))
	            {
	                if (columnMappings != null)
	                {
	                    foreach (var kvp in columnMappings)
	                    {
	                        bulkCopy.ColumnMappings.Add(
	                            kvp.Key,
	                            kvp.Value);
	                    }
	                }

	                bulkCopy.DestinationTableName = tableName;

	                // Write data
	                bulkCopy.WriteToServer(reader);
	            }
	        }
	        catch (Exception ex)
	        {
	            // HandleException may itself throw a wrapped data exception; otherwise the
	            // original is rethrown only when the policy asks, and is swallowed when it does
	            // not.
	            if (HandleException(ex))
	            {
	                throw;
	            }
	        }
	        finally
	        {
	            if (transaction == null)
	            {
	                CloseConnection(connection);
	            }
	        }
	    }

        /// <summary>
		///		Fill a dataset.
		/// </summary>
		/// <param name="ds">Dataset object to fill</param>
		/// <param name="command">System.Data.SqlClient.SqlCommand used to connect to the database and populate the dataset.</param>
		/// <param name="sTableName">Name of the table to give this table in the dataset.</param>
        public static void FillDataset(ref DataSet ds, IDbCommand command, string sTableName)
		{
			FillDataset(ref ds, command, sTableName, false);
		}

		/// <summary>
		///		Fill a dataset.
		/// </summary>
		/// <param name="ds">Dataset object to fill</param>
		/// <param name="command">System.Data.SqlClient.SqlCommand used to connect to the database and populate the dataset.</param>
		/// <param name="sTableName">Name of the table to give this table in the dataset.</param>
		/// <param name="fillPrimaryKey">true to have the DataSet fill the primary key information.  Only use is when you need to have the same dataset be able to be updated back to the database.</param>
        public static void FillDataset(ref DataSet ds, IDbCommand command, string sTableName, bool fillPrimaryKey)
		{
			// Throws InvalidCastException unless the command is a SqlCommand. Because ds is passed
			// by ref, a null dataset is replaced with a new one the caller receives.
			var da = new SqlDataAdapter((SqlCommand) command);
            if (ds == null)
                ds = new DataSet();
			// AddWithKey also loads primary-key schema so the filled table can later be updated
			// back through an adapter.
			if (fillPrimaryKey)
				da.MissingSchemaAction = MissingSchemaAction.AddWithKey;
			else
				da.MissingSchemaAction = MissingSchemaAction.Add;
        	da.Fill(ds, sTableName);
        }

		/// <summary>
		///		Handle a System.Exception
		/// </summary>
		/// <param name="exception">Exception to handle</param>
		/// <remarks>
		/// - Logs the exception by using the Microsoft Enterprise Library Exception Block
		/// </remarks>
		/// <returns>True if the exception should be rethrown by the caller</returns>
        public static bool HandleException(Exception exception)
        {
            var ex = exception as SqlException;

            // The policy runs first, so every exception is logged even when a typed exception is
            // thrown below instead of returning.
            var returnValue = ExceptionPolicy.HandleException(exception, "Data Policy");

            if (ex != null)
            {
                //we mark a user exception
                // Numbers from UserError up are raised by the application's own SQL (an ad hoc
                // error is exactly 50000); a number matching an ErrorType member maps to that
                // member, any other gives Unknown.
                if (ex.Number >= DataHelper.UserError)
                {
					var type = MxDataException.ErrorType.Unknown;
                    if (Enum.IsDefined(typeof (MxDataException.ErrorType), ex.Number))
                    {
                        type = (MxDataException.ErrorType) ex.Number;
                    }

                    throw new MxDataException(ex.Message, type, ex);
                }

                //We wrap up constraint exceptions
                if (ex.Number == 547)
                {
                    throw new MxConstraintException(ex.Message, ex);
                }

                //We wrap up unique index exceptions
                if(ex.Number == 2601 || ex.Number == 2627)
                {
                    throw new MxUniqueIndexException(ex.Message, ex);
                }
            }

            return returnValue;
        }

        /// <summary>
		///		Replaces a null string with DbNull.Value
		/// </summary>
        /// <param name="parameter">Parameter to convert.</param>
		/// <returns>DBNull.Value if parameter was null, otherwise the parameter is returned.</returns>
		public static object ParameterDbValue(string parameter)
		{
			if (parameter == null)
				return DBNull.Value;
			return parameter;
		}

        /// <summary>
		///		Replaces a null Int32 with DbNull.Value
		/// </summary>
        /// <param name="parameter">Parameter to convert.</param>
		/// <returns>DBNull.Value if parameter was int.MinValue, otherwise the parameter is returned.</returns>
		public static object ParameterDbValue(int parameter)
		{
			// The MinValue of each numeric type stands for null, so that exact value can never be
			// sent as data.
			if (parameter == int.MinValue)
				return DBNull.Value;
			return parameter;
		}

        public static object ParameterDbValue(long parameter)
        {
            if (parameter == long.MinValue)
                return DBNull.Value;
            return parameter;
        }

        /// <summary>
		///		Replaces a null short with DbNull.Value
		/// </summary>
        /// <param name="parameter">Parameter to convert.</param>
		/// <returns>DBNull.Value if parameter was short.MinValue, otherwise the parameter is returned.</returns>
		public static object ParameterDbValue(short parameter)
		{
			if (parameter == short.MinValue)
				return DBNull.Value;
			return parameter;
		}

        /// <summary>
		///		Returns the byte parameter unchanged
		/// </summary>
		/// <param name="parameter">Parameter to convert.</param>
		/// <returns>The parameter.</returns>
        public static object ParameterDbValue(byte parameter)
        {
            return parameter;
        }

        /// <summary>
        ///		Replaces a null DateTime object with DbNull.Value
        /// </summary>
        /// <param name="parameter">Parameter to convert.</param>
        /// <returns>DBNull.Value if parameter was MxConstants.DATE_NULL, otherwise the parameter is returned.</returns>
		public static object ParameterDbValue(DateTime parameter)
		{
			if (parameter == MxConstants.DATE_NULL)
				return DBNull.Value;
			return parameter;
		}

		public static object ParameterDbValue(double parameter)
		{
			if (parameter == double.MinValue)
				return DBNull.Value;
			return parameter;
		}

		public static object ParameterDbValue(decimal parameter)
		{
			if (parameter == decimal.MinValue)
				return DBNull.Value;
			return parameter;
		}

        /// <summary>
        ///		Returns the parameter, but needed to appease the ML
        /// </summary>
        /// <param name="parameter">Parameter to convert.</param>
        public static bool ParameterDbValue(bool parameter)
        {
            return parameter;
        }

        /// <summary>
        ///		Replaces a null long with DbNull.Value
        /// </summary>
        /// <param name="parameter">Parameter to convert.</param>
        /// <returns>DBNull.Value if parameter was null or long.MinValue, otherwise the parameter is returned.</returns>
        public static object ParameterDbValue(long? parameter)
        {
            if (parameter == null)
                return DBNull.Value;

            // Delegates to the non-nullable overload, so long.MinValue also maps to DBNull.
            return ParameterDbValue(parameter.Value);
        }

        /// <summary>
        ///		Replaces a null Int32 with DbNull.Value
        /// </summary>
        /// <param name="parameter">Parameter to convert.</param>
        /// <returns>DBNull.Value if parameter was null, otherwise the parameter is returned.</returns>
        public static object ParameterDbValue(int? parameter)
        {
            if (parameter == null)
                return DBNull.Value;

            return ParameterDbValue(parameter.Value);
        }

        /// <summary>
        ///		Replaces a null byte with DbNull.Value
        /// </summary>
        /// <param name="parameter">Parameter to convert.</param>
        /// <returns>DBNull.Value if parameter was null, otherwise the parameter is returned.</returns>
        public static object ParameterDbValue(byte? parameter)
        {
            if (parameter == null)
                return DBNull.Value;

            // Returns the value directly, since the byte overload has no sentinel.
            return parameter.Value;
        }

        /// <summary>
        ///		Replaces a null short with DbNull.Value
        /// </summary>
        /// <param name="parameter">Parameter to convert.</param>
        /// <returns>DBNull.Value if parameter was null, otherwise the parameter is returned.</returns>
        public static object ParameterDbValue(short? parameter)
        {
            if (parameter == null)
                return DBNull.Value;

            return ParameterDbValue(parameter.Value);
        }

        /// <summary>
        ///		Replaces a null DateTime object with DbNull.Value
        /// </summary>
        /// <param name="parameter">Parameter to convert.</param>
        /// <returns>DBNull.Value if parameter was null, otherwise the parameter is returned.</returns>
        public static object ParameterDbValue(DateTime? parameter)
		{
			if (parameter == null)
				return DBNull.Value;

			return ParameterDbValue(parameter.Value);
		}

		public static object ParameterDbValue(double? parameter)
		{
			if (parameter == null)
				return DBNull.Value;

			return ParameterDbValue(parameter.Value);
		}

		public static object ParameterDbValue(decimal? parameter)
		{
			if (parameter == null)
				return DBNull.Value;

			return ParameterDbValue(parameter.Value);
		}

        /// <summary>
        ///		Returns the DataTable parameter unchanged
        /// </summary>
        /// <param name="parameter">Parameter to convert.</param>
        /// <returns>The parameter.</returns>
        public static object ParameterDbValue(DataTable parameter)
		{
			return parameter;
		}

        /// <summary>
        ///		Replaces a null object with DbNull.Value
        /// </summary>
        /// <param name="parameter">Parameter to convert.</param>
        /// <returns>DBNull.Value if parameter was null, otherwise the parameter is returned.</returns>
        public static object ParameterDbValue(object parameter)
        {
            if (parameter == null)
                return DBNull.Value;
            return parameter;
        }

        /// <summary>
		///		Gets the value from a System.Data.SqlClient.SqlParameter object.  Used 
        ///     with stored procedures that have an output parameter
		/// </summary>
        /// <param name="parameter">System.Data.SqlClient.SqlParameter object</param>
        /// <returns>Value of the parameter.</returns>
        /// <example>
        ///     <code>
        ///         int iLastID = DataHelper.GetOutputValue<int>(param_ID);
        ///     </code>
        /// </example>
        public static T GetOutputValue<T>(IDbDataParameter parameter)
        {
            // A DBNull output value makes this cast throw unless T is object; read it only after
            // the command has executed.
            return (T)((SqlParameter)parameter).Value;
        }

        /// <summary>
		///		Gets the value from the output of an Identity() command in a stored procedure.  Used 
        ///     with stored procedures that have an identity statement to determine the primary key of
        ///     a table
		/// </summary>
        /// <param name="command">System.Data.SqlClient.SqlCommand object used to contain the Identity statment and special parameter</param>
        /// <param name="parameterName">Name of the parameter used to create the Identity statement</param>
        /// <returns>Primary key of a table</returns>
        /// <example>
        ///     <code>
        ///         int iLastID = DataHelper.GetIdentityValue<int>(cmdInsert, MxConstants.SPARM_IDENTITY);
        ///     </code>
        /// </example>
		public static T GetIdentityValue<T>(IDbCommand command, string parameterName)
		{
			return (T)((SqlParameter)command.Parameters[parameterName]).Value;
        }

        /// <summary>
		///		Shortcut for a cast.  Mostly used for static functions that return objects to help people see a return type
		/// </summary>
        /// <param name="p">Object to convert</param>
        /// <returns>p, but cast to T</returns>
        /// <example>
        ///     <code>
        /// return DataHelper.OutputValue<decimal>(p);
        ///     </code>
        /// </example>
        public static T OutputValue<T>(object p)
        {
            return (T)p;
        }

        /// <summary>
		///		Begins transaction on address connection
		/// </summary>
		/// <returns>SqlTransaction</returns>
		public static SqlTransaction BeginTransaction()
		{
            return BeginTransaction("", IsolationLevel.ReadCommitted);
		}

        /// <summary>
		///		Begins transaction on address connection
		/// </summary>
        /// <param name="isolationLevel">IsolationLevel of the transaction for address connection</param>
		/// <returns>SqlTransaction</returns>
		public static SqlTransaction BeginTransaction(IsolationLevel isolationLevel)
		{
            return BeginTransaction("", isolationLevel);
		}

		/// <summary>
		///		Begins transaction on given connection
		/// </summary>
		/// <param name="transactionName">LocalTransaction name the given connection</param>
		/// <returns>SqlTransaction</returns>
		public static SqlTransaction BeginTransaction(string transactionName)
		{
            return BeginTransaction(transactionName, IsolationLevel.ReadCommitted);
		}

		/// <summary>
		///		Begins transaction on given connection
		/// </summary>
		/// <param name="transactionName">LocalTransaction name the given connection</param>
        /// <param name="isolationLevel">IsolationLevel of the transaction for the given connection</param>
		/// <returns>SqlTransaction</returns>
        public static SqlTransaction BeginTransaction(string transactionName, IsolationLevel isolationLevel)
		{
			SqlTransaction transaction;
            // Opens a new connection on the default connection string that the caller owns via the
            // transaction; CommitTransaction or RollbackTransaction close it.
            SqlConnection cn = CreateSqlConnection();
            cn.Open();
            // An empty name starts an unnamed transaction; a null name takes the named overload.
            if (transactionName == string.Empty)
            {
                transaction = cn.BeginTransaction(isolationLevel);
            }
            else
            {
                transaction = cn.BeginTransaction(isolationLevel, transactionName);
            }
			return transaction;
		}

        /// <summary>
		///		Commits the database changes being made under the transaction object, and closes the connection
        ///     that the transaction was opened on.
		/// </summary>
        /// <param name="transaction">Transaction to commit</param>
		public static void CommitTransaction(IDbTransaction transaction)
		{
			// The connection is captured first because SqlTransaction.Connection becomes null
			// after Commit or Rollback.
			var connection = ((SqlTransaction)transaction).Connection;
			transaction.Commit(); 
            CloseConnection(connection);
		}

        /// <summary>
        ///		Rollbacks the database changes being made under the transaction object, and closes the connection
        ///     that the transaction was opened on.
        /// </summary>
        /// <param name="transaction">Transaction to rollback</param>
        public static void RollbackTransaction(IDbTransaction transaction)
		{
			var connection = ((SqlTransaction)transaction).Connection;
			transaction.Rollback();
            CloseConnection(connection);
		}

        /// <summary>
        ///		Tries to retrive a cell value from a DataReader.
        /// </summary>
        /// <param name="reader">IDataReader to get value from</param>
        /// <param name="columnName">Cell/Column name</param>
        /// <param name="defaultValue">The default value to use when the cell is a NULL</param>
        /// <returns>T - Cell's value or defaultValue</returns>
        /// <example>
        ///     <code>
        /// int? i = DataHelper.TryGetValueFromReader<int?>(dr, "MyColumn", null);
        /// </code>
        /// </example>
        public static T TryGetValueFromReader<T>(IDataReader reader, string columnName, T defaultValue)
        {
            // Extended readers supply their own lookup and conversion.
            if (reader is IExtendedDataReader)
            {
                return ((IExtendedDataReader)reader).TryGetValue(columnName, defaultValue);
            }
            object value;

            try
            {
                value = reader[columnName];
            }
            catch (System.IndexOutOfRangeException)
            {
                value = null;
            }

            if (value == null || value == DBNull.Value)
            {
                return defaultValue;
            }
            if(typeof(T) != value.GetType())
            {
                // Convert.ChangeType cannot target Nullable<T>, so a nullable T converts to its
                // underlying type; enums still fail here when the stored type differs.
                return (T)Convert.ChangeType(value, Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T));
            }
            return (T)value;
        }

        /// <summary>
        ///		Tries to retrive a cell value from a DataRow.
        /// </summary>
        /// <param name="row">DataRow to get value from</param>
        /// <param name="columnName">Cell/Column name</param>
        /// <param name="defaultValue">The default value to use when the cell is a NULL</param>
        /// <returns>T - Cell's value or defaultValue</returns>
        /// <eaxmple>
        ///     <code>
        /// var value = DataHelper.TryGetValue<string>(drRow, "AccountBid", "");
        /// </code>
        /// </eaxmple>
        public static T TryGetValueFromRow<T>(DataRow row, string columnName, T defaultValue)
        {
            object value;
            if (row.Table.Columns.Contains(columnName))
            {
                value = row[columnName];
            }
            else
            {
                value = null;
            }
            var type = typeof(T);

            if (value == null || value == DBNull.Value)
            {
                return defaultValue;
            }
            // Any generic T is treated as Nullable<T>: the value is converted to the underlying
            // type, for example an Int64 cell read as int?.
            if (type.IsGenericType)
            {
                return (T) Convert.ChangeType(value, new NullableConverter(type).UnderlyingType);
            }
            if (type.IsEnum)
            {
                // Enums are unboxed directly, so the cell must hold exactly the enum's underlying
                // type.
                return (T)value;
            }
            return typeof(T) != value.GetType() ? (T)Convert.ChangeType(value, typeof(T)) : (T)value;
        }

        /// <summary>
        ///		Tries to retrive a cell value from a Dictionary.
        /// </summary>
        /// <param name="dictionary">Dictionary to get value from</param>
        /// <param name="key">Cell/Column name</param>
        /// <param name="defaultValue">The default value to use when the cell is a NULL</param>
        /// <returns>T - Cell's value or defaultValue</returns>
        public static T TryGetValueFromDictionary<T>(IDictionary dictionary, string key, T defaultValue)
        {
            if (dictionary.Contains(key))
            {
                var type = typeof(T);
                var returnValue = dictionary[key];

                if (returnValue == null)
                    return defaultValue;

                // Enum names or numeric strings are parsed case-sensitively; a non-enum-named
                // string throws.
                if (type.IsEnum && returnValue is string)
                {
                    return (T)Enum.Parse(type, Convert.ToString(returnValue));
                }

                // A nullable target with a blank or empty value falls through to the default below
                // instead of failing the conversion.
                if(type.IsGenericType && type.IsValueType && returnValue != null && !string.IsNullOrEmpty(returnValue.ToString()))
                {
                    return (T)Convert.ChangeType(returnValue, new NullableConverter(type).UnderlyingType);
                }
                if(type.IsGenericType && type.IsValueType)
                {
                    if (returnValue == null || string.IsNullOrEmpty(returnValue.ToString()))
                    {
                        return defaultValue;
                    }
                }
                if (typeof(T) != returnValue.GetType())
                {
                    //Decimals need to be parsed a little more elegantly
                    if(typeof(T) == typeof(decimal))
                    {
                        // Allows exponent, thousands separators and a trailing sign, for example
                        // "1,234.5-" becomes -1234.5, under the current culture.
                        returnValue = decimal.Parse(returnValue.ToString(), System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowTrailingSign | System.Globalization.NumberStyles.AllowThousands);
                    }

                    return (T)Convert.ChangeType(returnValue, typeof(T));
                }
                return (T)returnValue;
            }
            return defaultValue;
        }

        /// <summary>
        ///		Tries to retrive a cell value from a XmlAttribute.
        /// </summary>
        /// <param name="attribute">XmlAttribute to get value from</param>
        /// <param name="defaultValue">The default value to use when the cell is a NULL</param>
        /// <returns>T - Cell's value or defaultValue</returns>
        public static T TryGetValueFromAttribute<T>(XmlAttribute attribute, T defaultValue)
        {
            object value;
            if (attribute != null)
            {
                value = attribute.Value;
            }
            else
            {
                value = null;
            }
            var type = typeof(T);

            
            if (value == null || value == DBNull.Value)
            {
                return defaultValue;
            }
            if (type.IsGenericType)
            {
                return (T)Convert.ChangeType(value, new NullableConverter(type).UnderlyingType);
            }
            return typeof(T) != value.GetType() ? (T)Convert.ChangeType(value, typeof(T)) : (T)value;
        }

        /// <summary>
        ///		Tries to retrive a cell value from a XmlNode.
        /// </summary>
        /// <param name="node">XmlNode to get value from</param>
        /// <param name="name"></param>
        /// <param name="defaultValue">The default value to use when the cell is a NULL</param>
        /// <returns>T - Cell's value or defaultValue</returns>
        public static T TryGetValueFromNode<T>(XmlNode node, string name, T defaultValue)
        {
            if (node == null)
                return defaultValue;
            
            object value;
            var child = node.SelectSingleNode(name);
            // Only the first child's value is read, so for <Name>abc</Name> the text "abc" is
            // used; an empty element yields the default.
            if (child != null && child.HasChildNodes)
            {
                value = child.FirstChild.Value;
            }
            else
            {
                value = null;
            }
            var type = typeof(T);
            
            if (value == null || value == DBNull.Value)
            {
                return defaultValue;
            }
            if (type.IsGenericType)
            {
                return (T)Convert.ChangeType(value, new NullableConverter(type).UnderlyingType);
            }
            return typeof(T) != value.GetType() ? (T)Convert.ChangeType(value, typeof(T)) : (T)value;
        }

        public static T TryGetValueFromJToken<T>(JToken token, string key, T defaultValue)
        {
            // The token's string form goes through ChangeType, so nullable or enum targets throw.
            if(token[key] != null)
                return (T)Convert.ChangeType(token[key].ToString(), typeof (T));

            return defaultValue;
        }

        public static List<T> TryGetValueFromJToken<T>(JToken token, string key, List<T> defaultValue)
        {
            if (token[key] != null)
                return token[key].Select(y => (T)Convert.ChangeType(y.ToString(), typeof(T))).ToList();

            return defaultValue;
        }

        /// <summary>
		///		Tries to set a cell value in a datarow (works best with strings).
		/// </summary>
		/// <param name="row">Datarow to set value in</param>
		/// <param name="columnName">Cell/Column name</param>
        /// <param name="input">Value to set</param>
		public static void TrySetValueInRow<T>(DataRow row, string columnName, string input)
		{
			try
            {
                var converter = TypeDescriptor.GetConverter(typeof(T));
                // Any conversion or assignment failure is swallowed and the row is left unchanged.
                var v = converter.ConvertFromString(input);

				row[columnName] = v;
			}
			catch {}
		}

		/// <summary>
		///		Tries to set a cell value in a datarow (works best with strings).
		/// </summary>
		/// <param name="row">Datarow to set value in</param>
		/// <param name="columnName">Cell/Column name</param>
        /// <param name="input">Value to set</param>
        /// <param name="defaultValue">The default value to use when the cell is a NULL</param>
        public static void TrySetValueInRow<T>(DataRow row, string columnName, string input, T defaultValue)
		{
			try
            {
                var converter = TypeDescriptor.GetConverter(typeof(T));
                var v = converter.ConvertFromString(input);
			
				row[columnName] = v;
			}
			catch 
			{
				// On failure the default is written, so the column always receives a value.
				row[columnName] = defaultValue;
			}
		}

		public static bool IsDatabaseDoubleByte
		{
			get
			{
				if (!_isDatabaseDoubleByte.HasValue)
				{
					try
					{
                        using (var connection = CreateDbConnection())
						{
						    connection.Open();
						    // Uses a schema-only read of tbEntity.Entity to learn whether the
						    // database stores text as nvarchar; no rows are fetched.
						    using (IDataReader reader = new MxDataReader(CreateCommand("SELECT Entity FROM tbEntity WHERE Entity = NULL;", connection, CommandType.Text, null)
						        .ExecuteReader(CommandBehavior.SchemaOnly | CommandBehavior.CloseConnection)))
						    {
						        if (DataHelper.TryGetValueFromRow(reader.GetSchemaTable().Rows[0], "DataTypeName", "").ToLower() ==
						            "nvarchar")
						        {
						            _isDatabaseDoubleByte = true;
						            return true;
						        }
						    }
						}
	                    _isDatabaseDoubleByte = false;
					}
					catch(Exception e)
					{
						DataHelper.HandleException(e);
						// A failed probe is not cached, so the next read tries again.
						return false;
					}
				}
				return _isDatabaseDoubleByte.Value;
			}
		}

		public static SqlDbType SqlVarCharType
		{
			get
			{
				// Follows the cached IsDatabaseDoubleByte so parameters use N types only on a
				// Unicode schema.
				return _sqlVarCharType ?? (_sqlVarCharType = (IsDatabaseDoubleByte ? SqlDbType.NVarChar : SqlDbType.VarChar)).Value;
			}
		}

		public static SqlDbType SqlCharType
		{
			get
			{
				return _sqlCharType ?? (_sqlCharType = (IsDatabaseDoubleByte ? SqlDbType.NChar : SqlDbType.Char)).Value;
			}
		}

		public static SqlDbType SqlTextType
		{
			get
			{
				return _sqlTextType ?? (_sqlTextType = (IsDatabaseDoubleByte ? SqlDbType.NText : SqlDbType.Text)).Value;
			}
		}

        /// <summary>
        /// Converts a list to a single column datatable, with a column named Value of the data type provided.
        /// To be used as a table-valued parameter of a stored procedure.
        /// </summary>
        /// <typeparam name="T">type of values in this list</typeparam>
        /// <param name="values">List of values to be inserted into datatable</param>
        /// <returns>DataTable for bulk insert</returns>
        public static DataTable CreateDataTable<T>(List<T> values)
        {
            DataTable tbl = new DataTable();
            // The column is named Value and typed as T, so the table-valued type on the server
            // must match.
            tbl.Columns.Add(new DataColumn("Value", typeof(T)));
            
            foreach (T value in values)
            {
                DataRow row = tbl.NewRow();
                row[0] = value;
                tbl.Rows.Add(row);
            }
            return tbl;
        }

        /// <summary>
        /// Reads the first column of every row returned by the reader delegate into a list.
        /// </summary>
        /// <typeparam name="T">type of values in table to be returned as list</typeparam>
        /// <param name="cardsToCheck">Datatable (not used)</param>
        /// <param name="readerDelegate">Delegate which returns a data reader</param>
        /// <returns>List of values from first column of the reader</returns>
        public static List<T> GetListFromReader<T>(DataTable cardsToCheck, Func<IDataReader> readerDelegate)
        {
            var ids = new List<T>();

            // Grab the ids out of the reader
            using (var reader = readerDelegate())
            {
                while (reader.Read())
                {
                    // A direct unbox: the first column's type must be exactly T, and a NULL cell
                    // throws.
                    ids.Add((T)reader.GetValue(0));
                }
            }
            return ids;
        }
    }
}
