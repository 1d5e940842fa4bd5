using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Reflection;
using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling;

namespace Brinofen.Common.Domain
{
    /// <summary>
    /// This class contains all the methods used for domain validation
    /// </summary>
    internal class ValidationHelper
    {
        /// <summary>
        /// handles the validation of an incoming object.
        /// </summary>
        public static bool ValidateAll(IValidatable subject)
        {
            // Runs validation methods, then property attributes, then class attributes, all
            // appending to subject.ValidationResults. The return value counts Error results on the
            // whole list, including ones added before this call.
            ValidateMethods(subject);
            ValidatePropertyAttributes(subject);
            ValidateClassAttributes(subject);

            return subject.ValidationResults.Count(x => x.Type == ValidationResult.ResultType.Error) == 0;
        }

        /// <summary>
        /// Validates the class level attributes for validation.
        /// </summary>
        public static void ValidateClassAttributes(IValidatable subject)
        {
            // A null subject adds nothing.
            if (subject == null)
            {
                return;
            }

            // Class-level attributes are given the whole object. FormatErrorMessage gets an empty
            // name, so a {0} placeholder in the message is left blank.
            var results = subject.GetType().GetCustomAttributes(true)
                                 .OfType<ValidationAttribute>()
                                 .Where(attribute => !attribute.IsValid(subject))
                                 .Select(attribute => new ValidationResult
                                 {
                                     Type = ValidationResult.ResultType.Error,
                                     Message = attribute.FormatErrorMessage(string.Empty)
                                 }).ToList();

            subject.ValidationResults.AddRange(results);
        }

        /// <summary>
        /// validates property level attributes for validation
        /// </summary>
        public static void ValidatePropertyAttributes(IValidatable subject)
        {
            // Each ValidationAttribute on each property is checked against that property's current
            // value; an exception from a getter propagates out of validation.
            var results = TypeDescriptor.GetProperties(subject).Cast<PropertyDescriptor>()
                .SelectMany(propertyDescriptor => propertyDescriptor.Attributes.OfType<ValidationAttribute>(),
                            (propertyDescriptor, attribute) => new
                            {
                                propertyDescriptor,
                                attribute
                            })
                .Where(a => !a.attribute.IsValid(a.propertyDescriptor.GetValue(subject)))
                .Select(a => new ValidationResult
                {
                    Type = ValidationResult.ResultType.Error,
                    Message = a.attribute.FormatErrorMessage(string.Empty)
                }).ToList();

            subject.ValidationResults.AddRange(results);
        }

        /// <summary>
        /// Handles the validation of methods that have been marked with the validation method attribute.
        /// </summary>
        public static void ValidateMethods(IValidatable subject)
        {
            // Only non-public instance methods carrying the attribute are found, so public ones
            // are skipped. They are called with no arguments. GetMethods gives no guaranteed
            // order, so these methods must not depend on each other.
            var methodsToInvoke = subject.GetType().GetMethods(BindingFlags.NonPublic | BindingFlags.Instance)
                .Where(x => x.GetCustomAttributes(typeof(ValidationMethodAttribute), false).Count() == 1);

            foreach (var methodInfo in methodsToInvoke)
            {
                try
                {
                    methodInfo.Invoke(subject, null);
                }
                catch (Exception exception)
                {
                    // Invoke wraps the method's exception in TargetInvocationException; a method
                    // that cannot be called throws without one. The failed check counts as an
                    // Error, and the exception goes to "Service Policy", the same name as
                    // MxExceptionPolicy.Service. If the policy does not throw, the remaining
                    // methods still run.
                    var error = exception.InnerException ?? exception;
                    subject.ValidationResults.Add(new ValidationResult(ValidationResult.ResultType.Error, error.Message));
                    ExceptionPolicy.HandleException(error, "Service Policy");
                }
            }
        }
    }
}
