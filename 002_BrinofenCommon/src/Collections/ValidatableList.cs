using System.Collections.Generic;
using System.Linq;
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
        /// Validity comes from ValidationHelper on the list and from each item's own IsValid, whose
        /// results stay on the item. ValidationResults is created on first access.
        /// </summary>
        public bool IsValid()
        {
            return ValidationHelper.ValidateAll(this) & this.OfType<IValidatable>().Count(x => !x.IsValid()) == 0;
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
