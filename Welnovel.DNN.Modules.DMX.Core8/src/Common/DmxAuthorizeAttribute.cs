/*
 * Web API authorization filter that maps a required access level onto the rights ContextSecurity
 * computes for the current user and the request's entryId. The Anonymous and Authenticated levels
 * are decided before any permission lookup. Every other level builds a ContextSecurity and reads
 * one flag from it. Without an argument, the attribute demands Admin.
 */
using System.Net.Http;
using DotNetNuke.Web.Api;

using DotNetNuke.Common;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions.Controls;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Security.Roles;

namespace Welnovel.DNN.Modules.DMX.Core8.Common
{
	public class DmxAuthorizeAttribute : AuthorizeAttributeBase, IOverrideDefaultAuthLevel
	{
		public DmxAuthorizeAttribute()
		{
			this.SecurityLevel = SecurityAccessLevel.Admin;
		}
		
		public DmxAuthorizeAttribute(SecurityAccessLevel accessLevel)
		{
			this.SecurityLevel = accessLevel;
		}

		public SecurityAccessLevel SecurityLevel { get; set; }

		public Security.DMXUser User { get; set; }

		public override bool IsAuthorized(AuthFilterContext context)
		{
			if (SecurityLevel == SecurityAccessLevel.Anonymous)
			{
				return true;
			}

			// Unauthenticated callers get a new user object, and the Authenticated check below
			// treats a user id of -1 as not signed in.
			var user = HttpContextSource.Current.Request.IsAuthenticated ? Security.DMXUser.GetCurrentUser() : new Security.DMXUser();

			if (SecurityLevel == SecurityAccessLevel.Authenticated)
			{
				return user.UserID != -1;
			}

			var entryId = Globals.FindInt(context.ActionContext.Request, "entryId");

			// Built before the switch for every remaining level, so even the Host check triggers a
			// full rights evaluation.
			var cc = new ContextSecurity(user, entryId);

			switch (this.SecurityLevel)
			{
				case SecurityAccessLevel.Host:
					return user.IsSuperUser;
				case SecurityAccessLevel.Admin:
					return cc.IsAdmin;
				case SecurityAccessLevel.Edit:
					return cc.CanEdit;
				case SecurityAccessLevel.View:
					return cc.CanView;
				case SecurityAccessLevel.Add:
					return cc.CanAdd;
				case SecurityAccessLevel.Upload:
					// An upload with entry id -1 is checked as an add to the collection named by
					// collectionId. An upload to an existing entry requires edit rights on that
					// entry.
					if (entryId == -1)
					{
						var collectionId = Globals.FindInt(context.ActionContext.Request, "collectionId");
						var cc2 = new ContextSecurity(user, collectionId);
						return cc2.CanAdd;
					}
					return cc.CanEdit;
				case SecurityAccessLevel.DocAdmin:
					return cc.IsDocAdmin;
				// Any level not listed is refused.
				default:
					return false;
			}

		}
	}
}
