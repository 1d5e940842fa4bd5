/*
 * Selects which group of table purge entries a repository returns.
 */
namespace Brinofen.Common.Enums
{
    public enum TablePurgeInfoSection
    {
        Forecasting,
        Financial
    }
}
