namespace Brinofen.Common.Exceptions
{
    using System;
    using System.Runtime.Serialization;

    /// <summary>
    /// Base of the Brinofen exceptions here; catching MxException also catches every derived type.
    /// </summary>
    [Serializable]
    public class MxException : Exception
    {
        public MxException()
            : this("Brinofen Exception Raised")
        {

        }

        public MxException(string message)
            : base(message)
        {
        }

        public MxException(string message, Exception inner)
            : base(message, inner)
        {
        }

        /// <summary>
        /// Lets instances be deserialized; derived types chain to it.
        /// </summary>
        protected MxException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
    }
}
