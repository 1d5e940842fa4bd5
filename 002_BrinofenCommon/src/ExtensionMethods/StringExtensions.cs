namespace Brinofen.Common.ExtensionMethods
{
    public static class StringExtensions
    {
        /// <summary>
        /// An empty string is kept; only null is replaced by the default.
        /// </summary>
        public static string IsNull(this string input, string defaultValue)
        {
            return input ?? defaultValue;
        }
    }
}
