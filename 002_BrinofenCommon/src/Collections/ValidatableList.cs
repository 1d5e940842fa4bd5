using System.Collections.Generic;
using Brinofen.Common.Domain;

namespace Brinofen.Common.Collections {
    [System.Serializable]
    public class ValidatableList<T> : List<T>, IValidatable
    {
        private List<ValidationResult> _validationResults;

        public ValidatableList() : base()
        {}

        public ValidatableList(IEnumerable<T> collection) : base(collection)
        {}

        /// <summary>
        /// Validity comes from ValidationHelper over the items. ValidationResults is a separate
        /// list created on first access and is not filled here.
        /// </summary>
        public bool IsValid()
        {
            return ValidationHelper.ValidateAll(this);
        }

        public List<ValidationResult> ValidationResults
        {
            get
            {
                if (_validationResults == null)
                {
                    _validationResults = new List<ValidationResult>();
                }

                return _validationResults;
            }
        }
    }
}
