/*
 * Sums the stored file sizes of a set of entries and compares the total with the portal's zip size
 * limit. Entries arrive either as a list of ids or as text. The text is either an id list or the
 * word searchresults, which selects the current user's search results.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Welnovel.DNN.Modules.DMX.Common.Settings;
using Welnovel.DNN.Modules.DMX.Core8.Common.Settings;
using Welnovel.DNN.Modules.DMX.Entities.Entries;
using Welnovel.DNN.Modules.DMX.Security;
using Welnovel.DNN.Modules.DMX.Security.Permissions;
using Welnovel.DNN.Modules.DMX.Services.Search;

namespace Welnovel.DNN.Modules.DMX.Core8.Common
{
	public class EntryUtilities
	{
		public static bool IsTooBigToZip(int portalId, string entryList)
		{
			
				
			var maxZip = PortalSettings.GetPortalSettings(portalId).MaxZipSizeMb;
			
			// A limit of 0 disables the check. Otherwise the limit counts units of 1,000,000
			// bytes, so a limit of 50 rejects totals above 50,000,000 bytes, and the long literal
			// keeps the product from overflowing int.
			if (maxZip == 0)
			{
				return false;
			}
			return (GetTotalSize(portalId, entryList) > maxZip*1000000L);
		}

		public static bool IsTooBigToZip(int portalId, IEnumerable<int> entryList)
		{
			
			var maxZip = PortalSettings.GetPortalSettings(portalId).MaxZipSizeMb;
			if (maxZip == 0)
			{
				return false;
			}
			return (GetTotalSize(portalId, entryList) > maxZip * 1000000L);
		}
		public static long GetTotalSize(int portalId, string entryList)
		{
			long totalsize = 0;

			// Matched case-insensitively. Sizes then come from the current user's search results
			// filtered by view permission, not from entry lookups.
			if (entryList.ToLower() == "searchresults")
			{
				var user = DMXUser.GetCurrentUser();
				foreach (var entry in SearchController.GetSearchResults(portalId, user, DefaultPermissionTypes.VIEW, SearchController.SearchId(), "", -1, "EntryId"))
				{
					totalsize += entry.FileSize;
				}
			}
			else
			{
				// Text such as "ent12,ent15;ent20" becomes the ids 12, 15 and 20. An empty piece,
				// such as one left by a trailing comma, makes int.Parse throw. Select is lazy, so
				// parsing happens while the other overload enumerates the ids.
				var entryIds = entryList.Replace("ent", "").Replace(",", ";").Split(';').Select(e => int.Parse(e));
				totalsize = GetTotalSize(portalId, entryIds);
			}
			return totalsize;
		}

		public static long GetTotalSize(int portalId, IEnumerable<int> entryList)
		{
			long totalsize = 0;
			foreach (var id in entryList)
			{
				var entryInfo = EntriesController.GetEntry(portalId, id);
				// Ids with no matching entry add nothing to the total.
				if (entryInfo != null)
				{
					totalsize += entryInfo.FileSize;
				}
			}
			return totalsize;
		}

	}
}
