/*
 * Wraps ASP.NET's process-wide HttpRuntime cache in static generic helpers for inserting, reading,
 * removing and clearing entries. Every call goes through AspNetCache, which first makes sure one
 * HttpRuntime instance has been created under a lock and then returns the shared runtime cache.
 * Values are stored with no cache dependency.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web;
using System.Web.Caching;
using System.Threading;

namespace Brinofen.Common.Cache {
    public class CommonCache {
        static readonly object _lock = new object();

        static HttpRuntime _httpRuntime;
        static System.Web.Caching.Cache AspNetCache {
            get {
                EnsureHttpRuntime();
                return global::System.Web.HttpRuntime.Cache;
            }
        }

        /// <summary>
        /// Double-checked creation: the outer check skips the lock once the instance exists, and
        /// the inner check stops two threads that both saw null from each creating one.
        /// </summary>
        static void EnsureHttpRuntime() {
            if(_httpRuntime == null) {
                try {
                    Monitor.Enter(_lock);
                    if(_httpRuntime == null) {
                        _httpRuntime = new HttpRuntime();
                    }
                }
                finally {
                    Monitor.Exit(_lock);
                }
            }
        }


        public static void Insert<T>(string key, T value, DateTime absoluteExpiration, TimeSpan slidingExpiration) {
            AspNetCache.Insert(key, value, null, absoluteExpiration, slidingExpiration);
        }

        public static void Remove(string key) {
            AspNetCache.Remove(key);
        }

        /// <summary>
        /// A missing key yields null, which casts fine to a reference or nullable T but throws when
        /// T is a non-nullable value type.
        /// </summary>
        public static T Get<T>(string key) {
            return (T) AspNetCache.Get(key);
        }

        public static void Clear() {
            // Keys are copied out first and removed afterwards, so the cache is never changed
            // while this enumerator is walking it.
            IDictionaryEnumerator enumerator = AspNetCache.GetEnumerator();

            List<string> keys = new List<string>();

            while(enumerator.MoveNext()) {
                keys.Add(enumerator.Key.ToString());
            }

            keys.ForEach(x => AspNetCache.Remove(x));
        }

        internal static int Count {
            get { return AspNetCache.Count; }
        }
    }
}
