/*
 * Static helpers for the module. One strips SQL keywords and doubles quotes in text bound for a
 * statement, and one removes a few punctuation characters from file names. Another reads an
 * integer from a request header or its query string, and the last serializes the client resource
 * file for the current culture as JSON. The only state is the compiled keyword pattern.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;

using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.ComponentModel;
using DotNetNuke.Entities.Host;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Instrumentation;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions.Controls;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Services.Log.EventLog;
using DotNetNuke.UI.UserControls;
using DotNetNuke.UI.Utilities;
using DotNetNuke.UI.WebControls;
using DotNetNuke.Framework.Providers;
using DotNetNuke.Framework;
using Newtonsoft.Json;

namespace Welnovel.DNN.Modules.DMX.Core8.Common
{
	public static class Globals
	{
		public static string FormatRemoveSQL(string strSQL)
		{
			// Keywords are replaced before quotes are doubled, so the doubled quotes are left
			// alone. \b keeps words like "selected" intact, and "O'Brien" comes out as "O''Brien".
			return BadStatementRegex.Replace(strSQL, " ").Replace("'", "''");
		}
		//Remove a string based on Illigal Characters
		public static string RemoveIllegalCharacters(this string filename)
		{
			return Regex.Replace(filename, @"[\:;,\?]", "");
		}

		public static int FindInt(HttpRequestMessage requestMessage,string key)
		{
			string rawValue = null;
			IEnumerable<string> headerValues;
			if (requestMessage.Headers.TryGetValues(key, out headerValues))
			{
				rawValue = headerValues.FirstOrDefault();
			}
			// An empty header value counts as missing, so the query string is tried next; with no
			// header and "?id=7", key "id" gives 7.
			if (string.IsNullOrEmpty(rawValue))
			{
				if (requestMessage.RequestUri != null)
				{
					rawValue = HttpUtility.ParseQueryString(requestMessage.RequestUri.Query)[key];
				}
			}
			// A missing or non-numeric value such as "abc" gives Null.NullInteger instead of
			// throwing.
			if (!int.TryParse(rawValue, out var intValue))
			{
				return Null.NullInteger;
			}
			return intValue;
		}
		
		public static string SerializedResources(PortalSettings portalSettings)
		{
			
			var resourceFile = LocalizationProvider.Instance.GetCompiledResourceFile(portalSettings, "/DesktopModules/Welnovel/DMX/App_LocalResources/ClientResources.resx", Thread.CurrentThread.CurrentCulture.Name);

			return JsonConvert.SerializeObject(resourceFile);
		}

		/// <summary>
		/// The pattern is a const, so it already has its value even though it is declared after
		/// this initializer.
		/// </summary>
		private static readonly Regex BadStatementRegex = new Regex(BadStatementExpression, RegexOptions.IgnoreCase | RegexOptions.Compiled);

		private const string BadStatementExpression =
			@";|--|\bcreate\b|\bdrop\b|\bselect\b|\binsert\b|\bdelete\b|\bupdate\b|\bunion\b|sp_|xp_|\bexec\b|\bexecute\b|/\*.*\*/|\bdeclare\b|\bwaitfor\b";

	}
}
