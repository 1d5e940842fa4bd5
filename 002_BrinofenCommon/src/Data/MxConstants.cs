/*
 * Holds sentinel values that stand for null in numeric and date fields, each the minimum of its
 * type, along with SQL Server date and money limits and licence key constants.
 */
using System;

namespace Brinofen.Common.Data {
    public sealed class MxConstants       
    {        
        // Bit of a hack, but we need a compile time constants for attributes
        public const int INTEGER_NULL = int.MinValue;
        public const long LONG_NULL = long.MinValue;
        public const short SHORT_NULL = short.MinValue;
        public const double DOUBLE_NULL = double.MinValue;
        public const float SINGLE_NULL = float.MinValue;
        /// <summary>
        /// byte.MinValue is 0, so this sentinel equals a stored zero byte.
        /// </summary>
        public const byte BYTE_NULL = byte.MinValue;
        public const string IntegralPrefix = "int_";

        public static readonly decimal DECIMAL_NULL = decimal.MinValue;
        /// <summary>
        /// DateTime cannot be a C# const, so these are static readonly and cannot be used as
        /// attribute arguments.
        /// </summary>
        public static readonly DateTime DATE_NULL = DateTime.MinValue;
        public static readonly DateTime DATETIME_NULL = DateTime.MinValue;
        /// <summary>
        /// SQL Server's datetime type cannot store dates before this one.
        /// </summary>
        public static readonly DateTime SQL_MINDATETIME = new DateTime(1753, 1, 1);
        public static readonly DateTime SQL_MAXDATETIME = new DateTime(3000, 1, 31);      
        /// <summary>
        /// These match the range of the SQL Server money type.
        /// </summary>
        public static readonly decimal SQL_MINMONEY = -922337203685477.5808m;
        public static readonly decimal SQL_MAXMONEY = 922337203685477.5807m;
    
        public struct XceedLicenceKeys
        {
            private string LicenceKey;
            public const string Zip = "YOUR_XCEED_ZIP_LICENCE_KEY";
            public const string FTP = "YOUR_XCEED_FTP_LICENCE_KEY";
        }
        public const string WebSupergooLicence = "YOUR_WEBSUPERGOO_LICENCE_KEY";
    }          
}
