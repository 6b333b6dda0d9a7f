using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Text;
using System.IO;

namespace Rallato.Shared.Nondb
{
	/// <summary>
	/// Static helpers over INI files, the registry and Rallato32.DLL; every path that is cached is
	/// cached for the life of the process.
	/// </summary>
	public class RegFuncs: MarshalByRefObject
	{
	  private const string k_Rallato32DLLName = "Rallato32.DLL";

		#region API DECLARE FUNCTIONS

		[DllImport("kernel32", EntryPoint = "WritePrivateProfileString", SetLastError = true)] 
		private static extern int WritePrivateProfileString(string pSection,string pKey,string pValue,string pFile); 
		[DllImport("kernel32", EntryPoint = "WritePrivateProfileStruct", SetLastError = true)] 
		private static extern int WritePrivateProfileStruct(string pSection,string pKey,string pValue,int pValueLen,string pFile); 
		[DllImport("kernel32", EntryPoint = "GetPrivateProfileString", SetLastError = true)] 
		private static extern int GetPrivateProfileString(string pSection,string pKey,string pDefault,byte[] prReturn,int pBufferLen,string pFile); 
		[DllImport("kernel32", EntryPoint = "GetPrivateProfileStruct", SetLastError = true)] 
		private static extern int GetPrivateProfileStruct(string pSection,string pKey,byte[] prReturn,int pBufferLen,string pFile); 
	  [DllImport(k_Rallato32DLLName, CharSet=CharSet.Ansi, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
	  private static extern Int32 RALLATO_InTutorMode();
	  [DllImport(k_Rallato32DLLName, CharSet=CharSet.Ansi, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
	  private static extern Int32 RALLATO_GetCurrentDbCommonPath(StringBuilder PathBuff, int iPathBuffSize);
		[DllImport(k_Rallato32DLLName, CharSet=CharSet.Ansi, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
		private static extern UInt32 RALLATO_GetPrivateInfString(string Section, string KeyName, string lpDefault, StringBuilder lpReturnedString, UInt32 nSize);
		[DllImport(k_Rallato32DLLName, CharSet=CharSet.Ansi, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
		private static extern UInt32 RALLATO_GetPrivateInfInt(string lpSection,	string lpKeyName, int iDefault);
		[DllImport(k_Rallato32DLLName, CharSet=CharSet.Ansi, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
		private static extern int RALLATO_WritePrivateInfString(string lpSection, string lpKeyName, string lpString);
	  [DllImport(k_Rallato32DLLName, CharSet=CharSet.Ansi, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
	  private static extern Int32 RALLATO_GetDocPath(StringBuilder PathBuff, int iPathBuffSize);
	  [DllImport(k_Rallato32DLLName, CharSet=CharSet.Ansi, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
	  private static extern Int32 RALLATO_GetExportPath(StringBuilder PathBuff, int iPathBuffSize);
	  [DllImport(k_Rallato32DLLName, CharSet=CharSet.Ansi, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
	  private static extern Int32 RALLATO_GetPatientPicturePath(StringBuilder PathBuff, int iPathBuffSize);
		[DllImport(k_Rallato32DLLName, CharSet = CharSet.Ansi, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
		private static extern Int32 RALLATO_GetDxWebUpdatePath(StringBuilder PathBuff, int iPathBuffSize);
	  [DllImport(k_Rallato32DLLName, CharSet=CharSet.Ansi, CallingConvention=System.Runtime.InteropServices.CallingConvention.StdCall)]
		private static extern Int32 RALLATO_GetEClaimsPath(StringBuilder PathBuff, int iPathBuffSize );
		#endregion

		/// <summary>
		/// Holds the message of the last caught registry exception; each registry helper resets it
		/// to null on entry.
		/// </summary>
		private static string strLastError;

		/***************************
		* Functions to access Ini File
		*
		*/		
		public static string GetIniString(string pSection , string pKey , string pDefault , string IniFilename)
		{
			string returned_value = pDefault;
			// Values longer than 299 characters are truncated, because the API writes at most 300
			// bytes including the terminator.
			byte[] buffer = new byte[300]; 
			// The return value is the number of characters copied, not counting the terminator, so
			// only that prefix of the buffer is decoded.
			int i = GetPrivateProfileString(pSection, pKey, pDefault, buffer, 300,IniFilename); 
			// Decoded as Windows-1252 because the ANSI API returns single-byte characters.
			string text = System.Text.Encoding.GetEncoding(1252).GetString(buffer, 0, i);
      char[] rTrimChar = new char[1] {'\x000'}; // Workaround for unicode NULL char not being trimmed
			returned_value = text.TrimEnd(rTrimChar); 
			return returned_value;
		}

		public static int WriteIniString(string pSection , string pKey , string pValue , string IniFilename)
		{
			return (WritePrivateProfileString(pSection , pKey , pValue , IniFilename));
		}
		
		// external Rallato32.DLL functions

		public static string GetInfString(string pSection, string pKey, string pDefault)
		{			
			// The DLL receives a size of 255, so longer values are cut off; GetInfStringSize
			// allows a larger buffer.
			StringBuilder returned_value = new StringBuilder(255);
			RALLATO_GetPrivateInfString(pSection, pKey, pDefault, returned_value, 255);
			return returned_value.ToString();
		}

		/// <summary>
		/// This overload is the new GetInfString function that allows the developer to specify
		/// the minimum size of the buffer used.  This is because we discovered that
		/// patient notes could overflow its buffer if it was over 255 bytes.  This was 
		/// causing stability issues with Pelnero.
		/// </summary>
		/// <param name="pSection"></param>
		/// <param name="pKey"></param>
		/// <param name="pDefault"></param>
		/// <param name="size"></param>
		/// <returns></returns>
		public static string GetInfStringSize(string pSection, string pKey, string pDefault, UInt32 size)
		{
			// At the very least we want a buffer size of 255.
			if (size < 255)
				size = 255;
			// The StringBuilder capacity and the size passed to the DLL stay equal, so the native
			// side is never told it has more room than was allocated.
			StringBuilder returned_value = new StringBuilder((int)size);
			RALLATO_GetPrivateInfString(pSection, pKey, pDefault, returned_value, size);
			return returned_value.ToString();
		}

		public static int WriteInfString(string pSection, string pKey, string pValue)
		{
			return RALLATO_WritePrivateInfString(pSection, pKey, pValue);
		}

		public static int ReadInfInt(string pSection, string pKey, int defaultValue)
		{	
			return (int)RALLATO_GetPrivateInfInt(pSection, pKey, defaultValue);
		}
		
		/// <summary>
		/// Any exception from the write, including a null value, is logged and the method returns
		/// 0.
		/// </summary>
		public static int WriteInfValue(string pSection, string pKey, Object value)
		{
			int returnValue = 0;
		  try
		  {
			returnValue = WriteInfString(pSection,pKey, value.ToString());
		  }
		  catch (Exception ex)
		  {
			  System.Console.WriteLine("Error parsing WriteInfInt in WriteInfInt() : " + ex.Message);
		  }
		  return returnValue;
		}
		
		#region Registry Access Functions
		/// <summary>
		/// Gets registry data.
		/// </summary>
		/// <param name="HiveKey">CURRENT_USER or LOCAL_MACHINE</param>
		/// <param name="strSection">key path</param>
		/// <param name="strValue">item name</param>
		/// <returns>data for item or null if item does not exist</returns>
		private static Object GetRegistryObject(Microsoft.Win32.RegistryKey HiveKey, string strSection, string strValue)
		{
			Object objReturnValue = null;
			Microsoft.Win32.RegistryKey rRegKey = null;

			strLastError = null;

			try
			{
				// The section is appended to the fixed vendor key path under the given hive.
				rRegKey = HiveKey.OpenSubKey(PELNERO_SUBKEYPATH + strSection);
				if (rRegKey != null)
				{
					objReturnValue = rRegKey.GetValue(strValue);
					if (objReturnValue != null)
					{
						rRegKey.Close();
						return objReturnValue;
					}
					rRegKey.Close();
				}
			}
			catch(Exception exc)
			{
				strLastError = exc.Message;
				return null;
			}

			return null;
		}
		/// <summary>
		/// This function returns the registry object that contains the string value
		/// values for that registry key.
		/// </summary>
		/// <param name="strSection">This identifier is not the full path for that
		/// key.  This class automatically adds the "SOFTWARE\Pelnero Dental Systems, Inc.\Pelnero"
		/// value to the front of the key.  So if you only provide "General" then the accessor 
		/// class will generate a path for the "General" key that looks like such:
		/// "SOFTWARE\Pelnero Dental Systems, Inc.\Pelnero\General".</param>
		/// <returns>An string array containing the valid key names for the given REGISTRY KEY
		/// PATH.</returns>
		public static string[] GetSubKeyNames(string strSection)
		{
			Microsoft.Win32.RegistryKey rRegKey = null;

			strLastError = null;

			try
			{
				// HKEY_CURRENT_USER wins; HKEY_LOCAL_MACHINE is consulted only if the user key is
				// absent.
				rRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(PELNERO_SUBKEYPATH + strSection);
				if (rRegKey != null)
					return rRegKey.GetSubKeyNames();

				rRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(PELNERO_SUBKEYPATH + strSection);
				if (rRegKey != null)
					return rRegKey.GetSubKeyNames();

			}
			catch(Exception exc)
			{
				strLastError = exc.Message;
				return null;
			}

			return null;
		}

		public static void DeleteSubKeyTree(string strSection, string subKey)
		{
			strLastError = null;

			try
			{
				// Opened writable, and only under HKEY_CURRENT_USER. DeleteSubKeyTree removes the
				// subkey with its children; any exception is caught into strLastError.
				using (Microsoft.Win32.RegistryKey rRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(PELNERO_SUBKEYPATH + strSection, true))
				{
					if (rRegKey != null)
						rRegKey.DeleteSubKeyTree(subKey);
				}
			}
			catch(Exception exc)
			{
				strLastError = exc.Message;
			}
		}

		/// <summary>
		/// This function deletes a specific object that is found in a specific registry key
		/// </summary>
		/// <param name="strSection">The sub key path. This is not the full path of the key.
		///  For example "General", not "SOFTWARE\Pelnero Dental Systems, Inc.\Pelnero\General"
		/// </param>
		/// <param name="subKey">The specific object to delete</param>		
		public static void DeleteRegistryObject(string strSection, string subKey)
		{
			strLastError = null;

			try
			{
				// Only the HKEY_CURRENT_USER value is removed; a missing value throws and is
				// recorded in strLastError.
				using (Microsoft.Win32.RegistryKey rRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(PELNERO_SUBKEYPATH + strSection, true))
				{
					if (rRegKey != null)
						rRegKey.DeleteValue(subKey);
				}
			}
			catch(Exception exc)
			{
				strLastError = exc.Message;
			}
		}

		/// <summary>
		/// Gets Registry string data for PATIENT EDUCATION under CURRENT_USER
		/// </summary>
		/// <param name="strSection">The sub key path. This is not the full path of the key.
		///  For example "Document Path", not "Pelnero\Data\Document Path"
		/// </param>
		/// <param name="strValue">The specific object to look for in the given sub key
		/// path</param>		
		/// <param name="strDefault">The default return value if the object is not found</param>
		/// <returns>A string containing the StringValue in the supplied registry key
		/// section</returns>
		public static string GetPatEdSettingsString(string strSection, string strValue, string strDefault)
		{
			Object objReturnValue = null;

			objReturnValue = GetPatEdRegistryObject(Microsoft.Win32.Registry.CurrentUser, strSection,  strValue);
		
			if (objReturnValue != null)
				return objReturnValue.ToString();
	
			return strDefault;
		}

		/// <summary>
		/// Gets registry data from Patient-Education reg key.
		/// </summary>
		/// <param name="HiveKey">CURRENT_USER or LOCAL_MACHINE</param>
		/// <param name="strSection">key path</param>
		/// <param name="strValue">item name</param>
		/// <returns>data for item or null if item does not exist</returns>
		private static Object GetPatEdRegistryObject(Microsoft.Win32.RegistryKey HiveKey, string strSection, string strValue)
		{
			Object objReturnValue = null;
			Microsoft.Win32.RegistryKey rRegKey = null;

			strLastError = null;


			try
			{
				// Same lookup as GetRegistryObject but rooted at the patient education key path.
				rRegKey = HiveKey.OpenSubKey(PATIENTEDUCATION_SUBKEYPATH + strSection);
				if (rRegKey != null)
				{
					objReturnValue = rRegKey.GetValue(strValue);
					if (objReturnValue != null)
					{
						rRegKey.Close();
						return objReturnValue;
					}
					rRegKey.Close();
				}

			}
			catch(Exception exc)
			{
				strLastError = exc.Message;
				return null;
			}

			return null;

		}

		/// <summary>
		/// Creates a new Registry Key and puts the given object into the Key/value pair.
		/// </summary>
		/// <param name="hiveKey">The HKEY enumerated type, what registry top level we are writing to</param>
		/// <param name="section">The subkey of the top level hive key to create the value dictionary</param>
		/// <param name="valueKey">The object key</param>
		/// <param name="valueItem">The object to be stored in the key/value pair</param>
		/// <returns>True if the item is successfully set</returns>
		private static Boolean SetRegistryObject(Microsoft.Win32.RegistryKey hiveKey, string section, 
			string valueKey, Object valueItem)
		{
			bool returnSuccess = true;
			strLastError = null;

			try
			{
				Microsoft.Win32.RegistryKey subKey = null;

				// Create the new key path if it does not already exist
				subKey = hiveKey.CreateSubKey(PELNERO_SUBKEYPATH + section);
				if (subKey != null)
				{
					// Put the object into the subkey
					subKey.SetValue(valueKey, valueItem);
				}
			}
			catch(Exception exc)
			{
				strLastError = exc.Message;
				returnSuccess = false;
			}

			return returnSuccess;
		}

		#endregion
		/************************************
		* Functions that call DLL in Pelnero
		*
		*/
		#region Functions like RALLATO_GetExportsPath
		public static string GetPelneroExePath()
		{
			string strAppPath = "";
			strAppPath = GetAppSettingsString("General","ExePath", @"C:\Pelnero\");

			// Ensures a trailing backslash so callers can append file names directly, for example
			// "C:\Pelnero" becomes "C:\Pelnero\".
			if (strAppPath.Length > 0)
			{
				if (strAppPath[strAppPath.Length-1] != '\\') strAppPath += "\\";
			}

			return strAppPath ;
		}

		public static string GetDatabasePath()
		{
			// The first result is cached for the process lifetime, so later database switches are
			// not seen here.
			if (strDatabasePath == null)
			{
				StringBuilder tempbuff = new StringBuilder(255);
				RALLATO_GetCurrentDbCommonPath(tempbuff, 255);
				strDatabasePath = tempbuff.ToString();
			}
			return strDatabasePath ;

		}
		static string strDatabasePath = null;

		public static string GetServerDatabasePath()
		{
			if (strServerDatabasePath == null)
			{
				strServerDatabasePath = GetAppSettingsString("General", "ServerDataPath", @"C:\Pelnero\Data\");
			}
			return strServerDatabasePath;
		}
		static string strServerDatabasePath = null;

		public static string GetServerMachine()
		{
			if (strServerMachine == null)
			{
				strServerMachine = GetAppSettingsString("General", "ServerMachineName", "localhost");
			}
			return strServerMachine;
		}
		static string strServerMachine = null;

		public static bool InTutorMode()
		{
	    if (RALLATO_InTutorMode() == 0)
        return false;
      else
        return true;
		}

		public static string GetDocPath()
		{
			if (strDocPath == null)
			{
				StringBuilder tempbuff = new StringBuilder(255);
				RALLATO_GetDocPath(tempbuff, 255);
				strDocPath = tempbuff.ToString();
			}
			return strDocPath ;
		}
		static string strDocPath = null;

		/// <summary>
		/// Not cached; each call asks the DLL again.
		/// </summary>
		public static string GetExportsPath()
		{
			StringBuilder tempbuff = new StringBuilder(255);
			RALLATO_GetExportPath(tempbuff, 255);
			return tempbuff.ToString() ;
		}

		public static string GetPatientPicturePath()
		{
			if (_patientPicturePath == null)
			{
				StringBuilder tempbuff = new StringBuilder(255);
				RALLATO_GetPatientPicturePath(tempbuff, 255);
				_patientPicturePath = tempbuff.ToString();

				// Creates the picture folder and its Thumbnails subfolder on first use.
				if (!Directory.Exists(_patientPicturePath))
				{
					Directory.CreateDirectory(_patientPicturePath);
				}

				// The path field is already set at this point, so the nested GetPatientPicturePath
				// call returns it instead of recursing again.
				if (!Directory.Exists(GetPatientPictureThumbPath()))
				{
					Directory.CreateDirectory(GetPatientPictureThumbPath());
				}
			}
			return _patientPicturePath;
		}

		public static string GetPatientPictureThumbPath()
		{
			// Assumes the picture path ends in a backslash; the result is used as a folder prefix.
			return GetPatientPicturePath()+@"Thumbnails\";
		}

		static string _patientPicturePath = null;

		public static string GetDxWebUpdatePath()
		{
			StringBuilder tempbuff = new StringBuilder(255);
			RALLATO_GetDxWebUpdatePath(tempbuff, 255);
			return tempbuff.ToString();
		}

		public static string GetEClaimsPath()
		{
			StringBuilder tempbuff = new StringBuilder(255);
			RALLATO_GetEClaimsPath(tempbuff, 255);
			return tempbuff.ToString();
		}

		/************************************
		 * High-level functions
		 *
		 */
		static string PELNERO_SUBKEYPATH 
			= @"Software\Pelnero Dental Systems, Inc.\Pelnero\";

		static string PATIENTEDUCATION_SUBKEYPATH 
			= @"Software\Pelnero Dental Systems, Inc.\PELNERO Patient Education\";

		/// <summary>
		/// Returns the registry value for the given key and subsection out. First looks in
		/// HKEY_CURRENT_USER, then HKEY_LOCAL_MACHINE, then returns pelnero.ini value.
		/// </summary>
		public static string GetAppSettingsString(string strSection, string strValue, string strDefault)
		{
			// Lookup order is HKEY_CURRENT_USER, then HKEY_LOCAL_MACHINE, then PELNERO.INI, and
			// the first value found wins.
			Object objReturnValue = null;

			// try to read first from Registry first
			objReturnValue = GetRegistryObject(Microsoft.Win32.Registry.CurrentUser, strSection, strValue);
			
			if (objReturnValue != null)
				return objReturnValue.ToString();

			objReturnValue = GetRegistryObject(Microsoft.Win32.Registry.LocalMachine, strSection, strValue);
			if (objReturnValue != null)
				return objReturnValue.ToString();

			// registry failed, check inifile
			return GetIniString(strSection, strValue, strDefault, "PELNERO.INI");
		}

		/// <summary>
		/// Returns the registry value for the given key and subsection out. First looks in
		/// HKEY_CURRENT_USER, then HKEY_LOCAL_MACHINE, then returns pelnero.ini value.
		/// </summary>
		public static uint GetAppSettingsInt(string strSection, string strValue, uint iDefault)
		{
			Object objReturnValue = null;

			// try to read first from Registry first
			objReturnValue = GetRegistryObject(Microsoft.Win32.Registry.CurrentUser, strSection, strValue);
			// UInt32.Parse throws on non-numeric or negative text; no exception is caught here and
			// it propagates to the caller.
			if (objReturnValue != null)
				return System.UInt32.Parse(objReturnValue.ToString());

			objReturnValue = GetRegistryObject(Microsoft.Win32.Registry.LocalMachine, strSection, strValue);
			if (objReturnValue != null)
				return System.UInt32.Parse(objReturnValue.ToString());

			// registry failed, check inifile
			return System.UInt32.Parse(GetIniString(strSection, strValue, iDefault.ToString(), "PELNERO.INI"));

		}

		/// <summary>
		/// Gets a bool out of pelnero.ini or registry values.
		/// </summary>
		/// <param name="strSection">the group of the inifile or registrykey</param>
		/// <param name="strValue">the name of the value to read</param>
		/// <param name="iDefault">the initial default value</param>
		/// <returns>the bool read or the default value, whichever</returns>
		///
		public static bool GetAppSettingsBool(string strSection, string strValue, bool iDefault)
		{
            try
            {
                Object objReturnValue = null;

                // try to read first from Registry first
                objReturnValue = GetRegistryObject(Microsoft.Win32.Registry.CurrentUser, strSection, strValue);
                if (objReturnValue != null)
                {
                    // A DWORD registry value is treated as nonzero means true; a string value must
                    // parse as "True" or "False".
                    if (objReturnValue is System.Int32)
                        return (0 != (System.Int32)objReturnValue);
                    else
                        return (System.Boolean.Parse(objReturnValue.ToString()));
                }

                objReturnValue = GetRegistryObject(Microsoft.Win32.Registry.LocalMachine, strSection, strValue);
                if (objReturnValue != null)
                {
                    if (objReturnValue is System.Int32)
                        return (0 != (System.Int32)objReturnValue);
                    else
                        return (System.Boolean.Parse(objReturnValue.ToString()));
                }

                // convert bool default to its string equivilant
                string strDefault = iDefault ? "1" : "0";

                // registry failed, check inifile
                objReturnValue = GetIniString(strSection, strValue, strDefault, "PELNERO.INI");
                
                // In the INI file only the exact text "1" means true; any other text, including
                // "true", means false.
                if ( (objReturnValue != null) && (objReturnValue is System.String) )
                {
                    if ( (string)objReturnValue == "1" )
                        return true;
                    else
                        return false;
                }
            }
            catch (Exception ex)
            {
                // Any parse or registry failure falls back to iDefault.
                System.Console.WriteLine("Catching expection in GetAppSettingsBool() returning default value : " 
                    + ex.Message);
            }
            // return default if any of the above fail
            return iDefault;
		}

		/// <summary>
		/// Writes a new value to represent the "pelnero.ini" in the HKEY_CURRENT_USER registry.
		/// </summary>
		/// <param name="section">The Key section to write to</param>
		/// <param name="valueKey">The object key to add to the registry</param>
		/// <param name="valueItem">The object to add into the key/value pair.</param>
		public static void WriteAppSettings(string section, string valueKey, Object valueItem)
		{
			WriteAppSettings(section, valueKey, valueItem, false);
		}

		/// <summary>
		/// Writes a new value to represent the "pelnero.ini" for the registry.
		/// </summary>
		/// <param name="section">The Key section to write to</param>
		/// <param name="valueKey">The object key to add to the registry</param>
		/// <param name="valueItem">The object to add into the key/value pair.</param>
		/// <param name="useLocalMachine">True if we should use the HKEY_LOCAL_MACHINE registry, false
		/// if we should use the HKEY_CURRENT_USER registry.</param>
		public static void WriteAppSettings(string section, string valueKey, 
			Object valueItem, bool useLocalMachine)
		{
			// Set the registry key based on the bool value
			if (useLocalMachine)
			{
				// Writing under HKEY_LOCAL_MACHINE can fail without rights; the failure only sets
				// strLastError and is not reported to the caller.
				SetRegistryObject(Microsoft.Win32.Registry.LocalMachine, section, valueKey, valueItem);
			}
			else
			{
				SetRegistryObject(Microsoft.Win32.Registry.CurrentUser, section, valueKey, valueItem);	
			}
		}
		#endregion
	}
}
