/*
 * Four string constants, each naming an exception policy, so every use shares one spelling.
 */
namespace Brinofen.Common.Logging
{
    public class MxExceptionPolicy
    {
        public const string Data = "Data Policy";
        public const string Service = "Service Policy";
        public const string UI = "UI Policy";
        public const string MxQrouter = "MxQrouter Policy";
    }
}
