/*
 * An MxException for period-close failures; the parameterless constructor supplies a default
 * message.
 */
namespace Brinofen.Common.Exceptions
{
    using System;
    using System.Runtime.Serialization;

    [Serializable]
    public class MxPeriodCloseException : MxException
    {
        public MxPeriodCloseException()
            : this("Period Closed Exception Raised")
        {

        }

        public MxPeriodCloseException(string message)
            : base(message)
        {
        }

        public MxPeriodCloseException(string message, Exception inner)
            : base(message, inner)
        {
        }

        /// <summary>
        /// Used by serialization; only base exception state exists to restore.
        /// </summary>
        protected MxPeriodCloseException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
    }
}
