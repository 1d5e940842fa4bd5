/*
 * Plain, non-flag category of a violation. Its values are spaced by ten rather than set as bits,
 * so they are not meant to combine.
 */
using RENVATEC.Utilities;

namespace Brinofen.Common.Enums
{
	public enum ViolationType
	{
		// No criteria
		[EnumDescription("None")]
		None = 0x0,

		[EnumDescription("Break Restriction")]
		BreakRestriction = 10,

		[EnumDescription("Work Restriction")]
		WorkRestriction = 20
	}
}
