/*
 * Static entry points for the cached license: fetching it, throwing when it is invalid, formatting
 * and parsing dates, and applying an activation key. ParseKeyIntoLicense copies the key's four
 * fields into a license, revalidates it and saves it only when it checks out, building a
 * line-by-line report for the caller.
 */
using System;
using System.Web;
using Welnovel.DNN.Modules.DMX.Common;
using Welnovel.DNN.Modules.DMX.Common.Settings;
using DotNetNuke.Services.Localization;
using Welnovel.DNN.Modules.DMX.Core8.Common.Settings;


namespace Welnovel.DNN.Modules.DMX.Core8.Services.Licensing
{
	public class LicenseController
	{
		/// <summary>
		/// Get the currently loaded license
		/// </summary>
		/// <returns>the current license</returns>
		public static License GetCurrentLicense()
		{
			return License.GetLicense();
		}

		public static void CheckLicense()
		{
			if (!GetCurrentLicense().IsValid)
			{
				// The message is the cached license's StatusMessage, as set by its last
				// Revalidate.
				throw new Exception(GetCurrentLicense().StatusMessage);
			}
		}
		public static string DateToString(DateTime xDate)
		{
			// Gives year, month and day joined by hyphens, with two-digit month and day, so month
			// 3 day 7 ends in "-03-07"; DateParse reads the same positions back.
			return (xDate.Year.ToString() + "-" + xDate.Month.ToString("00") + "-" + xDate.Day.ToString("00"));
		}

		public static DateTime DateParse(string xDate)
		{
			// Reads fixed positions and ignores the characters at index 4 and 7, so it needs at
			// least ten characters laid out as yyyy?MM?dd; shorter or non-numeric text throws.
			return new DateTime(int.Parse(xDate.Substring(0, 4)), int.Parse(xDate.Substring(5, 2)),
				int.Parse(xDate.Substring(8, 2)));
		}

		public static void ParseKeyIntoLicense(ref License lic,ref string report, string ActKey)
		{
			report = "";
			// Text that does not start with a bracket becomes the whole report, and the license is
			// left untouched.
			if (!ActKey.StartsWith("["))
			{
				report = ActKey;
				return;
			}

			ActKey = ActKey.Replace("[", "");
			// With the opening brackets removed, "[a][b][c][d]" splits on ] into a, b, c, d and a
			// trailing empty piece. A missing piece throws IndexOutOfRangeException, which the
			// catches below turn into a report.
			var dec = ActKey.Split(']');

			try
			{
				lic.Expires = dec[0];
			}
			catch
			{
				// Each failure replaces the whole report with a single error line and returns,
				// leaving any fields already copied on the license.
				report = "Expiry date could not be parsed";
				return;
			}

			report = report + "Expires: " + lic.ExpiresDate.ToString("D") + Environment.NewLine;
			try
			{
				lic.ServiceUntil = dec[1];
			}
			catch
			{
				report = "Service date could not be parsed";
				return;
			}
			report = report + "Service Until: " + lic.ServiceUntilDate.ToString("D") + Environment.NewLine;
			try
			{
				lic.MaxPortals = int.Parse(dec[2]);
			}
			catch
			{
				report = "Portals could not be parsed";
				return;
			}
			report = report + "Max Portals: " + lic.MaxPortals + Environment.NewLine;

			try
			{
				lic.Signature = dec[3];
			}
			catch
			{
				report = "Could not find singature";
				return;
			}
			report = report + "Activation Key: " + lic.Signature + Environment.NewLine;

			// If the key fails validation, the new fields stay on lic but are not saved to
			// settings or the cache.
			lic.Revalidate();
			if (lic.IsValid)
			{
				report = report + "Activation key checks out" + Environment.NewLine;
				try
				{
					lic.UpdateSettings();
					report = report + "License saved to disk" + Environment.NewLine;
				}
				catch (Exception e)
				{
					report = report + String.Format(Localization.GetString("LicenseSave.Error", "DesktopModules/Welnovel/DMX/Admin/App_LocalResources/License"),
						e.Message, e.StackTrace);
				}
			}
			else
			{
				report = report + "Activation key fails to checks out" + Environment.NewLine;
			}
		}
	}
}
