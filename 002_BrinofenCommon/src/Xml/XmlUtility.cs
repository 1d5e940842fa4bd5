using System;
using System.Text.RegularExpressions;

namespace Brinofen.Common.Xml
{
    /// <summary>
    /// Provides various XML specific utilities.
    /// </summary>
    public class XmlUtility
    {
        /// <summary>
        /// An offset is matched only directly after a full date-time with seconds and an optional
        /// fraction of up to 7 digits. "Z" and bare dates are left unchanged.
        /// </summary>
        private const string TimezoneRegularExpression = @"(?<DATE>\d{4}-\d{2}-\d{2})(?<TIME>T\d{2}:\d{2}:\d{2}(?:\.\d{0,7})?)(?<SIGN>[-+])(?<HOUR>\d{2}):(?<LAST>\d{2})";

        /// <summary>
        /// Removes all UTC offset times, such as -06:00 from the specified XML string.
        /// </summary>
        /// <param name="xmlString">The XML string to remove UTC offsets from.</param>
        /// <returns>String with all UTC Offsets removed.</returns>
        public static string RemoveUTCOffset(string xmlString)
        {
            return Regex.Replace(xmlString, TimezoneRegularExpression, MatchDateAndTime);
        }

        private static string MatchDateAndTime(Match m)
        {
            // The clock time is kept as written and is not converted to UTC; only the offset is
            // dropped.
            return m.Result("${DATE}${TIME}");
        }
    }
}
