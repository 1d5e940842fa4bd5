/*
 * Flags that mark where a KPI is shown. Each value is one bit, so they combine; for example,
 * DisplayInDayView | DisplayInWeekView is 0x6. Each value carries its display text in
 * EnumDescription.
 */
using System;
using RENVATEC.Utilities;

namespace Brinofen.Common.Enums
{
    [Flags]
	public enum KpiConfigEnum
	{
		[EnumDescription("None")]
		None = 0x0,

        [EnumDescription("Chart")]
        SchedulerChart = 0x1,

        [EnumDescription("Day View")]
        DisplayInDayView = 0x2,

        [EnumDescription("Week View")]
        DisplayInWeekView = 0x4,

        [EnumDescription("Schedule Report")]
        DisplayInScheduleReport = 0x8,

        [EnumDescription("T & A")]
        DisplayInTimeAndAttendance = 0x10
	}
}
