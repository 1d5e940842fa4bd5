/*
 * Adds a sub-criteria joining an association named by a lambda, either on a QueryOver's underlying
 * DetachedCriteria or on a DetachedCriteria directly; both return their input so calls can be
 * chained.
 */
using System.Linq.Expressions;
using NHibernate.Criterion;
using NHibernate.SqlCommand;

namespace Brinofen.Common.Data.NHExtensions {
    public static class CreateCriteriaExtensions {
        public static QueryOver<T> CreateCriteria<T>(this QueryOver<T> queryOver, Expression<System.Func<T, object>> expression, JoinType joinType) {
            // Only the last member name is used: x => x.Order gives "Order", and x =>
            // x.Order.Customer gives "Customer". A body that is not a member access, such as a
            // boxed value-type property, adds nothing.
            var memberExpression = expression.Body as MemberExpression;
            if (memberExpression != null)
            {
                queryOver.DetachedCriteria.CreateCriteria(memberExpression.Member.Name, joinType);
            }
            return queryOver;
        }
        public static DetachedCriteria CreateCriteria<T>(this DetachedCriteria detachedCriteria, Expression<System.Func<T, object>> expression, JoinType joinType) {
            var memberExpression = expression.Body as MemberExpression;
            if (memberExpression != null) {
                detachedCriteria.CreateCriteria(memberExpression.Member.Name, joinType);
            }
            return detachedCriteria;
        }
    }
}
