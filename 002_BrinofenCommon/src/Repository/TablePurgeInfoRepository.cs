/*
 * Reads the TablePurgeInfo rows for one section through the NHibernate session passed in at
 * construction.
 */
using System.Collections.Generic;
using NHibernate;
using Brinofen.Common.Contracts;
using Brinofen.Common.Data;
using Brinofen.Common.Interfaces.Model;
using Brinofen.Common.Enums;
using Brinofen.Common.ExtensionMethods;

namespace Brinofen.Common.Repository
{
    public class TablePurgeInfoRepository : BaseRepository<TablePurgeInfo, long>, ITablePurgeInfoRepository
    {
        public TablePurgeInfoRepository(ISession session) : base(session) { }

        /// <summary>
        /// Section is compared as text: the enum value's ToString name must equal the stored
        /// Section string exactly.
        /// </summary>
        public IList<TablePurgeInfo> GetBySection(TablePurgeInfoSection section)
        {
            //  build up the query
            return Session.QueryOver<TablePurgeInfo>()
                .Where(x => x.Section == section.ToString()).List();
        }
    }
}
