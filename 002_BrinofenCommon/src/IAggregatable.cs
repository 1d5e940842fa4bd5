/*
 * Lets a value add another instance of the same type into itself.
 */
namespace Brinofen.Common
{
	public interface IAggregatable<T>
	{
		void Sum(T a);
	}
}
