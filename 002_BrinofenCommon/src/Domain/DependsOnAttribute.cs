using System;
using System.Collections.ObjectModel;

namespace Brinofen.Common.Domain
{
    /// <summary>
    /// add this attribute to properties to notify 
    /// the domain object what properties are dependant on from
    /// the depends on attribute
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, Inherited = false, AllowMultiple = false)]
    public class DependsOnAttribute : Attribute
    {
        /// <summary>
        /// the property name that is dependant on the listed
        /// Property names
        /// </summary>
        public string PropertyName { get; set; }

        /// <summary>
        /// the list of property names that this property 
        /// is depantdant on
        /// </summary>
        public Collection<string> DependsOn { get; set; }

        /// <summary>
        /// create a new instance of the class
        /// </summary>
        public DependsOnAttribute(params string[] dependsOn)
        {
            // Only an explicit null leaves DependsOn null; calling with no names gives an empty
            // collection. EntityBase reads DependsOn to raise this property's change when a listed
            // one changes.
            if (dependsOn == null) return;

            var names = new Collection<string>();

            foreach (var name in dependsOn)
            {
                names.Add(name);
            }

            DependsOn = names;
        }
    }

}
