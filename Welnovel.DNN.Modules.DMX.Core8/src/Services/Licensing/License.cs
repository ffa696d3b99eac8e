/*
 * Holds the installation's license, loads it from stored settings, validates it and caches one
 * shared instance. The constructor reads the managed settings and calls Revalidate. Revalidate
 * verifies the signature over Key(), then derives the expiry, portal, service and localhost flags
 * and a localized status message. GetLicense returns the cached instance or builds and caches a
 * new one. UpdateSettings writes the fields back and replaces the cached instance, so changed
 * fields need Revalidate and UpdateSettings before GetLicense reflects them.
 */
using System;
using System.Text;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Framework.Providers;
using System.Xml.Serialization;
using Welnovel.DNN.Modules.DMX.Common.Settings;
using Welnovel.DNN.Modules.DMX.Data;
using DotNetNuke.Services.Localization;
using System.Web;
using Welnovel.DNN.Modules.DMX.Common;
using System.Xml.Schema;
using Welnovel.DNN.Modules.DMX.Core8.Common.Settings;
using Welnovel.DNN.Modules.DMX.Services.Logging;

using System.Runtime.Serialization;

namespace Welnovel.DNN.Modules.DMX.Core8.Services.Licensing
{
	[DataContract]
	public class License : DmxSettingsTable
	{
		[DataMember]
		public string Email { get; set; }
		[DataMember]
		public string Invoice { get; set; }
		[DataMember]
		public string Expires { get; set; }
		[DataMember]
		public string ServiceUntil { get; set; }
		[DataMember]
		public int MaxPortals { get; set; }
		[DataMember]
		public string Signature { get; set; }

		/// <summary>
		/// Is license currently valid (true) or invalid (false)
		/// </summary>
		[DataMember]
		public bool IsValid { get; private set; }

		/// <summary>
		/// Has the license expired
		/// </summary>
		[DataMember]
		public bool Expired { get; private set; }
		/// <summary>
		/// Have too many portals been created to match the license 
		/// </summary>
		[DataMember]
		public bool PortalsExceeded { get; private set; }
		/// <summary>
		/// Is the license a temporary 
		/// </summary>
		[DataMember]
		public bool TemporaryLicense { get; private set; }
		/// <summary>
		/// Has the service contract expired 
		/// </summary>
		[DataMember]
		public bool ServiceExceeded { get; private set; }

		/// <summary>
		/// Message explaining current license status
		/// </summary>
		[DataMember]
		public string StatusMessage { get; private set; }

		/// <summary>
		/// Portal path - used to check for multiple installations
		/// </summary>
		public string MetabasePath{ get; private set; }

		/// <summary>
		/// Device is localhost
		/// </summary>
		[DataMember]
		public bool IsLocalHost { get; private set; }

		/// <summary>
		/// License is activated
		/// </summary>
		[DataMember]
		public bool Activated { get; private set; }

		/// <summary>
		/// Appended as the last bracketed field of Key() and ToString(), so it is part of the
		/// signed text.
		/// </summary>
		private string _product = "DMX";
		/// <summary>
		/// Fixed reference point for the service check in Revalidate: a service date before it sets
		/// ServiceExceeded.
		/// </summary>
		private DateTime _assemblyDate = new DateTime(2019, 10, 25);


		private static string CacheKey()
		{
			return "DMX_License_V2";
		}
		/// <summary>
		/// Create a license from the stored settings
		/// </summary>
		public License() : base(-1)
		{
			// Each read passes the current property value, null or 0 at this point, as the default
			// for a missing setting.
			Email = GetSetting("Email", Email);
			Invoice = GetSetting("Invoice", Invoice);
			Expires = GetSetting("Expires", Expires);
			ServiceUntil = GetSetting("ServiceUntil", ServiceUntil);
			MaxPortals = GetSetting("MaxPortals", MaxPortals);
			Signature = GetSetting("Signature", Signature);
			// Runs before MetabasePath is read; Key(), which the signature check uses, does not
			// include the path.
			Revalidate();
			try
			{
				// Outside a request, HttpContext.Current is null and the exception is swallowed,
				// leaving MetabasePath null.
				MetabasePath = System.Web.HttpContext.Current.Request.Params["APPL_MD_PATH"];
			}
			catch
			{
			}
		}

