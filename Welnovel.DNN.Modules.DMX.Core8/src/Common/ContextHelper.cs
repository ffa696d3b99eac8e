/*
 * Builds per-request module context for MVC views, MVC controllers and Web API controllers, and
 * works out a user's view, edit, add and admin rights. ContextHelper captures the module
 * configuration, the hosting page (MVC only) and a Settings object keyed by portal and module id,
 * then registers stylesheets and jQuery UI on that page. ContextSecurity evaluates rights once in
 * its constructor and exposes them as flags that the authorization attribute reads.
 */
using System;
using System.Web;
using System.Web.Mvc;
using DotNetNuke.Common;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Framework.JavaScriptLibraries;
using DotNetNuke.Web.Api;
using DotNetNuke.Web.Client.ClientResourceManagement;
using DotNetNuke.Web.Mvc.Framework.Controllers;
using System.Web.UI;
using Welnovel.DNN.Modules.DMX.Common.Settings;

namespace Welnovel.DNN.Modules.DMX.Core8.Common
{
	public class ContextHelper
	{
		public ModuleInfo ModuleContext { get; set; }
		public Page Page { get; set; }
		public Welnovel.DNN.Modules.DMX.Common.Settings.Settings Settings { get; set; }

		public ContextHelper(ViewContext viewContext)
		{
			// The view's controller must implement IDnnController; otherwise the constructor
			// throws InvalidOperationException before any property is set.
			Requires.NotNull("viewContext", viewContext);

			var dnnController = viewContext.Controller as IDnnController;
			if (dnnController == null)
			{
				throw new InvalidOperationException("The DnnUrlHelper class can only be used in Views that inherit from DnnWebViewPage");
			}

			this.ModuleContext = dnnController.ModuleContext.Configuration;
			this.Page = dnnController.DnnPage;
			Settings = new Welnovel.DNN.Modules.DMX.Common.Settings.Settings(ModuleContext.PortalID, ModuleContext.ModuleID);
		}
		public ContextHelper(DotNetNuke.Web.Mvc.Framework.Controllers.DnnController context)
		{
			Requires.NotNull("context", context);
			this.ModuleContext = context.ModuleContext.Configuration;
			this.Page = context.DnnPage;
			Settings = new Welnovel.DNN.Modules.DMX.Common.Settings.Settings(ModuleContext.PortalID, ModuleContext.ModuleID);
		}
		/// <summary>
		/// This path sets no Page, so the stylesheet helpers below need an instance built from a
		/// view or an MVC controller.
		/// </summary>
		public ContextHelper(DnnApiController context)
		{
			Requires.NotNull("context", context);
			ModuleContext = context.ActiveModule;
			Settings = new Welnovel.DNN.Modules.DMX.Common.Settings.Settings(ModuleContext.PortalID, ModuleContext.ModuleID);
		}

		public void AddCss(string cssFile, string name, string version)
		{
			// Registers the file from a fixed module css folder with priority 70, so cssFile is a
			// name relative to that folder, not a full path.
			DotNetNuke.Web.Client.ClientResourceManagement.ClientResourceManager.RegisterStyleSheet(Page, string.Format("~/DesktopModules/MVC/CyveRio/Quality/css/{0}", cssFile), 70, "", name, version);
		}
		public void AddCss(string cssFile)
		{
			DotNetNuke.Web.Client.ClientResourceManagement.ClientResourceManager.RegisterStyleSheet(Page, string.Format("~/DesktopModules/MVC/CyveRio/Quality/css/{0}", cssFile));
		}
		public void AddBootstrapCss()
		{
			AddCss("bootstrap.min.css", "bootstrap", "3.3.6");
		}
		public void AddJqueryUi()
		{
			DotNetNuke.Framework.JavaScriptLibraries.JavaScript.RequestRegistration(CommonJs.jQueryUI);
		}
		public void ThrowAccessViolation()
		{
			throw new Exception("You do not have adequate permissions to view this resource. Please check your login status.");
		}


	}
	public class ContextSecurity
	{
		public bool CanView { get; set; }
		public bool CanEdit { get; set; }
		public bool CanAdd { get; set; }
		public bool IsAdmin { get; set; }
		public bool IsDocAdmin { get; set; }

		private Security.DMXUser _user { get; set; }
		public int UserId
		{
			get { return _user.UserID; }
		}

		/// <summary>
		/// Rights are resolved in order: superuser, portal administrator role, document admin, then
		/// per-entry permissions. The first match wins, and the earlier tiers grant rights without
		/// any permission lookup.
		/// </summary>
		public ContextSecurity(Security.DMXUser user, int entryId)
		{
			_user = user;

			if (user.IsSuperUser)
			{
				CanAdd = CanView = CanEdit = IsAdmin = IsDocAdmin = true;
			}
			else
			{
				IsAdmin = DotNetNuke.Security.PortalSecurity.IsInRole(DotNetNuke.Entities.Portals.PortalSettings.Current.AdministratorRoleName);
				if (IsAdmin)
				{
					CanAdd = CanView = CanEdit = IsAdmin = IsDocAdmin = true;
				}
				else if (user.IsDocAdmin)
				{
					// Document admins get every right except IsAdmin, which stays false.
					CanAdd = CanView = CanEdit = IsDocAdmin = true;
				}
				else
				{
					var portalSettings = PortalSettings.GetPortalSettings(user.PortalID);
					// Only users who are none of the above reach the per-entry list. Each flag is
					// true when the list holds the matching permission type, and any right not
					// listed stays false.
					var perms =
						Security.Permissions.EntryPermissionController.GetEntryPermissionsForUser(user.PortalID,
							entryId, user.UserID);
					CanView = perms.Contains(Security.DefaultPermissionTypes.VIEW);
					CanEdit = perms.Contains(Security.DefaultPermissionTypes.EDIT);
					CanAdd = perms.Contains(Security.DefaultPermissionTypes.ADD);
				}
			}
		}
	}
}
