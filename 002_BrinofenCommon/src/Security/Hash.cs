using System;
using System.Security.Cryptography;
using System.Text;

namespace Brinofen.Common.Security
{
    /// <summary>
    /// Security helper class
    /// </summary>
    public static class Hash
    {

        /// <summary>
        /// Computes the SHA1 hash using UTF8 conversion of a string;
        /// </summary>
        /// <param name="s">The string to hash</param>
        /// <returns>A hex encoded conversion of the SHA1</returns>
        public static string SHA1HashStringForUTF8String(string s)
        {

            var bytes = Encoding.UTF8.GetBytes(s);

            return HexStringFromBytes(SHA1.Create().ComputeHash(bytes));
        }

        /// <summary>
        /// Takes a byte array and converts it to a string in hexadecimal format
        /// Used instead of BitConvert which returns a string with dashes seperating hex digits
        /// </summary>
        /// <param name="bytes">Byte<!-- --> containing the unsigned byte data to be converted to a Hex String.</param>
        /// <returns>Returns a String<!-- --> containing the hexadecimal equivilant of the Byte<!-- -->[] data</returns>
        public static string HexStringFromBytes(byte[] bytes)
        {
            var sb = new StringBuilder();
            foreach (byte b in bytes)
            {
                var hex = b.ToString("x2");
                sb.Append(hex);
            }
            return sb.ToString();
        }
    }
}
