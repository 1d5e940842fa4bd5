using System.Collections.Generic;
using Brinofen.Common.Domain;

namespace Brinofen.Common.Collections {
    /// <summary>
    /// Keyed collection that validates through ValidationHelper. The results list is created lazily
    /// and is not filled by IsValid.
    /// </summary>
    public abstract class ValidatableKeyedCollection<TKey, TItem> : KeyedCollection<TKey, TItem>, IValidatable
    {
        private List<ValidationResult> _validationResults;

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
