/*
 * Gives every enum-typed property the property's own enum type as its NHibernate custom type.
 * Accept limits the convention to properties whose type is an enum, and Apply passes that type on.
 */
namespace Brinofen.Common.Data.UserConventions {
	using FluentNHibernate.Conventions;
	using FluentNHibernate.Conventions.Instances;
	using FluentNHibernate.Conventions.Inspections;

	public class EnumConvention : IUserTypeConvention {
		#region IUserTypeConvention Members

		public void Accept(FluentNHibernate.Conventions.AcceptanceCriteria.IAcceptanceCriteria<IPropertyInspector> criteria) {
			criteria.Expect(x => x.Property.PropertyType.IsEnum);
		}

		public void Apply(FluentNHibernate.Conventions.Instances.IPropertyInstance target) {
			target.CustomType( target.Property.PropertyType );
		}

		#endregion
	}
}
