/*
 * Looks up a menu option by name without regard to case, giving null for blank search text or when
 * nothing matches.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;
using HazMat.DataObjects;

namespace HazMat.Clients.Portable
{
	public static class HazMatMenuOptionExtension
	{
		public static HazMatMenuOption findOption(this IEnumerable<HazMatMenuOption> menuOptions, string searchText)
		{
			if (string.IsNullOrWhiteSpace(searchText))
			{
				return null;
			}

			// Option names are upper-cased and trimmed before comparing, while the search text is
			// only upper-cased.
			return menuOptions
			.Where(s => 
				s.HZ_MenuName.ToUpper().Trim() == searchText.ToUpper()
			)
			.FirstOrDefault();
		}
	}
}
