/*
 * An MxException for unique-index failures; the parameterless constructor supplies a default
 * message.
 */
namespace Brinofen.Common.Exceptions
{
    using System;
    using System.Runtime.Serialization;

    [Serializable]
    public class MxUniqueIndexException : MxException
    {
        public MxUniqueIndexException()
            : this("Brinofen UniqueIndex Exception Raised")
        {

        }

        public MxUniqueIndexException(string message)
            : base(message)
        {
        }

        public MxUniqueIndexException(string message, Exception inner)
            : base(message, inner)
        {
        }

        /// <summary>
        /// Used by serialization; only base exception state exists to restore.
        /// </summary>
        protected MxUniqueIndexException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
    }
}
