/*
 * Supplies the table purge entries of one section to the aggregation purge loop.
 */
namespace Brinofen.Common.Contracts
{
    using System.Collections.Generic;

    using Enums;

    public interface ITablePurgeInfoRepository
    {
        IList<Interfaces.Model.TablePurgeInfo> GetBySection(TablePurgeInfoSection section);
    }
}
