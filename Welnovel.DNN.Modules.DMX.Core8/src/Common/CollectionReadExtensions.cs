/*
 * Reads typed values from loosely typed key/value collections (Hashtable, NameValueCollection and
 * Dictionary<string,string>) and falls back to a caller-supplied default. The type of the default
 * argument picks the overload, so ReadValue(table, "Size", 0) reads an int and ReadValue(table,
 * "Size", "") reads a string. Every overload follows the same pattern: it looks up the key, tries
 * a Convert or TimeSpan.Parse call, and swallows any conversion exception so that the default is
 * returned instead.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Collections.Generic;

namespace Welnovel.DNN.Modules.DMX.Core8.Common
{
	public static class CollectionReadExtensions
	{
		/// <summary>
		/// A missing key and a key stored with a null value both fail the null test and return the
		/// default. A boxed double 12.5 converts to 12, because Convert.ToInt32 rounds half to
		/// even, while the string "12.5" throws and yields the default.
		/// </summary>
		public static int ReadValue(this Hashtable ValueTable,string ValueName, int Variable)
		{
			if (ValueTable[ValueName] != null)
			{
				try
				{
					return Convert.ToInt32(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		public static long ReadValue(this Hashtable ValueTable, string ValueName, long Variable)
		{
			if (ValueTable[ValueName] != null)
			{
				try
				{
					return Convert.ToInt64(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		/// <summary>
		/// Convert.ToString formats non-string values with the current culture, so this overload
		/// returns the default only when the key is absent or holds null.
		/// </summary>
		public static string ReadValue(this Hashtable ValueTable, string ValueName, string Variable)
		{
			if (ValueTable[ValueName] != null)
			{
				try
				{
					return Convert.ToString(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		public static bool ReadValue(this Hashtable ValueTable, string ValueName, bool Variable)
		{
			if (ValueTable[ValueName] != null)
			{
				try
				{
					return Convert.ToBoolean(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		/// <summary>
		/// Strings are parsed with the current culture, so the same text can read as a different
		/// date under different regional settings.
		/// </summary>
		public static DateTime ReadValue(this Hashtable ValueTable, string ValueName, DateTime Variable)
		{
			if (ValueTable[ValueName] != null)
			{
				try
				{
					return Convert.ToDateTime(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		public static TimeSpan ReadValue(this Hashtable ValueTable, string ValueName, TimeSpan Variable)
		{
			if (ValueTable[ValueName] != null)
			{
				try
				{
					// The value is turned into text first, so a stored TimeSpan round-trips, and
					// text such as "01:30:00" parses to an hour and a half.
					return TimeSpan.Parse(Convert.ToString(ValueTable[ValueName]));
				}
				catch
				{
				}
			}
			return Variable;
		}
		/// <summary>
		/// NameValueCollection joins repeated keys with commas, so two values "1" and "2" read as
		/// "1,2", which fails to convert and returns the default.
		/// </summary>
		public static int ReadValue(this NameValueCollection ValueTable, string ValueName, int Variable)
		{
			if (ValueTable[ValueName] != null)
			{
				try
				{
					return Convert.ToInt32(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		public static long ReadValue(this NameValueCollection ValueTable, string ValueName, long Variable)
		{
			if (ValueTable[ValueName] != null)
			{
				try
				{
					return Convert.ToInt64(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		public static string ReadValue(this NameValueCollection ValueTable, string ValueName, string Variable)
		{
			if (ValueTable[ValueName] != null)
			{
				try
				{
					return Convert.ToString(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		public static bool ReadValue(this NameValueCollection ValueTable, string ValueName, bool Variable)
		{
			if (ValueTable[ValueName] != null)
			{
				try
				{
					return Convert.ToBoolean(ValueTable[ValueName]);
				}
				catch
				{
					// Text that Convert.ToBoolean rejects is compared case-insensitively with "on"
					// and "yes". Anything else, including "1", gives false rather than the
					// default, so the default applies only to a missing key.
					string lstring = ValueTable[ValueName].ToLower();
					if (lstring == "on" | lstring == "yes")
					{
						return true;
					}
					else
					{
						return false;
					}
				}
			}
			return Variable;
		}
		public static DateTime ReadValue(this NameValueCollection ValueTable, string ValueName, DateTime Variable)
		{
			if (ValueTable[ValueName] != null)
			{
				try
				{
					return Convert.ToDateTime(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		public static TimeSpan ReadValue(this NameValueCollection ValueTable, string ValueName, TimeSpan Variable)
		{
			if (ValueTable[ValueName] != null)
			{
				try
				{
					return TimeSpan.Parse(Convert.ToString(ValueTable[ValueName]));
				}
				catch
				{
				}
			}
			return Variable;
		}
		// parse Dictionary collection
		public static int ReadValue(this Dictionary<string,string> ValueTable, string ValueName, int Variable)
		{
			// The test is on the key, not the value, so a key mapped to null still reaches
			// Convert, and Convert.ToInt32 turns a null string into 0 rather than the default.
			if (ValueTable.ContainsKey(ValueName))
			{
				try
				{
					return Convert.ToInt32(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		public static string ReadValue(this Dictionary<string,string> ValueTable, string ValueName, string Variable)
		{
			if (ValueTable.ContainsKey(ValueName))
			{
				try
				{
					return Convert.ToString(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		/// <summary>
		/// A key mapped to null gives false here, because Convert.ToBoolean returns false for a
		/// null string without throwing.
		/// </summary>
		public static bool ReadValue(this Dictionary<string,string> ValueTable, string ValueName, bool Variable)
		{
			if (ValueTable.ContainsKey(ValueName))
			{
				try
				{
					return Convert.ToBoolean(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		/// <summary>
		/// A key mapped to null gives DateTime.MinValue rather than the default.
		/// </summary>
		public static DateTime ReadValue(this Dictionary<string,string> ValueTable, string ValueName, DateTime Variable)
		{
			if (ValueTable.ContainsKey(ValueName))
			{
				try
				{
					return Convert.ToDateTime(ValueTable[ValueName]);
				}
				catch
				{
				}
			}
			return Variable;
		}
		/// <summary>
		/// A null value makes TimeSpan.Parse throw, so only this Dictionary overload returns the
		/// default for a key mapped to null.
		/// </summary>
		public static TimeSpan ReadValue(this Dictionary<string,string> ValueTable, string ValueName, TimeSpan Variable)
		{
			if (ValueTable.ContainsKey(ValueName))
			{
				try
				{
					return TimeSpan.Parse(Convert.ToString(ValueTable[ValueName]));
				}
				catch
				{
				}
			}
			return Variable;
		}
	}
}
