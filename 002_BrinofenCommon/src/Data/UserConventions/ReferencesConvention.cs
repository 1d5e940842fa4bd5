/*
 * Makes every many-to-one reference read and write through its property rather than a backing
 * field.
 */
namespace Brinofen.Common.Data.UserConventions {
	using FluentNHibernate.Conventions;

	public class ReferencesConvention : IReferenceConvention {
		#region IConvention<IManyToOneInspector,IManyToOneInstance> Members

		public void Apply(FluentNHibernate.Conventions.Instances.IManyToOneInstance instance) {
			instance.Access.Property();
		}

		#endregion
	}
}
