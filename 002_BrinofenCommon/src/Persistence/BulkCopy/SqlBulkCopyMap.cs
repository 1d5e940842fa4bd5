/*
 * Builds a bulk insert of T objects into a SQL Server table through a fluent map. WithColumn
 * registers a property getter against a destination column ordinal. OfType and HavingDefaultValue
 * then adjust that newest column, and And returns to the map. Write turns the items into an
 * in-memory DataTable and hands it to SqlBulkCopy. ExecuteNonQuery runs plain commands on the same
 * connection and transaction, so other statements can be chained before the copy.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using Brinofen.Common.Interfaces.Persistence;
using NHibernate;

namespace Brinofen.Common.Persistence.BulkCopy
{
    public class SqlBulkCopyMap<T> : ISqlBulkCopyMap<T>, ISqlBulkCopyColumnMap<T>
    {
        #region Internal Classes

        private class ColumnData
        {
            public int ColumnOrdinal { get; set; }
            public string ColumnName { get; set; }
            public Type ColumnType { get; set; }
            public Func<T, object> ColumnGetter { get; set; }
            /// <summary>
            /// Written in place of a null getter result; it stays DBNull.Value unless
            /// HavingDefaultValue changes it.
            /// </summary>
            public object DefaultValue { get; set; }
        }

        #endregion

        private readonly SqlConnection _connection;
        private readonly SqlTransaction _transaction;
        private readonly List<ColumnData> _columns;

        #region Constructors

        private SqlBulkCopyMap(SqlConnection connection, SqlTransaction transaction)
        {
            _connection = connection;
            _transaction = transaction;
            _columns = new List<ColumnData>();
        }

        /// <summary>
        /// A throwaway SqlCommand is enlisted in the session's transaction so that its Transaction
        /// property yields the underlying SqlTransaction. This lets the bulk copy and
        /// ExecuteNonQuery run inside the session's transaction. The session connection must be a
        /// SqlConnection or the cast throws.
        /// </summary>
        public static ISqlBulkCopyMap<T> Create(IUnitOfWork uom)
        {
            var conn = (SqlConnection)uom.Session.Connection;
            SqlTransaction trans = null;
            using (var cmd = new SqlCommand())
            {
                uom.Session.Transaction.Enlist(cmd);
                trans = cmd.Transaction;
            }
            return SqlBulkCopyMap<T>.Create(conn, trans);
        }

        public static ISqlBulkCopyMap<T> Create(SqlConnection connection, SqlTransaction transaction = null)
        {
            return new SqlBulkCopyMap<T>(connection, transaction);
        }

        #endregion

        #region ISqlBulkCopyColumnMap Implementation

        ISqlBulkCopyMap<T> ISqlBulkCopyColumnMap<T>.And
        {
            get { return this; }
        }

        /// <summary>
        /// OfType and HavingDefaultValue change the last column added, so they must follow a
        /// WithColumn call. OfType replaces the type inferred from the property.
        /// </summary>
        ISqlBulkCopyColumnMap<T> ISqlBulkCopyColumnMap<T>.OfType<U>()
        {
            _columns[_columns.Count - 1].ColumnType = typeof(U);
            return this;
        }

        ISqlBulkCopyColumnMap<T> ISqlBulkCopyColumnMap<T>.HavingDefaultValue<U>(U value)
        {
            _columns[_columns.Count - 1].DefaultValue = value;
            return this;
        }

        #endregion

        #region ISqlBulkCopyMap Implementation

        ISqlBulkCopyMap<T> ISqlBulkCopyMap<T>.ExecuteNonQuery(string queryText, Action<SqlCommand> cmdInit)
        {
            using (var cmd = new SqlCommand(queryText, _connection, _transaction))
            {
                if (cmdInit != null) cmdInit(cmd);
                cmd.ExecuteNonQuery();
            }
            return this;
        }

        /// <summary>
        /// The expression must be a direct property access such as x =&gt; x.Amount. Anything else,
        /// a reused ordinal or an already mapped property throws InvalidOperationException.
        /// Nullable types are unwrapped, so int? becomes int, because DataTable columns cannot be
        /// typed as Nullable and use DBNull for missing values.
        /// </summary>
        ISqlBulkCopyColumnMap<T> ISqlBulkCopyMap<T>.WithColumn<U>(int ordinal, Expression<Func<T, U>> expression)
        {
            if (_columns.Any(x => x.ColumnOrdinal == ordinal))
                throw new InvalidOperationException("Specified ordinal is already in use.");

            var body = expression.Body as MemberExpression;
            if (body == null)
                throw new InvalidOperationException("Expected member expression.");
            if (body.Member.MemberType != MemberTypes.Property)
                throw new InvalidOperationException("Expected property.");
            var prop = (PropertyInfo)body.Member;
            if (_columns.Any(x => x.ColumnName == prop.Name))
                throw new InvalidOperationException("Specified column has already been added.");

            var func = expression.Compile();
            _columns.Add(new ColumnData
                {
                    ColumnOrdinal = ordinal,
                    ColumnName = prop.Name,
                    ColumnType = Nullable.GetUnderlyingType(prop.PropertyType) ?? prop.PropertyType,
                    ColumnGetter = x => func(x),
                    DefaultValue = DBNull.Value
                });

            return this;
        }

        void ISqlBulkCopyMap<T>.Write(string table, IEnumerable<T> items)
        {
            if (table == null) throw new ArgumentNullException("table");
            if (items == null) throw new ArgumentNullException("items");
            if (!_columns.Any())
                throw new InvalidOperationException("No columns have been defined.");
            // With no items, this returns before any bulk copy is opened; items is enumerated here
            // and again when rows are built.
            if (!items.Any()) return;

            using (var copier = new SqlBulkCopy(_connection, SqlBulkCopyOptions.Default, _transaction))
            {
                var dataTable = new DataTable();
                copier.ColumnMappings.Clear();
                // Source columns follow the order of the WithColumn calls and are mapped by index
                // to the chosen ordinals. Columns added with ordinals 3 then 0 send DataTable
                // column 0 to destination column 3 and column 1 to destination column 0.
                for (int i = 0; i < _columns.Count; i++)
                {
                    var col = _columns[i];
                    dataTable.Columns.Add(col.ColumnName, col.ColumnType);
                    copier.ColumnMappings.Add(i, col.ColumnOrdinal);
                }

                foreach (var item in items)
                {
                    var row = dataTable.NewRow();
                    foreach (var col in _columns)
                        row[col.ColumnName] = col.ColumnGetter(item) ?? col.DefaultValue;
                    dataTable.Rows.Add(row);
                }

                // The timeout is set as high as possible so that a large copy is not cut short.
                copier.BulkCopyTimeout = int.MaxValue;
                copier.DestinationTableName = table;
                copier.WriteToServer(dataTable);
            }
        }

        #endregion
    }
}
