/*
 * Makes every collection mapping read and write an underscore-prefixed camel-case field, so Lines
 * uses _lines.
 */
namespace Brinofen.Common.Data.UserConventions {
	using FluentNHibernate.Conventions;

	public class MapConvention :ICollectionConvention {
		#region IConvention<ICollectionInspector,ICollectionInstance> Members

		public void Apply(FluentNHibernate.Conventions.Instances.ICollectionInstance instance) {
			instance.Access.CamelCaseField( FluentNHibernate.Conventions.Inspections.CamelCasePrefix.Underscore );
		}

		#endregion
	}
}
