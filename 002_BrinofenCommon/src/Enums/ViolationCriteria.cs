/*
 * Bit flags for scheduling rule violations, each with a display description. The work criteria
 * take the single bits 0x1 through 0x200, and the break criterion takes 0x400. Because each value
 * is a distinct bit, several criteria combine in one value: WorkRestriction_Min |
 * WorkRestriction_Max is 0x3, and a bitwise AND with a flag tests for it.
 */
using System;
using RENVATEC.Utilities;

namespace Brinofen.Common.Enums
{
	[Flags()]
	public enum ViolationCriteria
	{
		// No criteria
		[EnumDescription("None")]
		None = 0x0,

		#region Work rule violations
		// Work Criteria (0x1 - 0x200)
		[EnumDescription("WorkRestriction: Minimum value")]
		WorkRestriction_Min = 0x1,
		
		[EnumDescription("WorkRestriction: Maximum value")]
		WorkRestriction_Max = 0x2,
		
		[EnumDescription("WorkRestriction: Consecutive days")]
		WorkRestriction_ConsecutiveDays = 0x4,
		
		[EnumDescription("WorkRestriction: Consecutive no-days")]
		WorkRestriction_ConsecutiveNoDays = 0x8,
		
		[EnumDescription("WorkRestriction: No shifts")]
		WorkRestriction_NoShifts = 0x10,
		
		[EnumDescription("WorkRestriction: Overtime hours")]
		WorkRestriction_OvertimeHours = 0x20,
		
		[EnumDescription("WorkRestriction: Penalty hours")]
		WorkRestriction_PenaltyHours = 0x40,
		
		[EnumDescription("WorkRestriction: Shift hours")]
		WorkRestriction_ShiftHours = 0x80,
		
		[EnumDescription("WorkRestriction: Shifts")]
		WorkRestriction_Shifts = 0x100,
		
		[EnumDescription("WorkRestriction: Working hours")]
		WorkRestriction_WorkingHours = 0x200,
		#endregion Work rule Criteria

		#region Break rule violations
		// Break Criteria (0x400 - 0x40000)
		[EnumDescription("BreakRestriction: General")]
		BreakRestriction_General = 0x400
		#endregion Break rule Criteria
	}
}
