/*
 * Base Web API controller that gives derived services a lazily created ContextHelper, builders for
 * error responses, readers for the entryId and collectionId request values, and the current user.
 */
using DotNetNuke.Web.Api;
using System.Net.Http;
using System.Net;

		
namespace Welnovel.DNN.Modules.DMX.Core8.Common
{
	public class DmxApiController : DnnApiController
	{
		private ContextHelper _DMXModuleContext;
		
		public ContextHelper DMXModuleContext
		{
			// Created on first access and reused by later calls on the same controller instance.
			get { return _DMXModuleContext ?? (_DMXModuleContext = new ContextHelper(this)); }
		}
		public HttpResponseMessage ServiceError(string message)
		{
			return Request.CreateResponse(HttpStatusCode.InternalServerError, message);
		}
		public HttpResponseMessage AccessViolation(string message)
		{
			return Request.CreateResponse(HttpStatusCode.Unauthorized, message);
		}
		public int CollectionId()
		{
			return Globals.FindInt(Request, "collectionId");
		}
		public int EntryId()
		{
			return Globals.FindInt(Request, "entryId");
		}
		public Security.DMXUser CurrentUser()
		{
			// Anonymous requests get a freshly constructed user instead of a lookup of the current
			// user.
			if (DotNetNuke.Common.HttpContextSource.Current.Request.IsAuthenticated == false)
			{
				return new Security.DMXUser();
			}

			return Security.DMXUser.GetCurrentUser();

		}
		
	}
}
