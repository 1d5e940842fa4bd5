using System;

namespace Brinofen.Common.Domain
{
    /// <summary>
    /// marks a method as a validation method and handles the invoking of 
    /// certain properties.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class ValidationMethodAttribute : Attribute
    {
    }
}
