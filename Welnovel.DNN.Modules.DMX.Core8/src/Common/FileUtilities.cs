/*
 * Accepts a file name only when it has an extension, that extension is on the host's
 * allowed-extension list, and the whole name does not match the platform's file extension regex.
 */
namespace Welnovel.DNN.Modules.DMX.Core8.Common
{
	public class FileUtilities
	{
		public static bool IsAllowedExtension(string fileName)
		{
			var extension = System.IO.Path.GetExtension(fileName);

			return !string.IsNullOrEmpty(extension) &&
			       DotNetNuke.Entities.Host.Host.AllowedExtensionWhitelist.IsAllowedExtension(extension) &&
			       (!DotNetNuke.Common.Globals.FileExtensionRegex.IsMatch(fileName));


		}	

	}

}
