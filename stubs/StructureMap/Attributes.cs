// Stands in for StructureMap 2.6's [PluginFamily], [Pluggable] and InstanceScope, which 4.x
// dropped; AttributeFamilyPolicy gives them their effect on a 4.7.1 Container.
using System;
using System.Linq;
using System.Reflection;
using StructureMap.Graph;
using StructureMap.Pipeline;

namespace StructureMap
{
    public enum InstanceScope { PerRequest, Singleton }

    [AttributeUsage(AttributeTargets.Interface | AttributeTargets.Class)]
    public class PluginFamilyAttribute : Attribute
    {
        public InstanceScope Scope { get; set; }
    }

    [AttributeUsage(AttributeTargets.Class)]
    public class PluggableAttribute : Attribute
    {
        public PluggableAttribute(string concreteKey) { ConcreteKey = concreteKey; }
        public string ConcreteKey { get; private set; }
    }

    // For a [PluginFamily] type the container does not know, registers every [Pluggable] class of
    // the same assembly that implements it, named by its concrete key.
    class AttributeFamilyPolicy : IFamilyPolicy
    {
        public bool AppliesToHasFamilyChecks { get { return true; } }

        public PluginFamily Build(Type pluginType)
        {
            var attribute = pluginType.GetCustomAttribute<PluginFamilyAttribute>(false);
            if (attribute == null) return null;
            var family = new PluginFamily(pluginType);
            if (attribute.Scope == InstanceScope.Singleton) family.SetLifecycleTo(Lifecycles.Singleton);
            Type[] types;
            try { types = pluginType.Assembly.GetTypes(); }
            catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
            foreach (var type in types.Where(t => t.IsClass && !t.IsAbstract && pluginType.IsAssignableFrom(t)))
            {
                var pluggable = type.GetCustomAttribute<PluggableAttribute>(false);
                if (pluggable != null) family.AddType(type, pluggable.ConcreteKey);
            }
            return family;
        }
    }
}
