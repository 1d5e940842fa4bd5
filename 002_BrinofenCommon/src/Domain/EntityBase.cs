using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Xml.Serialization;

namespace Brinofen.Common.Domain
{
    /// <summary>
    /// An entity base class. All domain entities inherit from thsi class.
    /// </summary>
    [Serializable]
    public class EntityBase : INotifyPropertyChanged
    {
        /// <summary>
        /// Per-type cache mapping a property name to the properties that depend on it, filled
        /// lazily by PropertyDependencies.
        /// </summary>
        [NonSerialized]
        private static Dictionary<Type, Dictionary<string, List<string>>> _propertyDependencies;

        /// <summary>
        /// Not serialized, so a deserialized entity starts with IsDirty false.
        /// </summary>
        [NonSerialized]
        private bool _isDirty;

        /// <summary>
        /// Create a new Instance
        /// </summary>
        public EntityBase()
        {
        }

        public EntityBase(System.Collections.IDictionary values)
        {
        }

     
        /// <summary>
        /// Set only by OnPropertyChanged through the private setter; XmlIgnore keeps it out of XML.
        /// </summary>
        [XmlIgnore]
        public virtual bool IsDirty
        {
            get
            {
                return _isDirty;
            }
            private set
            {
                _isDirty = value;
            }
        }

        /// <summary>
        /// The base returns null; subclasses override it to supply the field values that ==
        /// compares.
        /// </summary>
        [XmlIgnore]
        public virtual Dictionary<string, object> Items
        {
            get {
                return null;
            }
        }

        /// <summary>
        /// Equality operator
        /// </summary>
        public static bool operator ==(EntityBase a, EntityBase b)
        {
            // If both are null, or both are same instance, return true.
            if ((object)a == null && (object)b == null)
            {
                return true;
            }

            // If one is null, but not both, return false.
            if ((object)a == null || (object)b == null)
            {
                return false;
            }

            // Types are compared by full name, so a derived entity never equals an instance of its
            // base type.
            if (a.GetType().FullName != b.GetType().FullName)
            {
                return false;
            }

            // Return true if the fields match:
            if (a.Items != null && b.Items != null)
            {
                // Only keys in a.Items are compared. Two nulls for a key count as equal, and
                // values use their own Equals. If either Items is null, only the same instance is
                // equal.
                foreach (var key in a.Items.Keys)
                {
                    if (a.Items[key] != null || b.Items[key] != null)
                    {
                        if (a.Items[key] == null)
                        {
                            return false;
                        }

                        if (b.Items[key] == null)
                        {
                            return false;
                        }

                        if (!(a.Items[key].Equals(b.Items[key])))
                        {
                            return false;
                        }
                    }
                }
            }
            return (a.Items != null && b.Items != null) || ReferenceEquals(a, b);
        }

        /// <summary>
        /// Not equals operator 
        /// </summary>
        public static bool operator !=(EntityBase a, EntityBase b)
        {
            return !(a == b);
        }

        /// <summary>
        /// get the class to work out the dependencies
        /// </summary>
        protected static Dictionary<string, List<string>> PropertyDependencies(Type type)
        {
            // Each type's map is computed on first request and reused after that.
            if (_propertyDependencies == null)
            {
                _propertyDependencies = new Dictionary<Type, Dictionary<string, List<string>>>();
            }

            if (!_propertyDependencies.ContainsKey(type))
            {
                SetupPropertyDependencies(type);
            }

            return _propertyDependencies[type];
        }

        public override int GetHashCode()
        {
            // Entities equal through their Items hash alike; without Items only the instance is equal.
            return Items == null ? base.GetHashCode() : Items.Values.Aggregate(0, (hash, value) => unchecked(hash + (value == null ? 0 : value.GetHashCode())));
        }

        public override bool Equals(object obj)
        {
            // Delegates to ==, so equality follows Items rather than reference.
            var eB = obj as EntityBase;

            if (eB != null && this == eB)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// uses reflection to get the property dependencies.
        /// </summary>
        private static void SetupPropertyDependencies(Type type)
        {
            // Inverts the attributes: a Total marked DependsOn("Price", "Qty") yields Price →
            // [Total] and Qty → [Total]. Public, non-public, static and instance properties are
            // all scanned.
            var dependencies = new Dictionary<string, List<string>>();
            var properties = type.GetProperties(BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic);

            foreach (var propertyInfo in properties)
            {
                //get a collection to attributes
                var attributes = propertyInfo.GetCustomAttributes(typeof(DependsOnAttribute), true);

                if (attributes.Length > 0)
                {
                    foreach (var dependantProperty in ((DependsOnAttribute)attributes[0]).DependsOn)
                    {
                        if (!dependencies.ContainsKey(dependantProperty))
                        {

                            dependencies.Add(dependantProperty, new List<string>());
                        }
                        dependencies[dependantProperty].Add(propertyInfo.Name);
                    }
                }
            }

            _propertyDependencies[type] = dependencies;
        }

        /// <summary>
        /// Called when the property changed
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            // Marked dirty before the subscriber check, so changes count even with no listeners.
            IsDirty = true;

            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));

                // Dependents are raised after the property itself and only one level deep, since
                // they go straight to PropertyChanged rather than back through this method. The
                // dependency map is built only when someone is listening.
                if (PropertyDependencies(GetType()).ContainsKey(propertyName))
                {
                    foreach (var dependantProperty in PropertyDependencies(GetType())[propertyName])
                    {
                        PropertyChanged(this, new PropertyChangedEventArgs(dependantProperty));
                    }
                }
            }
        }

        #region INotifyPropertyChanged Members

        /// <summary>
        /// handles property changes
        /// </summary>
        [field: NonSerialized]
        public virtual event PropertyChangedEventHandler PropertyChanged;

        #endregion
    }
}
