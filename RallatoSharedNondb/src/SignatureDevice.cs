/*
 * Reads and writes machine-wide registry settings that choose a signature-capture device, and
 * loads a device implementation from an assembly. Each subkey under the device list is one device:
 * its key name is the device id, with "Desc" and "DLL" values. GetRegisteredDevices and
 * GetSigningDeviceDllPath read that list, while the chosen id is kept in a separate key. A DLL
 * path found this way can then be passed to CreateDeviceInstance. Every member is static, and the
 * private constructor stops outside code from creating instances.
 */
using System;
using Microsoft.Win32;
using System.Collections;

using MELSADEX.MELSADEXTo3rdParty.Interfaces.Signature;

using BRIVINO.Interfaces;

namespace Rallato.Shared.Nondb
{
	public class SignatureDevice
	{
		public class DeviceInfo
		{
			string m_Desc;
			string m_DeviceId;
			string m_DriverPath;

			public DeviceInfo(string Description, string DeviceId, string DriverPath)
			{
				m_Desc = Description;
				m_DeviceId = DeviceId;
				m_DriverPath = DriverPath;
			}
			public string Description
			{
				get
				{
					return m_Desc;
				}
				set
				{
					m_Desc = value;
				}
			}
			public string DeviceId
			{
				get
				{
					return m_DeviceId;
				}
				set
				{
					m_DeviceId = value;
				}
			}
			public string DriverPath
			{
				get
				{
					return m_DriverPath;
				}
				set
				{
					m_DriverPath = value;
				}
			}
		}

		private SignatureDevice()
		{
		}

		/// <summary>
		/// Has the shape of a TypeFilter delegate and matches when both objects give the same
		/// string, which for a Type is its full name.
		/// </summary>
		internal static bool MyInterfaceFilter(Type typeObj,Object criteriaObj)
		{
			if (typeObj.ToString() == criteriaObj.ToString())
				return true;
			else
				return false;
		}
		private const string SELECTEDEVICE = @"SOFTWARE\Pelnero Dental Systems, Inc.\Pelnero\Signature\Device";
		private const string DEVICELOCATION = @"SOFTWARE\MELSADEX\Signature\Devices";
		private const string DEFAULTDEVICEID = "DEFAULT";
		public static string GetCurrentSigningDeviceId()
		{
			// The key is opened read-only, so a caller without write access to the machine hive can
			// still read it. A missing key or value yields "DEFAULT".
			RegistryKey registryKey = Registry.LocalMachine.OpenSubKey(SELECTEDEVICE, false);

			if(registryKey != null)
				return (string) registryKey.GetValue("SelectedDeviceId", DEFAULTDEVICEID);
			else
				return DEFAULTDEVICEID;
		}

		/// <summary>
		/// Opens the key writable and creates it if absent, which needs write access to the local
		/// machine hive.
		/// </summary>
		public static void SetCurrentSigningDevice(string DeviceId)
		{
			RegistryKey registryKey = Registry.LocalMachine.OpenSubKey(SELECTEDEVICE , true);

			if(registryKey == null)
				registryKey = Registry.LocalMachine.CreateSubKey(SELECTEDEVICE);

			if(registryKey != null)
				registryKey.SetValue("SelectedDeviceId", DeviceId);
		}

		/// <summary>
		/// Returns an empty string when the device list or the id's subkey is missing, but returns
		/// null if the subkey has no "DLL" value.
		/// </summary>
		public static string GetSigningDeviceDllPath(string DeviceID)
		{
			RegistryKey Key = Registry.LocalMachine.OpenSubKey(DEVICELOCATION , false);
			if (Key != null)
			{
				//if key for device id exists return it
				RegistryKey DevKey = Key.OpenSubKey(DeviceID);
				if (DevKey != null)
				{
					return (string) DevKey.GetValue("DLL");	
				}
			}
			return string.Empty;
		}
		/// <summary>
		/// A subkey without "Desc" or "DLL" still yields an entry, with null in that field.
		/// </summary>
		public static DeviceInfo[] GetRegisteredDevices()
		{
			RegistryKey Key;
			string[] SubKeys;
			ArrayList BuildArray = new ArrayList();

			Key = Registry.LocalMachine.OpenSubKey(DEVICELOCATION , false);
			if (Key != null)
			{
				SubKeys = Key.GetSubKeyNames();

				for(int s = 0 ; s < SubKeys.Length; s++)
				{
					RegistryKey DevKey = Key.OpenSubKey(SubKeys[s]);
					if (DevKey !=null)
					{
						BuildArray.Add(new DeviceInfo((string) DevKey.GetValue("Desc"), SubKeys[s], (string) DevKey.GetValue("DLL")));
						DevKey.Close();
					}
				}
				Key.Close();

				// The caller gets null rather than an empty array when the list key is missing or
				// has no subkeys.
				if (BuildArray.Count > 0)
					return (DeviceInfo[]) BuildArray.ToArray(typeof(DeviceInfo));
			}
			return null;
		}

		/// <summary>
		/// The interface's full name is the type to find in the assembly, and a null result is
		/// printed to the console and returned unchanged.
		/// </summary>
		public static IESignatureDevice CreateDeviceInstance(string assemblyFileName)
		{
			IESignatureDevice signDevice = (IESignatureDevice)InstanceCreator.CreateObjectInstance(typeof(IESignatureDevice).ToString(), assemblyFileName);

			if (signDevice == null)
				System.Console.WriteLine("Error creating instance of IESignatureDevice.");

			return signDevice;
		}
	}
}
