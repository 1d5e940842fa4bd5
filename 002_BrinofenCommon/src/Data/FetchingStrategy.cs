/*
 * Base for per-entity fetch plans: subclasses register property paths through lambdas, each paired
 * with an NHibernate FetchMode (Join when none is given), and GetPropertiesToFetch hands out the
 * collected list in registration order.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using NHibernate;

namespace Brinofen.Common.Data {
    public abstract class FetchingStrategy<T> : IFetchingStrategy<T> {
        public IEnumerable<KeyValuePair<string, FetchMode>> GetPropertiesToFetch() {
            return properties;
        }

        protected IList<KeyValuePair<string, FetchMode>> properties = new List<KeyValuePair<string, FetchMode>>();

        protected virtual void Add(Expression<Func<T, object>> property) {
            Add(property, FetchMode.Join);
        }

        protected virtual void Add(Expression<Func<T, object>> property, FetchMode fetchMode) {
            // The lambda's parameter name is cut off at the first dot, so x => x.Customer.Address
            // is stored as "Customer.Address".
            var firstIndex = property.Body.ToString().IndexOf(".") + 1;
            var subStr = property.Body.ToString().Remove(0, firstIndex);
            properties.Add(new KeyValuePair<string, FetchMode>(subStr, fetchMode));
        }
    }
}
