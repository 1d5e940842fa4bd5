using System;
using System.Reflection;
using System.IO;
using System.Linq;

namespace Brinofen.Common
{
    /// <summary>
    /// Provides commonly required XSLT extensions.
    /// </summary>
    public class XSLTExtensions
    {
        /// <summary>
        /// Extensions the object to string.
        /// </summary>
        /// <param name="str">The STR.</param>
        /// <returns></returns>
        public string ToLower(string str)
        {
            return str.ToLower();
        }

        /// <summary>
        /// Extensions the object to string.
        /// </summary>
        /// <param name="str">The STR.</param>
        /// <returns></returns>
        public string ToUpper(string str)
        {
            return str.ToUpper();
        }

        /// <summary>
        /// Extension the object to formats.
        /// </summary>
        /// <param name="dt">The dt.</param>
        /// <param name="format">The format.</param>
        /// <returns></returns>
        public string FormatDate(string dt, string format)
        {
            DateTime dateTimeResult;
            // Parsing uses the current culture. Unparseable input passes through unchanged, so the
            // stylesheet output keeps the raw text.
            if (DateTime.TryParse(dt, out dateTimeResult) == false)
            {
                return dt;
            }

            return dateTimeResult.ToString(format);
        }

        /// <summary>
        /// Extensions the object to varies NumberFormat.
        /// </summary>
        /// <param name="dt">The dt.</param>
        /// <param name="format">The format.</param>
        /// <returns></returns>
        public string FormatNumber(string dt, string format)
        {            
            decimal decimalResult;
            // The gate uses the default number style but the conversion uses Any. Input the gate
            // rejects, such as a currency symbol, is returned unchanged.
            if (decimal.TryParse(dt, out decimalResult) == false)
            {
                return dt;
            }
            return decimal.Parse(dt,
                System.Globalization.NumberStyles.Any).ToString(format);
        }

        /// <summary>
        /// Extensions the string to pad left.
        /// </summary>
        /// <param name="str">The STR.</param>
        /// <param name="width">The width.</param>
        /// <returns></returns>
        public string PadLeft(string str, int width)
        {
            return str.PadLeft(width);
        }

        /// <summary>
        /// Extensions the string to pad right.
        /// </summary>
        /// <param name="str">The STR.</param>
        /// <param name="width">The width.</param>
        /// <returns></returns>
        public string PadRight(string str, int width)
        {
            return str.PadRight(width);
        }

        /// <summary>
        /// Extensions the string to trim.
        /// </summary>
        /// <param name="str">The STR.</param>
        /// <returns></returns>
        public string Trim(string str)
        {
            return str.Trim();
        }

        /// <summary>
        /// Extensions the string to pad left.
        /// </summary>
        /// <param name="str">The STR.</param>
        /// <param name="width">The width.</param>
        /// <param name="paddingChar">The padding char.</param>
        /// <returns></returns>
        public string PadLeft(string str, int width, string paddingChar)
        {
            // paddingChar must be exactly one character. An empty or longer string throws
            // FormatException.
            return str.PadLeft(width, System.Convert.ToChar(paddingChar));
        }

        /// <summary>
        /// Extensions the string to pad right.
        /// </summary>
        /// <param name="str">The STR.</param>
        /// <param name="width">The width.</param>
        /// <param name="paddingChar">The padding char.</param>
        /// <returns></returns>
        public string PadRight(string str, int width, string paddingChar)
        {
            return str.PadRight(width, System.Convert.ToChar(paddingChar));
        }

        public string GetUTCTime()
        {
            // The time is formatted in the current culture's default pattern and has no UTC
            // marker.
            return DateTime.UtcNow.ToString();
        }

        public string MxCall(string cmdText, string argument)
        {
            // cmdText has the form "TypeName:MethodName". The method must be static, because it is
            // invoked with a null target, and must take one string argument.
            return (string)this.GetServiceMethod(cmdText).Invoke(null, new object[] { argument });
        }

        private MethodInfo GetServiceMethod(string cmdText)
        {
            MethodInfo m = null;
            try
            {
                var info = cmdText.Split(':');
                string typeText = info[0];
                string methodText = info[1];

                // The type name is matched case-insensitively, and an unknown type throws. Without
                // an assembly qualifier, only the calling assembly and mscorlib are searched.
                var t = Type.GetType(typeText, true, true);
                // An overloaded method name makes GetMethod throw AmbiguousMatchException.
                m = t.GetMethod(methodText);
                if (m == null)
                    throw new ArgumentNullException("Method does not exist");

                if (m.ReturnType != typeof(string))
                    throw new ArgumentException("Method does not return a string");


            }
            catch (Exception ex)
            {
                // Every lookup failure, including a cmdText with no ':', surfaces as
                // InvalidDataException.
                throw new InvalidDataException(string.Format("Could not use {0} as an XSLT Extension method. {1}", cmdText, ex.Message), ex);
            }
            return m;
        }


    }
}
