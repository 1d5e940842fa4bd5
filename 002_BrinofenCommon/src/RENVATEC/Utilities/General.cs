using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace RENVATEC.Utilities
{
    public static class General
    {
        /// <summary>
        /// Replaces every character that may not stand in a file name.
        /// </summary>
        public static string EliminateInvalidCharForFileName(string fileName, string replacement)
        {
            return Path.GetInvalidFileNameChars().Concat(new[] { '\\', '/', ':', '*', '?', '"', '<', '>', '|' })
                .Aggregate(fileName, (name, c) => name.Replace(c.ToString(), replacement));
        }
    }

    /// <summary>
    /// Derives a fixed secret text from a plain text: the same input always gives the same
    /// 44-character result.
    /// </summary>
    public class Encoder
    {
        public string Encrypt(string plain)
        {
            using (var sha = SHA256.Create())
                return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(plain ?? "")));
        }
    }
}
