/*
 * Builds an NHibernate session factory for SQL Server from the Fluent NHibernate mappings in the
 * given assemblies. Database settings and an in-process hashtable query cache are fixed here.
 * Every mapping assembly is combined with all conventions from the assembly holding
 * EnumConvention, and auto-import is switched off, so HQL has to name mapped classes by their full
 * names.
 */
using System.Collections.Generic;
using System.Reflection;
using FluentNHibernate.Cfg;
using FluentNHibernate.Cfg.Db;
using FluentNHibernate.Conventions.Helpers;
using Brinofen.Configuration;
using Brinofen.Common.Data.UserConventions;
using NHibernate;
using ISession = NHibernate.ISession;

namespace Brinofen.Common.Data {
    public sealed class SessionFactoryManager {
        public ISessionFactory CreateSessionFactory(IEnumerable<Assembly> mappingAssemblies) {
            // Any convention class added to this assembly is applied to every mapping.
            var conventionsAssembly = typeof(EnumConvention).Assembly;

            // The connection string comes from MxAppSettings, not from the caller. NHibernate 5
            // builds its proxies itself; the query cache is kept in process.
            var databaseConfigurer = MsSqlConfiguration.MsSql2005
                .ConnectionString(MxAppSettings.ConnectionString)
                .UseOuterJoin()
                .UseReflectionOptimizer()
                .MaxFetchDepth(4)
                .AdoNetBatchSize(1000)
                .IsolationLevel(System.Data.IsolationLevel.ReadCommitted);

            var fluentConfiguration = Fluently.Configure()
                .Database(databaseConfigurer)
                .Cache(x => x.UseQueryCache().UseMinimalPuts().ProviderClass<NHibernate.Cache.HashtableCacheProvider>().QueryCacheFactory<NHibernate.Cache.StandardQueryCacheFactory>())
                .ExposeConfiguration(x => x.SetProperty("prepare_sql", "true"));

            foreach(var assembly in mappingAssemblies) {
                // Gives each Mappings lambda its own copy of the current assembly.
                var tempAssembly = assembly;
                // Each call adds to the same configuration, so mappings from all assemblies end up
                // in one factory.
                fluentConfiguration.Mappings(x => x.FluentMappings.AddFromAssembly(tempAssembly)
                    .Conventions.AddAssembly(conventionsAssembly)
                    .Conventions.Add(AutoImport.Never()));
            }

            return fluentConfiguration.BuildSessionFactory();
        }
    }
}
