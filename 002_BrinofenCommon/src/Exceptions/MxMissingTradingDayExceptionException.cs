/*
 * An MxException for a missing trading day; all four constructors forward to MxException, with the
 * parameterless one supplying a fixed default message.
 */
namespace Brinofen.Common.Exceptions
{
    using System;
    using System.Runtime.Serialization;

    [Serializable]
    public class MxMissingTradingDayExceptionException : MxException
    {
        public MxMissingTradingDayExceptionException()
            : this("Brinofen MxMissingTradingDayException Exception Raised")
        {

        }

        public MxMissingTradingDayExceptionException(string message)
            : base(message)
        {
        }

        public MxMissingTradingDayExceptionException(string message, Exception inner)
            : base(message, inner)
        {
        }

        /// <summary>
        /// Adds no state beyond the base exception's, so nothing else needs restoring here.
        /// </summary>
        protected MxMissingTradingDayExceptionException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
    }
}
