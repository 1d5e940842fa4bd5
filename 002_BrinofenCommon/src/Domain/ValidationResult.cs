using System;
using Brinofen.Common.Enums;

namespace Brinofen.Common.Domain
{
    /// <summary>
    /// represents a validation error message for silverlight data validation
    /// </summary>
    public class ValidationResult : EntityBase
    {
        /// <summary>
        /// Defines a set of message types.
        /// </summary>
        public enum ResultType
        {
            /// <summary>
            /// Warning.  No errors that will prevent processing.
            /// </summary>
            Warning = 10,

            /// <summary>
            /// Error message.  Indicates that the processing will stop.
            /// </summary>
            Error = 20
        }


        /// <summary>
        /// type
        /// </summary>
        public ResultType Type { get; set; }

        /// <summary>
        /// indicates the message to display
        /// to the user.
        /// </summary>
        public string Message { get; set; }

        /// <summary>
        /// Indicates the code text associated with this error
        /// </summary>
        public string CodeText { get; set; }

        /// <summary>
        /// Indicates the violation code to display
        /// to the user.
        /// </summary>
        public int Code { get; set; }

        /// <summary>
        /// Don't show in validation summary list
        /// </summary>
        public bool ExcludeFromValidationSummary { get; set; }

        /// <summary>
        /// Indicates the violation type.
        /// </summary>
        public ViolationType? ViolationType { get; set; }

        /// <summary>
        /// Used to save criteria for validation message
        /// </summary>
        public ViolationCriteria? ViolationCriteria { get; set; }

        /// <summary>
        /// show the alert.
        /// </summary>
        public bool ShowAlert { get; set; }

        /// <summary>
        /// create an empty instance
        /// </summary>
        public ValidationResult()
        { }

        /// <summary>
        /// create an instance
        /// </summary>
        public ValidationResult(ResultType type, string message)
        {
            // Code is left at 0. Only an Error type makes ValidateAll report failure; a Warning is
            // recorded but never blocks.
            Type = type;
            Message = message;
        }

        /// <summary>
        /// create an instance
        /// </summary>
        public ValidationResult(ResultType type, string message, int code)
        {
            // Code holds the violation number shown to the user; CodeText stays unset.
            Type = type;
            Message = message;
            Code = code;
        }

        /// <summary>
        /// Returns Message, so bound lists show the text; null when no message was set.
        /// </summary>
        public override string ToString()
        {
            return Message;
        }

        /// <summary>
        /// One-line text for logs. Type prints its enum name, and unset strings print as nothing.
        /// </summary>
        public string GetLogMessage()
        {
            return string.Format("Type: {0}, Code: {1}, CodeText: {2}, Message: {3}", Type, Code, CodeText, Message);
        }
    }
}
