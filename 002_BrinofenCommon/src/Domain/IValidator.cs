/*
 * Checks a validatable subject and reports the outcome as true or false.
 */
namespace Brinofen.Common.Domain
{
	public interface IValidator<T> where T : IValidatable
	{
		bool Validate(T subject);
	}
}
