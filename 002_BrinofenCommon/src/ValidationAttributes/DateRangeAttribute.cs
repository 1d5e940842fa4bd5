/*
 * A property validation attribute that accepts a date between two bounds, both inclusive. The
 * bounds are parsed from strings when the attribute is constructed.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Brinofen.Common.ValidationAttributes
{
    [AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = true)]
    public class DateRangeAttribute : ValidationAttribute
    {
        private DateTime _minDate;
        private DateTime _maxDate;
        
        public DateRangeAttribute(string minDate, string maxDate)
        {
            _minDate = DateTime.Parse(minDate);
            _maxDate = DateTime.Parse(maxDate);
        }

        public override bool IsValid(object value)
        {
            // A null value converts to DateTime.MinValue and so fails unless the minimum is
            // MinValue too.
            var convertedValue = Convert.ToDateTime(value);

            if (convertedValue < _minDate || convertedValue > _maxDate)
                return false;

            return true;
        }
    }
}
