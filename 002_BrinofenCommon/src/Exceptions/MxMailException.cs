/*
 * An MxException for mail-sending failures; the parameterless constructor supplies a default
 * message, and the others pass message and inner exception to the base.
 */
namespace Brinofen.Common.Exceptions
{
    using System;
    using System.Net.Mail;
    using System.Runtime.Serialization;

    [Serializable]
    public class MxMailException : MxException
    {
        public MxMailException() : this("Could not send mail")
        {

        }

        public MxMailException(string message) : base(message)
        {
        }

        public MxMailException(string message, Exception inner) : base(message, inner)
        {
        }

        protected MxMailException(SerializationInfo info, StreamingContext context) : base(info, context)
        { }
    }
}
