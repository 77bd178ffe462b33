using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.WindowsAzure.MobileServices;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using System.Net.Http;
using Newtonsoft.Json;

namespace HazMat.DataStore.Azure
{
	/// <summary>
	/// Provides many-to-many cross reference between TrackingIDs and Comah Codes.
	/// </summary>
	public class HZP_TrackingID_Comah_XRefStore : BaseStore<HZP_TrackingID_Comah_XRef>, IHZP_TrackingID_Comah_XRefStore
	{
		/// <summary>
		/// Returns the identifier.
		/// </summary>
		/// <value>Returns "HZP_TrackingID_Comah_XRef".</value>
		public override string identifier
		{
			get
			{
				return "HZP_TrackingID_Comah_XRef";
			}
		}

		/// <summary>
		/// Returns a collection of HZP_TrackingID_Comah_XRef objects matching the input parameter [HZ_ComahCode].  Both sides of the comparison are converted to upper case; the stored value is also trimmed before comparison.
		/// </summary>
		/// <returns>Returns a collection of HZP_TrackingID_Comah_XRef objects.</returns>
		/// <param name="Comah">HZ_ComahCode to match</param>
		public async Task<IEnumerable<HZP_TrackingID_Comah_XRef>> GetHZP_TrackingID_Comah_XRefByComah(string Comah)
		{
			// Only the stored code is trimmed, so callers must pass a code with no surrounding
			// spaces. For example, a stored "c12 " matches "C12" or "c12", but an argument of "C12
			// " matches nothing. ConfigureAwait(false) means the caller's code after the await may
			// not resume on its original context, such as a UI thread.
			return await Table
				.Where(w => w.HZ_ComahCode.ToUpper().Trim() == Comah.ToUpper())
				.ToListAsync().ConfigureAwait(false);
		}

		/// <summary>
		/// Returns a collection of HZP_TrackingID_Comah_XRef objects matching the input parameter [TrackingID].  Both sides of the comparison are converted to upper case; the stored value is also trimmed before comparison.
		/// </summary>
		/// <returns>Returns a collection of HZP_TrackingID_Comah_XRef objects.</returns>
		/// <param name="TrackingID">TrackingID to match</param>
		public async Task<IEnumerable<HZP_TrackingID_Comah_XRef>> GetHZP_TrackingID_Comah_XRefByTrackingID(string TrackingID)
		{
			// Same rule as the Comah lookup: a stored "t-7 " matches "T-7" but not "T-7 ".
			// ToListAsync returns all matching rows at once, and an empty list when none match.
			return await Table
				.Where(w => w.HZ_TrackingID.ToUpper().Trim() == TrackingID.ToUpper())
				.ToListAsync().ConfigureAwait(false);
		}
	}
}
