namespace Brinofen.Common.Persistence.Enums
{
    /// <summary>
    /// Whether a unit of work may be committed, and whether it must be a root of its own.
    /// </summary>
    public enum UnitOfWorkCommit
    {
        Never,
        Required,
        ManualIsolated
    }
}
