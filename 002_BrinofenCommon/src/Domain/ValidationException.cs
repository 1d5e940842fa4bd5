/*
 * Carries the IValidatable object whose validation failed, so a catcher can read its
 * ValidationResults through InvalidObject. Each public constructor stores that object, and any
 * message or inner exception goes to the base Exception.
 */
using System;
using System.Runtime.Serialization;

namespace Brinofen.Common.Domain
{
    [Serializable]
    public class ValidationException : Exception
    {
        private IValidatable _invalidObject;

        public ValidationException(IValidatable invalidObject)
        {
            _invalidObject = invalidObject;
        }

        public ValidationException(IValidatable invalidObject, string message)
            : base(message)
        {
            _invalidObject = invalidObject;
        }

        public ValidationException(IValidatable invalidObject, string message, Exception inner)
            : base(message, inner)
        {
            _invalidObject = invalidObject;
        }

        public IValidatable InvalidObject
        {
            get
            {
                return _invalidObject;
            }
        }

        /// <summary>
        /// Rebuilds only the base Exception state from the serialized data; nothing here reads an
        /// invalid object back, so InvalidObject is null on this path.
        /// </summary>
        protected ValidationException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
    }
}
