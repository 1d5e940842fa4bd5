/*
 * An MxException for constraint failures, so handlers that catch MxException also catch it.
 */
namespace Brinofen.Common.Exceptions
{
    using System;
    using System.Runtime.Serialization;

    [Serializable]
    public class MxConstraintException : MxException
    {
        /// <summary>
        /// With no arguments, chains to the message constructor with a fixed default text.
        /// </summary>
        public MxConstraintException()
            : this("Brinofen Constraint Exception Raised")
        {

        }

        public MxConstraintException(string message)
            : base(message)
        {
        }

        public MxConstraintException(string message, Exception inner)
            : base(message, inner)
        {
        }

        /// <summary>
        /// Used by serialization to rebuild the exception from stored data.
        /// </summary>
        protected MxConstraintException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
    }
}
