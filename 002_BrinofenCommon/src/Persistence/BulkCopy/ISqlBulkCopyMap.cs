/*
 * Fluent builder for bulk copying: map columns by ordinal from property expressions, optionally
 * run SQL commands, then Write the items into the named table.
 */
namespace Brinofen.Common.Persistence.BulkCopy
{
    using System;
    using System.Linq.Expressions;
    using System.Collections.Generic;
    using System.Data.SqlClient;

    public interface ISqlBulkCopyMap<T>
    {
        ISqlBulkCopyColumnMap<T> WithColumn<U>(int ordinal, Expression<Func<T, U>> expression);
        /// <summary>
        /// Returns the map, so calls can keep chaining.
        /// </summary>
        ISqlBulkCopyMap<T> ExecuteNonQuery(string queryText, Action<SqlCommand> cmdInit = null);
        void Write(string table, IEnumerable<T> items);
    }
}
