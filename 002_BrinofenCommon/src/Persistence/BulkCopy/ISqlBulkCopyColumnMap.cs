/*
 * Fluent step for one mapped column: set its type or a default value, then return to the map
 * through And.
 */
namespace Brinofen.Common.Persistence.BulkCopy
{
    using System.Data.SqlClient;
    using System.Linq.Expressions;

    public interface ISqlBulkCopyColumnMap<T>
    {
        ISqlBulkCopyMap<T> And { get; }

        ISqlBulkCopyColumnMap<T> OfType<U>();
        ISqlBulkCopyColumnMap<T> HavingDefaultValue<U>(U value);
    }
}
