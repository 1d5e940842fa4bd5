using System;
using System.ComponentModel;

namespace RENVATEC.Utilities
{
    /// <summary>
    /// The text an enum member stands for. It is a DescriptionAttribute, so everything that reads
    /// descriptions (StringEnumType, EnumUtils) reads it too.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class EnumDescriptionAttribute : DescriptionAttribute
    {
        public EnumDescriptionAttribute(string description) : base(description) { }
    }
}
