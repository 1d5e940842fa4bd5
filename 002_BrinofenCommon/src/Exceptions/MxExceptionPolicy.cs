/*
 * Exception-handling policy names as constants; ValidationHelper passes the same text as Service.
 */
namespace Brinofen.Common.Exceptions
{
    public class MxExceptionPolicy
    {
        public const string Data = "Data Policy";
        public const string Service = "Service Policy";
        public const string UI = "UI Policy";
        public const string MxQrouter = "MxQrouter Policy";

    }
}
