/*
 * Runs stored procedures that keep aggregate tables in shape: updating their partition schemes and
 * purging rows older than a weekly or monthly retention period. Purge drives the flow. It updates
 * both partition schemes, then walks the table entries of one section and sends each table to the
 * weekly or the monthly purge, stopping early once the task controller reports cancellation. Each
 * procedure runner either opens and closes its own connection or borrows the connection of a
 * caller's transaction and leaves it open. Exceptions go to DataHelper.HandleException and are
 * rethrown only when it returns true; otherwise they are swallowed.
 */
namespace Brinofen.Common.Aggregation
{
	using System;
	using System.Data.SqlClient;
	using System.Data.SqlTypes;

	using Data;
	using Configuration;
	using RENVATEC.Utilities;
	using Interfaces.Model;
    using System.Data;
    using Contracts;
    using Enums;

	public abstract class BaseAggregationRepository
	{
		/// <summary>
		/// Both procedures run outside any transaction, each on a connection of its own. If the
		/// first fails and HandleException does not ask for a rethrow, the second still runs.
		/// </summary>
		public virtual void UpdatePartitionScheme()
		{
			RunAggregationProc("qryRENVATEC_Forecasting_UpdateAggregationPartitionScheme", null);
			RunAggregationProc("qryRENVATEC_Reporting_UpdateMonthlyAggregationPartitionScheme", null);
		}

        public virtual void PurgeAggregateTable(TablePurgeInfo tableInfo, IDbTransaction transaction = null)
        {
            // A null tableInfo throws here, before the try block, so that exception never reaches
            // HandleException.
            var strTableName = tableInfo.TableName;
            var strPurgeTableName = tableInfo.PurgeTableName;
            var nWeeksToRetain = tableInfo.WeeksToRetain;

            var procName = string.Format("qryRENVATEC_Forecasting_PurgeAggregateTable");
            IDbConnection cnn = null;
            try
            {
                // With no transaction this method owns the connection. With a transaction it uses
                // the transaction's connection, and the command is created with that transaction
                // so it runs inside it.
                if (transaction == null)
                {
                    cnn = DataHelper.CreateDbConnection();
                    cnn.Open();
                }
                else
                {
                    cnn = transaction.Connection;
                }

                var cmd = DataHelper.CreateCommand(procName, cnn, CommandType.StoredProcedure, transaction);
                cmd.Parameters.Add(DataHelper.CreateParameter("@tableName", SqlDbType.VarChar, DataHelper.ParameterDbValue(strTableName)));
                cmd.Parameters.Add(DataHelper.CreateParameter("@purgeTableName", SqlDbType.VarChar, DataHelper.ParameterDbValue(strPurgeTableName)));
                cmd.Parameters.Add(DataHelper.CreateParameter("@weeksToRetain", SqlDbType.Int, DataHelper.ParameterDbValue(nWeeksToRetain)));

                cmd.ExecuteNonQuery();
                cmd.Dispose();
            }
            catch (Exception e)
            {
                if (DataHelper.HandleException(e))
                    throw;
            }
            finally
            {
                // Only a connection opened by this method is closed. A transaction's connection
                // must stay open for the caller to commit or roll back.
                if (transaction == null)
                {
                    DataHelper.CloseConnection(cnn);
                }
            }
        }

        /// <summary>
        /// This is the same pattern as the weekly purge, but it calls the reporting procedure and
        /// passes MonthsToRetain in place of WeeksToRetain.
        /// </summary>
        public virtual void PurgeMonthlyAggregateTable(TablePurgeInfo tableInfo, IDbTransaction transaction = null)
        {
            var strTableName = tableInfo.TableName;
            var strPurgeTableName = tableInfo.PurgeTableName;
            var nMonthsToRetain = tableInfo.MonthsToRetain;

            var procName = string.Format("qryRENVATEC_Reporting_PurgeMonthlyAggregateTable");
            IDbConnection cnn = null;
            try
            {
                if (transaction == null)
                {
                    cnn = DataHelper.CreateDbConnection();
                    cnn.Open();
                }
                else
                {
                    cnn = transaction.Connection;
                }

                var cmd = DataHelper.CreateCommand(procName, cnn, CommandType.StoredProcedure, transaction);
                cmd.Parameters.Add(DataHelper.CreateParameter("@tableName", SqlDbType.VarChar, DataHelper.ParameterDbValue(strTableName)));
                cmd.Parameters.Add(DataHelper.CreateParameter("@purgeTableName", SqlDbType.VarChar, DataHelper.ParameterDbValue(strPurgeTableName)));
                cmd.Parameters.Add(DataHelper.CreateParameter("@monthsToRetain", SqlDbType.Int, DataHelper.ParameterDbValue(nMonthsToRetain)));

                cmd.ExecuteNonQuery();
                cmd.Dispose();
            }
            catch (Exception e)
            {
                if (DataHelper.HandleException(e))
                    throw;
            }
            finally
            {
                if (transaction == null)
                {
                    DataHelper.CloseConnection(cnn);
                }
            }
		}

        /// <summary>
        /// The partition schemes are updated before any table is purged.
        /// </summary>
        public virtual void Purge(ITaskController taskController, ITablePurgeInfoRepository tableRepo, TablePurgeInfoSection section)
        {
            taskController.SetStatusMsg("Updating partition scheme");
            this.UpdatePartitionScheme();

            foreach (var tableInfo in tableRepo.GetBySection(section))
            {
                // Cancellation is checked before each table, so a table purge already started runs
                // to its end.
                if (taskController.IsCancelled())
                    break;

                taskController.SetStatusMsg(string.Format("Purging {0}", tableInfo.TableName));
                // A positive WeeksToRetain selects the weekly purge. Zero or a negative value
                // falls through to the monthly purge. For example, WeeksToRetain 0 with
                // MonthsToRetain 6 calls the monthly procedure with @monthsToRetain 6.
                if (tableInfo.WeeksToRetain > 0)
                {
                    // No transaction is passed, so each table purge runs on its own connection,
                    // independent of the others.
                    this.PurgeAggregateTable(tableInfo);
                }
                else
                {
                    this.PurgeMonthlyAggregateTable(tableInfo);
                }
            }
        }

		/// <summary>
		/// Returns the count that ExecuteNonQuery reports. It stays 0 when the call throws and
		/// HandleException swallows the exception.
		/// </summary>
		virtual protected int RunAggregationProc(string proc, IDbTransaction transaction)
		{
			int iReturnValue = 0;
			IDbConnection cnn = null;
			try
			{
				if (transaction == null)
				{
					cnn = DataHelper.CreateDbConnection();
					cnn.Open();
				}
				else
				{
					cnn = transaction.Connection;
				}

				var cmd = DataHelper.CreateCommand(proc, cnn, CommandType.StoredProcedure, transaction);

				iReturnValue = cmd.ExecuteNonQuery();
				cmd.Dispose();
			}
			catch (Exception e)
			{
				if (DataHelper.HandleException(e))
					throw;
			}
			finally
			{
				if (transaction == null)
				{
					DataHelper.CloseConnection(cnn);
				}
			}

			return iReturnValue;
		}
	}
}
