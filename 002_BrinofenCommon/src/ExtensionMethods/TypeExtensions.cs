/*
 * Reports whether a type carries TAttribute, also looking at attributes inherited from base types.
 */
using System;

namespace Brinofen.Common.ExtensionMethods
{
    public static class TypeExtensions
    {
        public static bool HasCustomAttribute<TAttribute>(this Type type) where TAttribute : System.Attribute
        {
            //get a collection to attributes
            var attributes = type.GetCustomAttributes(typeof(TAttribute), inherit: true);

            return (attributes != null && attributes.Length > 0);
        }
    }
}
