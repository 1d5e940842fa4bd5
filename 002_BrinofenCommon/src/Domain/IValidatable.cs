/*
 * Lets an object report whether it is valid, together with its validation results.
 */
namespace Brinofen.Common.Domain
{
	using System.Collections.Generic;

	public interface IValidatable
	{
		bool IsValid();
		List<ValidationResult> ValidationResults { get; }
	}
}
