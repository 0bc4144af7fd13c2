/*
 * Reads and writes settings in a fixed INI file through the Win32 ANSI profile-string functions.
 * Create makes the file with one empty section if it is missing. GetParameter and SetParameter
 * access keys in that section, and SaveErrorReport writes keys to a separate error-report section
 * of the same file. The two parameter structs each hold a key and a default, and they go to the
 * file on every property access, so nothing is cached. The Backup and IgnoreDelete flags decide
 * whether the uninstaller deletes the file.
 */
using System;
using System.IO;
using System.Text;
using System.Runtime.InteropServices;
using Microsoft.Win32;

public static class IniFile
{
    /// <summary>
    /// Section name used by every parameter read and write.
    /// </summary>
    private const String INI_KEY_CODE			= "fsmdc";
	private const String INI_KEY_CODE_ERROR_REPORT = "errorreport";
	private const String WIN32_API_DLL			= "kernel32.dll";

	[DllImport(WIN32_API_DLL, EntryPoint = "GetPrivateProfileStringA")]
	private static extern int GetPrivateProfileString(String lpAppName, String lpKeyName, String lpDefault, StringBuilder lpReturnedString, int nSize, String lpFileName);

	[DllImport(WIN32_API_DLL, EntryPoint = "WritePrivateProfileStringA")]
	private static extern int WritePrivateProfileString(String lpAppName, String lpKeyName, String lpString, String lpFileName);

	public static String ELNOZO_DIRECTORY
	{
		get { return @"C:\Elnozo\31Series"; }
	}
	public static String INI_FILE_NAME
	{
		get { return ELNOZO_DIRECTORY + @"\DataConnection\fsmdc.ini"; }
	}

    static String PATH
    {
        get { return ELNOZO_DIRECTORY; }
    }

	public static void Create()
	{
		if (File.Exists(INI_FILE_NAME) == false)
		{		// INIファイルが存在しない場合
			// A null key would tell WritePrivateProfileString to delete the section, so the file
			// is written with the empty section directly.
			File.WriteAllText(INI_FILE_NAME, "[" + INI_KEY_CODE + "]\r\n");
		}
	}

	private static String GetParameter(String keyName, String defaults)
	{
		// Values longer than the 1024-character buffer are truncated by GetPrivateProfileString,
		// and its returned length is ignored.
		StringBuilder work = new StringBuilder(1024);
		GetPrivateProfileString(INI_KEY_CODE, keyName, defaults, work, work.Capacity, INI_FILE_NAME);

		// Trailing whitespace is dropped, so a stored value of "True " still matches in
		// StBoolParameter.
		return work.ToString().TrimEnd();
	}

	private static void SetParameter(String keyName, String param)
	{
		WritePrivateProfileString(INI_KEY_CODE, keyName, param, INI_FILE_NAME);
	}

	public static void SaveErrorReport(String keyName, String param)
	{
		WritePrivateProfileString(INI_KEY_CODE_ERROR_REPORT, keyName, param, INI_FILE_NAME);
	}


	public struct StStringParameter
	{

		String keyName_;
		String defaultValue_;

		public String value
		{
			get { return IniFile.GetParameter(keyName_, defaultValue_); }
			// A null string passed to WritePrivateProfileString deletes the key, so null
			// assignments are ignored to keep the key.
			set { if (value != null) IniFile.SetParameter(keyName_, value); }
		}

		public StStringParameter(String keyName, String defaultValue)
		{
			this.keyName_ = keyName;
			this.defaultValue_ = defaultValue;
		}
	}

	public struct StBoolParameter
	{

		String keyName_;
		bool defaultValue_;

		private String boolString(bool value)
		{
			return value ? "True" : "False";
		}

		public bool value
		{
			// Equals is case-sensitive, so "true" or "1" reads as false. A missing key returns the
			// default's "True" or "False" text.
			get { return IniFile.GetParameter(keyName_, boolString(defaultValue_)).Equals(boolString(true)); }
			set { IniFile.SetParameter(keyName_, boolString(value)); }
		}

		public StBoolParameter(String keyName, bool defaultValue)
		{
			this.keyName_ = keyName;
			this.defaultValue_ = defaultValue;
		}
	}

	/// <summary>
	/// Static instances shared by InstallClass.Uninstall, which reads both and resets Backup.
	/// </summary>
	public static StBoolParameter backup_ = new StBoolParameter("Backup", false);
	public static StBoolParameter IgnoreDelete_ = new StBoolParameter("IgnoreDelete", false);
}
