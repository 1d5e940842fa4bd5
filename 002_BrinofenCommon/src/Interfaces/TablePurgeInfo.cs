namespace Brinofen.Common.Interfaces.Model
{
    /// <summary>
    /// How long the rows of one aggregate table are kept before they are purged.
    /// </summary>
    public class TablePurgeInfo
    {
        public virtual long Id { get; set; }
        public virtual string Section { get; set; }
        public virtual string TableName { get; set; }
        public virtual string PurgeTableName { get; set; }
        public virtual int WeeksToRetain { get; set; }
        public virtual int MonthsToRetain { get; set; }
    }
}