		public static License GetLicense()
		{
			// The cached object is shared, so changes made to it are seen by every later caller.
			var license = (License) DataCache.GetCache(CacheKey());

			if (license == null)
			{
				license = new License();
				DataCache.SetCache(CacheKey(), license);
			}
			return license;
		}



		public override string SettingPrefix => "";

		public override string[] ManagedKeys => new[] {"Email", "Invoice", "Expires", "ServiceUntil","MaxPortals","Signature"};

		public override void UpdateSettings()
		{
			SetSetting("Email",Email);
			SetSetting("Invoice",Invoice);
			SetSetting("Expires",Expires);
			SetSetting("ServiceUntil", ServiceUntil);
			SetSetting("MaxPortals", MaxPortals.ToString());
			SetSetting("Signature", Signature);
			SaveSettings();
			// Clears a separate cache entry, then stores this instance under CacheKey so that
			// GetLicense returns it without rereading settings.
			DataCache.ClearCache("DMX_License");
			DataCache.SetCache(CacheKey(),this);
		}

		public override string ToString()
		{
			// Same bracketed layout as Key() with the metabase path added; this is the text
			// ToEncryptedString encrypts.
			return ("[" + Email + "][" + Invoice + "]["+InstallationIdentification + "][" + Expires + "][" + ServiceUntil + "][" + MaxPortals + "][" + MetabasePath+ "][" + _product + "]");
		}
		public string Key()
		{
			// Text the signature is checked against, with fields in a fixed order. Changing any
			// field, including the installation identification, changes this text.
			return ("[" + Email + "][" + Invoice + "][" + InstallationIdentification + "][" + Expires + "][" + ServiceUntil + "][" + MaxPortals + "][" +_product + "]");
		}
		public string ToEncryptedString()
		{
			return Welnovel.DNN.Modules.DMX.Services.Licensing.Common.Encrypt(ToString());
		}

		/// <summary>
		/// Return license status
		/// </summary>
		/// <returns></returns>
		public string Status()
		{
			// Builds an HTML fragment with <br /> breaks. Trial, expiry, service and portal lines
			// are added only for a valid license, and dates use the current culture's long date
			// pattern.
			var response = "";
			response += "Status: " + StatusMessage + "<br />";
			response += "Account: " + Email+"<br />";
			response += "Invoice: " + Invoice+"<br />";
			response += "Activated: " + Convert.ToString(IsValid ? "Yes" : "No") + "<br />";
			if (IsValid)
			{
				response += "Is Trial License: " +
				            Convert.ToString(Invoice == "TRIAL" ? "Yes" : "No") +
				            "<br />";
				response += "Expired: " +
				            Convert.ToString(Expired ? "Yes" : "No") +
				            "<br />";
				response += "Expires: " + ExpiresDate.ToString("D") + "<br />";
				response += "Service Until: " + ServiceUntilDate.ToString("D") + "<br />";
				response += "Max Portals: " + MaxPortals + "<br />";
			}

			return response;
		}

		/// <summary>
		/// Construct activation key string
		/// </summary>
		/// <returns></returns>
		public string ActivationString()
		{
			// Bracketed in the same order ParseKeyIntoLicense reads back: expiry, service date,
			// max portals, signature.
			return ("[" + Expires + "][" + ServiceUntil + "][" + MaxPortals + "][" + Signature+ "]");
		}

