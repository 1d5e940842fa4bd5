// Stands in for StructureMap 2.6's static ObjectFactory, handing on to one StructureMap 4.7.1
// Container. The program sets it up through Configure. Also 2.6's For<T>().Add(instance) for any T.
using System;
using System.Collections.Generic;
using System.Linq;
using StructureMap.Configuration.DSL.Expressions;
using StructureMap.Pipeline;

namespace StructureMap
{
    public static class ObjectFactory
    {
        static readonly List<Action<ConfigurationExpression>> _configuration = new List<Action<ConfigurationExpression>>();
        static volatile Container _container = Build();

        static Container Build()
        {
            // An interface marked [PluginFamily] with no registration gets its [Pluggable] types.
            var container = new Container(x => x.Policies.OnMissingFamily(new AttributeFamilyPolicy()));
            foreach (var configure in _configuration) container.Configure(configure);
            return container;
        }

        public static void Configure(Action<ConfigurationExpression> configure)
        {
            lock (_configuration)
            {
                _configuration.Add(configure);
                _container.Configure(configure);
            }
        }

        public static T GetInstance<T>() { return _container.GetInstance<T>(); }
        public static T GetInstance<T>(ExplicitArguments args) { return _container.GetInstance<T>(args); }
        public static object GetInstance(Type pluginType) { return _container.GetInstance(pluginType); }
        public static IList<T> GetAllInstances<T>() { return _container.GetAllInstances<T>().ToList(); }
        public static T TryGetInstance<T>() { return _container.TryGetInstance<T>(); }
        public static T TryGetInstance<T>(string instanceKey) { return _container.TryGetInstance<T>(instanceKey); }
        public static void BuildUp(object target) { _container.BuildUp(target); }
        public static void Inject<T>(T instance) { _container.Inject(typeof(T), instance); }
        public static void EjectAllInstancesOf<T>() { _container.EjectAllInstancesOf<T>(); }

        // Back to what Configure set up: a fresh container replays the Configure calls, so objects
        // given by Inject (and singletons built so far) are dropped.
        public static void ResetDefaults()
        {
            lock (_configuration) _container = Build();
        }

        // A console program has no HTTP context, so nothing is HTTP-scoped and there is nothing
        // to dispose.
        public static void ReleaseAndDisposeAllHttpScopedObjects() { }
    }

    public static class PluginFamilyExpressionExtensions
    {
        // 2.6's For<T>().Add(instance) took any T; 4.x's own Add asks T to be a class.
        public static ObjectInstance Add<T>(this CreatePluginFamilyExpression<T> expression, T instance)
        {
            var objectInstance = new ObjectInstance(instance);
            expression.AddInstance(objectInstance);
            return objectInstance;
        }
    }
}
