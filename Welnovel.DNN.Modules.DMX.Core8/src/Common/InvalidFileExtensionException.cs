/*
 * Exception for rejected file extensions, with the usual message, inner-exception and
 * serialization constructors; the last one lets the [Serializable] type be rebuilt from
 * SerializationInfo.
 */
using System;
using System.Runtime.Serialization;

namespace Welnovel.DNN.Modules.DMX.Core8.Common
{
	[Serializable]
	public class InvalidFileExtensionException : Exception
	{
		public InvalidFileExtensionException()
		{

		}

		public InvalidFileExtensionException(string message) : base(message)
		{
		}

		public InvalidFileExtensionException(string message, Exception inner) : base(message, inner)
		{
		}

		public InvalidFileExtensionException(
			SerializationInfo info,
			StreamingContext context) : base(info, context)
		{
		}
	}
}
