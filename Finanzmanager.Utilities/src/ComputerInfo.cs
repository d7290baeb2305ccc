/*
 * Derives a machine identifier and the OS version from WMI. GetUniqueId concatenates lower-cased
 * processor, base-board, memory and disk properties, strips whitespace, and when ten or fewer
 * characters remain switches to machine name, processor count and a memory figure; the result is
 * encoded as character codes. All WMI queries go through GetValuesViaWMI, which reads only the
 * first matching instance and turns any exception into an empty string.
 */
using System;
using System.Collections.Generic;
using System.Management;
using System.Text.RegularExpressions;

namespace Finanzmanager.Utilities
{
	public class ComputerInfo
	{
		/// <summary>
		/// Return a hardware identifier
		/// </summary>
		/// <returns></returns>
		public static string GetUniqueId()
		{
			string identifier = string.Empty;

			identifier += GetValuesViaWMI("Win32_Processor", new List<string> { "Name", "ProcessorId" });
			identifier += GetValuesViaWMI("Win32_BaseBoard", new List<string> { "Name", "SerialNumber" }, "Tag=\"Base Board\"");
			identifier += GetValuesViaWMI("Win32_PhysicalMemory", new List<string> { "Name", "SerialNumber" });
			identifier += GetValuesViaWMI("Win32_DiskDrive", new List<string> { "Name", "SerialNumber" });

			identifier = Regex.Replace(identifier, @"\s", "");

			if (string.IsNullOrEmpty(identifier) || identifier.Length <= 10)
			{
				identifier = GetFallbackInfos();
				identifier = Regex.Replace(identifier, @"\s", "");
			}
			return GetCustomHashCode(identifier);
		}

		/// <summary>
		/// Return system information
		/// </summary>
		/// <returns></returns>
		public static Version GetOsVersion()
		{
			string value = GetValuesViaWMI("Win32_OperatingSystem", new List<string> { "Version" });
			if (string.IsNullOrEmpty(value)) return null;

			Version version = null;
			// An empty WMI value or one that does not parse as Version yields null.
			if (Version.TryParse(value, out version) == false) return null;

			return version;
		}

		/// <summary>
		/// Return a WMI value
		/// </summary>
		/// <param name="ManagementObject">Management Object</param>
		/// <param name="Name">Property name</param>
		/// <returns></returns>
		private static string GetWMIValue(ManagementObject ManagementObject, string Name)
		{
			try
			{
				if (ManagementObject == null || string.IsNullOrEmpty(Name))
				{
					return string.Empty;
				}

				foreach (PropertyData PropertyData in ManagementObject.Properties)
				{
					// Property names match exactly and case-sensitively; a missing property or a
					// null value gives an empty string.
					if (PropertyData != null && PropertyData.Name != null && PropertyData.Name.Equals(Name))
					{
						if (PropertyData.Value == null)
						{
							return string.Empty;
						}
						return PropertyData.Value.ToString();
					}
				}
				return string.Empty;
			}
			catch (Exception)
			{
				return string.Empty;
			}
		}

		/// <summary>
		/// Return WMI values
		/// </summary>
		/// <param name="WMIClass">WMI class</param>
		/// <param name="Properties">Properties to retrieve</param>
		/// <param name="WMIPath">Wmi Path eg. Tag="Base Board"</param>
		/// <returns></returns>
		private static string GetValuesViaWMI(string WMIClass, List<string> Properties, string WMIPath = "")
		{
			try
			{
				string values = string.Empty;

				// Get Value
				ManagementClass ManagementClass = new ManagementClass(WMIClass);
				foreach (ManagementObject ManagementObject in ManagementClass.GetInstances())
				{
					// WMIPath is a substring test on the instance's relative path; only the first
					// matching instance contributes, even when several disks or memory modules
					// exist.
					if (string.IsNullOrEmpty(WMIPath) || ManagementObject.Path.RelativePath.Contains(WMIPath))
					{
						foreach (string Property in Properties)
						{
							// Values are appended without separators, in the order of Properties.
							values += GetWMIValue(ManagementObject, Property);
						}
						break;
					}
				}
				return values.ToLower();
			}
			catch (Exception)
			{
				return string.Empty;
			}
		}

		/// <summary>
		/// Return a hash code according to own logic 
		/// </summary>
		/// <param name="Value"></param>
		/// <returns></returns>
		private static string GetCustomHashCode(string Value)
		{
			string Result = string.Empty;

			if (Value != null)
			{
				string EncodedValue = string.Format("{0}", Value);

				for (int i = 0; i < EncodedValue.Length; i++)
				{
					char UnicodeCharacter = EncodedValue[i];
					// Each character's decimal code is prepended, so codes appear in reverse
					// character order, e.g. "ab" becomes "9897".
					Result = string.Format("{0}{1}", (int)UnicodeCharacter, Result);
				}
			}

			return Result;
		}

		/// <summary>
		/// Return some system information
		/// </summary>
		/// <returns></returns>
		private static string GetFallbackInfos()
		{
			string FallbackInfos = string.Empty;

			try
			{
				FallbackInfos = Environment.MachineName;
				FallbackInfos += Environment.ProcessorCount.ToString();
				FallbackInfos += GetTotalPhysicalMemory().ToString();
			}
			catch (Exception Exception)
			{
				// Wraps any failure in a plain Exception carrying only the original message, with
				// no inner exception.
				throw new Exception(string.Format("Error in function 'GetFallbackInfos'. {0}", Exception.Message));
			}

			return FallbackInfos;
		}

		private static long GetTotalPhysicalMemory()
		{
			long physicalMemory = 0;

			return physicalMemory;
		}
	}
}
