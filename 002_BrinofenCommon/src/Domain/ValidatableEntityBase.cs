using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;

namespace Brinofen.Common.Domain
{
    /// <summary>
    /// A class that is used to hold IDataErrorInfo validation results back from a service call.
    /// </summary>
    [Serializable]
    public abstract class ValidatableEntityBase : EntityBase, IValidatable
    {
        /// <summary>
        /// Not serialized and XmlIgnored, so results do not travel with the entity; a deserialized
        /// copy starts with an empty list.
        /// </summary>
        [NonSerialized]
        private List<ValidationResult> _validationResult;


        /// <summary>
        /// clears the validation results and validates the entity
        /// </summary>
        public virtual bool IsValid()
        {
            // Clearing first makes the result reflect only this run, because ValidateAll fails if
            // any Error is on the list.
            ValidationResults.Clear();
            return ValidationHelper.ValidateAll(this);
        }

        /// <summary>
        /// does the entity have an error message.
        /// </summary>
        public virtual bool HasError()
        {
            // Clears and reruns every validator, then checks the list for an Error result.
            IsValid();
            return ValidationResults.Any(x => x.Type == ValidationResult.ResultType.Error);
        }

        /// <summary>
        /// does the entity have an warning message.
        /// </summary>
        public virtual bool HasWarning()
        {
            // Attribute validators only add Error results, so warnings come only from validation
            // methods.
            IsValid();
            return ValidationResults.Any(x => x.Type == ValidationResult.ResultType.Warning);
        }

        #region IValidatable Members

        /// <summary>
        /// list of IDataErrorInfo Validation Results
        /// </summary>
        [XmlIgnore]
        public virtual List<ValidationResult> ValidationResults
        {
            get
            {
                // Created on first access, so callers never get null.
                return _validationResult ?? (_validationResult = new List<ValidationResult>());
            }
            private set
            {
                _validationResult = value;
            }
        }

        #endregion
    }
}
