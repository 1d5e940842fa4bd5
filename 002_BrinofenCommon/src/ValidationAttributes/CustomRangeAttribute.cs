/*
 * A property validation attribute that converts the value and both bounds to the chosen numeric
 * type and accepts the value only when it lies within [min, max], both ends inclusive.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Brinofen.Common.ValidationAttributes
{
    [AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = true)]
    public class CustomRangeAttribute : ValidationAttribute
    {
        private RangeType _rangeType;
        private object _minValue;
        private object _maxValue;

        public CustomRangeAttribute(RangeType rangeType, object minValue, object maxValue, string errorMessage):
            base(errorMessage)
        {
            _rangeType = rangeType;
            _minValue = minValue;
            _maxValue = maxValue;
        }

        /// <summary>
        /// Without a message, the base ValidationAttribute's default message is used.
        /// </summary>
        public CustomRangeAttribute(RangeType rangeType, object minValue, object maxValue)
        {
            _rangeType = rangeType;
            _minValue = minValue;
            _maxValue = maxValue;
        }

        /// <summary>
        /// Convert turns a null value into 0, so null is checked as zero. Text that is not a number
        /// throws FormatException, and a value that does not fit the type throws OverflowException.
        /// A fractional value is rounded to an integer for Int and Long.
        /// </summary>
        public override bool IsValid(object value)
        {
            switch (_rangeType)
            {
                case RangeType.Decimal:
                {
                    var newValue = Convert.ToDecimal(value);
                    if (newValue >= Convert.ToDecimal(_minValue) && newValue <= Convert.ToDecimal(_maxValue))
                        return true;
                    break;
                }

                case RangeType.Int:
                {
                    var newValue = Convert.ToInt32(value);
                    if (newValue >= Convert.ToInt32(_minValue) && newValue <= Convert.ToInt32(_maxValue))
                        return true;
                    break;
                }

                case RangeType.Long:
                {
                    var newValue = Convert.ToInt64(value);
                    if (newValue >= Convert.ToInt64(_minValue) && newValue <= Convert.ToInt64(_maxValue))
                        return true;
                    break;
                }
            }

            // Also reached for a RangeType outside the three listed.
            return false;
        }

        public enum RangeType
        {
            Int,
            Long,
            Decimal
        }
    }
}
