/*
 * A class-level validation attribute that reads two DateTime properties by name from the object
 * being validated and compares the first to the second. On failure it sets ErrorMessage to the
 * given text, or to a generated one that names both properties. Several instances may sit on one
 * class.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Linq;

namespace Brinofen.Common.ValidationAttributes
{
    [AttributeUsage(AttributeTargets.Class, Inherited = false, AllowMultiple = true)]
    public class DateCompareAttribute : ValidationAttribute
    {
        private string _propertyName;
        private string _propertyNameToCompare;
        private Is _comparer;
        /// <summary>
        /// Null when the three-argument constructor is used, which selects the generated messages.
        /// </summary>
        private string _errorMessage;

        public DateCompareAttribute(string propertyName, Is comparer, string propertyNameToCompare, string errorMessage)
        {
            _propertyName = propertyName;
            _propertyNameToCompare = propertyNameToCompare;
            _comparer = comparer;
            _errorMessage = errorMessage;
        }

        public DateCompareAttribute(string propertyName, Is comparer, string propertyNameToCompare)
        {
            _propertyName = propertyName;
            _propertyNameToCompare = propertyNameToCompare;
            _comparer = comparer;
        }

        public enum Is { GreaterThan, GreaterThanOrEqualTo, LessThan, LessThanOrEqualTo, EqualTo }

        public override bool IsValid(object value)
        {
            // value must be the object itself and not null. Single throws if a named public
            // property is missing. A null property value converts to DateTime.MinValue, and a
            // string is parsed.
            var properties = value.GetType().GetProperties().Where(x => x.Name == _propertyName || x.Name == _propertyNameToCompare).ToArray();

            var valueToCheck = Convert.ToDateTime(properties.Where(x => x.Name == _propertyName).Single().GetValue(value, null));
            var valueToCompare = Convert.ToDateTime(properties.Where(x => x.Name == _propertyNameToCompare).Single().GetValue(value, null));
            
            // The first property is on the left: Is.LessThan with StartDate and EndDate passes
            // only when StartDate is before EndDate.
            switch (_comparer)
            {
                case Is.LessThan:

                    if (valueToCheck >= valueToCompare)
                    {
                        ErrorMessage = _errorMessage ?? string.Format("{0} is not less than {1}", _propertyName, _propertyNameToCompare);
                        return false;
                    }
                    break;

                case Is.LessThanOrEqualTo:

                    if (valueToCheck > valueToCompare)
                    {
                        ErrorMessage = _errorMessage ?? string.Format("{0} is not less than or equal to {1}", _propertyName, _propertyNameToCompare);
                        return false;
                    }
                    break;

                case Is.GreaterThan:

                    if (valueToCheck <= valueToCompare)
                    {
                        ErrorMessage = _errorMessage ?? string.Format("{0} is not greater than {1}", _propertyName, _propertyNameToCompare);
                        return false;
                    }
                    break;

                case Is.GreaterThanOrEqualTo:

                    if (valueToCheck < valueToCompare)
                    {
                        ErrorMessage = _errorMessage ?? string.Format("{0} is not greater than or equal to {1}", _propertyName, _propertyNameToCompare);
                        return false;
                    }
                    break;

                case Is.EqualTo:

                    if (valueToCheck != valueToCompare)
                    {
                        ErrorMessage = _errorMessage ?? string.Format("{0} is not equal to {1}", _propertyName, _propertyNameToCompare);
                        return false;
                    }
                    break;
            }

            // Also reached for an undefined Is value, so such a comparison always passes.
            return true;
        }
    }
}
