using System;
using System.Diagnostics;

using Microsoft.AppCenter.Crashes;

namespace HazMat.Utils.Helpers
{
	/// <summary>
	/// Tracks an exception: written to the debug output, and reported to crash reporting unless
	/// ReportErrors is false.
	/// </summary>
	public static class ExceptionExtensions
	{
		public static void Track(this Exception ex, bool ReportErrors = true)
		{
			Debug.WriteLine(ex);
			if (ReportErrors)
				Crashes.TrackError(ex);
		}
	}
}
