/*
 * Makes every one-to-many collection mapping read and write an underscore-prefixed camel-case
 * field, so a property Orders uses _orders.
 */
namespace Brinofen.Common.Data.UserConventions {
	using FluentNHibernate.Conventions;

	public class HasManyConvention : IHasManyConvention {
		#region IConvention<IOneToManyCollectionInspector,IOneToManyCollectionInstance> Members

		public void Apply(FluentNHibernate.Conventions.Instances.IOneToManyCollectionInstance instance) {
			instance.Access.CamelCaseField( FluentNHibernate.Conventions.Inspections.CamelCasePrefix.Underscore );
		}

		#endregion
	}
}
