/*
 * An MxException that also records the name of the file involved, set at construction.
 */
using System;

namespace Brinofen.Common.Exceptions
{
    [Serializable]
    public class MxFileUtilityException : MxException
    {
        public string FileName { get; set; }

        public MxFileUtilityException(string message, string fileName) : base(message)
        {
            FileName = fileName;
        }
    }
}