		/// <summary>
		/// Revalidate data in a license building message as we go
		/// </summary>
		public void Revalidate()
		{
			// check signature 
			LoggingController.LogMessage(SimpleLogger.Level.Debug,"Key: {0}",Key());
			// With no signature, Activated keeps its current value, which is false for a freshly
			// built license.
			if (!String.IsNullOrEmpty(Signature))
			{
				Activated = Welnovel.DNN.Modules.DMX.Services.Licensing.Common.VerifySignature(Key(),Signature);

			}

			IsValid = Activated;
			// check whether expired
			if (ExpiresDate.Year > 2000 & ExpiresDate < DateTime.Now)
			{
				Expired = true;
				IsValid = false;
			}
			// check whether it exceeds portals
			if (MaxPortals > 0 && DataProvider.Instance().NumberOfDMXPortals() > MaxPortals)
			{
				PortalsExceeded = true;
				IsValid = false;

			}
			// check whether it is a temporary license
			TemporaryLicense = ExpiresDate.Year > 2000 & ExpiresDate.Year < 3000;
			// check whether service contract has expired

			if (ServiceUntilDate.Year > 2000 & !TemporaryLicense)
			{
				// Compares the service date with the fixed reference point, not with the current
				// date.
				ServiceExceeded = ServiceUntilDate < _assemblyDate;
				if (ServiceExceeded)
				{
					IsValid &= ServiceUntilDate < _assemblyDate.AddMonths(1);
				}
			}

			try
			{
				// One message is chosen in priority order: portals exceeded, expired, service
				// exceeded, activated, then a generic error. A lookup or formatting failure puts
				// the exception text in the message instead.
				if (PortalsExceeded)
				{
					StatusMessage = string.Format(Localization.GetString("LicensePortalsExceeded", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), MaxPortals);
				}
				else if (Expired)
				{
					StatusMessage = string.Format(Localization.GetString("LicenseExpired", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), Expires);
				}
				else if (ServiceExceeded)
				{
					StatusMessage = string.Format(Localization.GetString("LicenseServiceExceeded", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), ServiceUntilDate);
				}
				else if (Activated)
				{
					StatusMessage = string.Format(Localization.GetString("LicenseActivated", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"), Expires);
				}
				else
				{
					StatusMessage = Localization.GetString("LicenseErrorHost", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources");
				}
			}
			catch (Exception e)
			{
				StatusMessage = e.Message;
			}

			try
			{
				var request = HttpContext.Current.Request;
				// A local request addressed to localhost is treated as valid regardless of the
				// checks above, and a localhost note is appended to the status. Without a current
				// request, the exception is swallowed and the computed flags stand.
				if (request.IsLocal && request.Url.Host.ToLower() == "localhost")
				{
					IsValid = true;
					IsLocalHost = true;
					StatusMessage = StatusMessage + "(" + Localization.GetString("ValidLocalHost", "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources") + ")";
				}
			}
			catch
			{
			}
		}

		public DateTime ExpiresDate
		{
			get
			{
				// DateTime.Parse uses the current culture. Any failure, including a null Expires,
				// yields a date 30 days from now, and ServiceUntilDate below follows the same
				// rule.
				try
				{
					return DateTime.Parse(Expires);
				}
				catch
				{
					return DateTime.Now.AddDays(30);
				}
			}
		}

		public DateTime ServiceUntilDate
		{
			get
			{
				try
				{
					return DateTime.Parse(ServiceUntil);
				}
				catch
				{
					return DateTime.Now.AddDays(30);
				}
			}
		}

		public string InstallationIdentification
		{
			// The host GUID setting joined by a hyphen to the configured installation key; it
			// feeds Key() and so the signature check.
			get { return Convert.ToString(Welnovel.DNN.Modules.DMX.Common.Globals.GetDotNetNukeHostSetting("GUID")) + "-" + Welnovel.DNN.Modules.DMX.Common.Settings.Configuration.GetConfiguration().InstallationKey; }
		}
		
		/// <summary>
		/// Depends only on the invoice text, separately from TemporaryLicense, which comes from the
		/// expiry date.
		/// </summary>
		[DataMember]
		public bool IsTrialLicense => Invoice == "TRIAL";
	}
}
