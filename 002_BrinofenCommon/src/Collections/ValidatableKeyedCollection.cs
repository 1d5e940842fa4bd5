using System.Collections.Generic;
using System.Linq;
using Brinofen.Common.Domain;

namespace Brinofen.Common.Collections {
    /// <summary>
    /// Keyed collection that validates through ValidationHelper and each item's own IsValid, whose
    /// results stay on the item. The results list is created lazily.
    /// </summary>
    public abstract class ValidatableKeyedCollection<TKey, TItem> : KeyedCollection<TKey, TItem>, IValidatable
    {
        private List<ValidationResult> _validationResults;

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
