/*
 * Fluent NHibernate mapping of TablePurgeInfo onto dbo.tbTablePurgeInfo: Id uses column
 * TablePurgeInfoId, and each other property uses a column of its own name.
 */
using FluentNHibernate.Mapping;
using Brinofen.Common.Interfaces.Model;

namespace Brinofen.Common.Map
{
    public class TablePurgeInfoMap : ClassMap<TablePurgeInfo>
    {
        public TablePurgeInfoMap()
        {
            Schema("dbo");
            Table("tbTablePurgeInfo");

            Id(x => x.Id, "TablePurgeInfoId");

            Map(x => x.Section);
            Map(x => x.TableName);
            Map(x => x.PurgeTableName);
            Map(x => x.WeeksToRetain);
            Map(x => x.MonthsToRetain);
        }
    }
}
