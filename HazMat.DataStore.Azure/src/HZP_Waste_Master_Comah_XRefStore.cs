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
	/// Provides many-to-many cross reference between Waste Codes and Comah Codes.
	/// </summary>
	public class HZP_Waste_Master_Comah_XRefStore : BaseStore<HZP_Waste_Master_Comah_XRef>, IHZP_Waste_Master_Comah_XRefStore
	{
		/// <summary>
		/// Returns the identifier.
		/// </summary>
		/// <value>Returns "HZP_Waste_Master_Comah_XRef".</value>
		public override string identifier
		{
			get
			{
				return "HZP_Waste_Master_Comah_XRef";
			}
		}

		/// <summary>
		/// Returns a collection of HZP_Waste_Master_Comah_XRef objects matching the input parameter [HZ_ComahCode].  Both sides of the comparison are converted to upper case; the stored value is also trimmed before comparison.
		/// </summary>
		/// <returns>Returns a collection of HZP_Waste_Master_Comah_XRef objects.</returns>
		/// <param name="Comah">HZ_ComahCode to match</param>
		public async Task<IEnumerable<HZP_Waste_Master_Comah_XRef>> GetWaste_Master_Comah_XRefByComah(string Comah)
		{
			// Only the stored code is trimmed, not the argument. A stored "c12 " matches "C12" or
			// "c12", but "C12 " matches nothing. The whole result is read into a list, which is
			// empty when no row matches.
			return await Table
				.Where(w => w.HZ_ComahCode.ToUpper().Trim() == Comah.ToUpper())
				.ToListAsync().ConfigureAwait(false);
		}

		/// <summary>
		/// Returns a collection of HZP_Waste_Master_Comah_XRef objects matching the input parameter [HZ_Waste].  Both sides of the comparison are converted to upper case; the stored value is also trimmed before comparison.
		/// </summary>
		/// <returns>Returns a collection of HZP_Waste_Master_Comah_XRef objects.</returns>
		/// <param name="waste">HZ_Waste to match</param>
		public async Task<IEnumerable<HZP_Waste_Master_Comah_XRef>> GetWaste_Master_Comah_XRefByWaste(string waste)
		{
			// Same matching as the Comah lookup, applied to HZ_Waste: a stored "w01 " matches
			// "W01" but not "W01 ". ConfigureAwait(false) means callers may not resume on their
			// original context.
			return await Table
				.Where(w => w.HZ_Waste.ToUpper().Trim() == waste.ToUpper())
				.ToListAsync().ConfigureAwait(false);
		}
	}
}
