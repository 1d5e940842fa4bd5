/*
 * Callback signature that receives an exception raised during performance monitoring.
 */
namespace Brinofen.Common.PerformanceMonitoring
{
	using System;

	public delegate void PerformanceMonitorErrorHandler(Exception ex);
}
