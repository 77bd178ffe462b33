/*
 * Filters, groups and sums storage-unit waste records for display. Grouping and summing both key
 * records by description plus waste, in the form "Description (Waste)". The search methods return
 * matches sorted by description, and blank search text gives an empty list. DistinctBy keeps the
 * first element for each key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HazMat.DataObjects;

namespace HazMat.Clients.Portable
{
	public static class StorageUnitExtensions
	{
		public static IEnumerable<GroupedStorageUnitCollection<string, Storage_Xref_Waste>> FilterAndGroupByWaste(this IList<Storage_Xref_Waste> storageUnits)
		{
			// Records whose waste is null or empty are kept apart and later form one extra group.
			var noWaste = storageUnits.Where(s => s.HZ_Waste == "" || s.HZ_Waste == null);
			
			var groupedSoruce = storageUnits
			.Where(storageUnit => storageUnit.HZ_Waste != "" && storageUnit.HZ_Waste != null)
			.GroupBy(storageUnit => 
				string.Format("{0} ({1})", storageUnit.HZ_Description, storageUnit.HZ_Waste)
			)
			.Select(storageUnitGroup => new GroupedStorageUnitCollection<string, Storage_Xref_Waste>(storageUnitGroup.Key, storageUnitGroup)).ToList();

			// The no-waste group is added after all the waste groups, so it is listed last.
			if(noWaste.Any())
				groupedSoruce.Add(new GroupedStorageUnitCollection<string, Storage_Xref_Waste>("No Last Waste", noWaste));

			int inignitableCount = 0;

			foreach(var item in groupedSoruce)
			{
				// The count is reset for each group, and a group is flagged only when every member
				// is moving, e.g. 3 moving of 3 gives 3 >= 3 and sets the flag, while 2 of 3 does
				// not.
				inignitableCount = 0;
				foreach(var i in item)
				{
					if(i.IsMoving)
						inignitableCount++;
				}

				if(inignitableCount >= item.Count())
				{
					item.IsMovingGroup = true;
				}
			}

			return groupedSoruce;
		}

		public static IEnumerable<Storage_Xref_Waste> FilterAndSumByWaste(
			this IList<Storage_Xref_Waste> storageUnits)
		{
			// Makes one summary record per "Description (Waste)" key. HZ_Waste holds that key, the
			// tracking id is cleared, and the other fields are copied from the group's first
			// record. The quantity is the summed HZ_QtyFigure formatted with "N", followed by the
			// first record's unit, with "%AGE" shown as "%", e.g. 1.5 and 2 in KG give "3.50 KG"
			// under en-US formatting.
			var groupedSoruce = storageUnits
				.GroupBy(t => string.Format("{0} ({1})", t.HZ_Description, t.HZ_Waste))
				.Select(to => 
					new Storage_Xref_Waste()
				{
					HZ_Waste = to.Key, 
					HZ_Qty = to.Sum(w => w.HZ_QtyFigure.Value).ToString("N") + " " + 
					(to.First().HZ_UOM.ToUpper().Trim() == "%AGE" ? "%" : to.First().HZ_UOM),
					HZ_UNImage = to.First().HZ_UNImage, 
					HZ_DateTimeCompliance = to.First().HZ_DateTimeCompliance, 
					HZ_Description = to.First().HZ_Description, 
					HZ_HazardClass = to.First().HZ_HazardClass, 
					HZ_Location = to.First().HZ_Location, 
					HZ_LotNumber = to.First().HZ_LotNumber, 
					HZ_Site = to.First().HZ_Site, 
					HZ_TopHazard = to.First().HZ_TopHazard, 
					HZ_Trackingid = "", 
					HZ_Unit = to.First().HZ_Unit, 
					HZ_UnitDescription = to.First().HZ_UnitDescription, 
					HZ_UnitType = to.First().HZ_UnitType, 
					HZ_Zone = to.First().HZ_Zone,
					HZ_ZoneDescription = to.First().HZ_ZoneDescription,
					HZ_InstallationCode = to.First().HZ_InstallationCode
				});

			// Materialized so the grouping and sums run once rather than on every enumeration.
			return groupedSoruce.ToList();
		}

		public static IEnumerable<Storage_Xref_Waste> SearchByNoShipment(this IEnumerable<Storage_Xref_Waste> storageUnits)
		{
			// Only a null shipping id counts as unshipped, and an empty string does not.
			return storageUnits
				.Where (s => s.HZ_ShippingID == null)
				.OrderBy(s => s.HZ_Description);
		}

		public static IEnumerable<Storage_Xref_Waste> SearchByShipment(this IEnumerable<Storage_Xref_Waste> storageUnits, string searchText)
		{
			// Blank search text gives an empty list rather than every record.
			if (string.IsNullOrWhiteSpace(searchText))
			{
				return new List<Storage_Xref_Waste>();
			}

			return storageUnits
				.Where(s => 
					s.HZ_ShippingID != null &&
					s.HZ_ShippingID.ToUpper().Trim() == searchText.ToUpper()
				)
				.OrderBy(s => s.HZ_Description);
		}

		public static IEnumerable<Storage_Xref_Waste> SearchByZone(this IEnumerable<Storage_Xref_Waste> storageUnits, string searchText)
		{
			if (string.IsNullOrWhiteSpace(searchText))
			{
				return new List<Storage_Xref_Waste>();
			}

			// The zone is trimmed and upper-cased but the search text is only upper-cased, as in
			// the unit and lot searches.
			return storageUnits
				.Where(s => 
					s.HZ_Zone.ToUpper().Trim() == searchText.ToUpper()
				)
				.OrderBy(s => s.HZ_Description);
		}

		public static IEnumerable<Storage_Xref_Waste> SearchByUnit(this IEnumerable<Storage_Xref_Waste> storageUnits, string searchText)
		{
			if (string.IsNullOrWhiteSpace(searchText))
			{
				return new List<Storage_Xref_Waste>();
			}

			return storageUnits
				.Where(s => 
					s.HZ_Unit.ToUpper().Trim() == searchText.ToUpper()
				)
				.OrderBy(s => s.HZ_Description);
		}

		public static IEnumerable<Storage_Xref_Waste> SearchByBatch(this IEnumerable<Storage_Xref_Waste> storageUnits, string searchText)
		{
			if (string.IsNullOrWhiteSpace(searchText))
			{
				return new List<Storage_Xref_Waste>();
			}

			return storageUnits
				.Where(s => 
					s.HZ_LotNumber.ToUpper().Trim() == searchText.ToUpper()
				)
				.OrderBy(s => s.HZ_Description);
		}

		public static IEnumerable<TSource> DistinctBy<TSource, TKey> (this IEnumerable<TSource> source, Func<TSource, TKey> keySelector)
		{
			HashSet<TKey> seenKeys = new HashSet<TKey>();
			// HashSet.Add returns false for a key already seen, so only the first element with
			// each key passes, in source order.
			return source.Where(element => seenKeys.Add(keySelector(element)));
		}
	}
}
