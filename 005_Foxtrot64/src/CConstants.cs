/*
 * Holds named constants that other code refers to by name. These are a pipe name and buffer size,
 * a set of function-name strings, and groups of field-name strings for module information, process
 * information and process-running queries. It also holds two Win32 process access-right flags and
 * three product names. Nothing here runs or holds state.
 */
namespace Foxtrot64
{
	/// <summary>
	/// Every member is const, so C# compiles each value into the code that uses it. Changing a
	/// value means rebuilding those callers too, or they keep the old text.
	/// </summary>
	class CConstants
	{
		public const string gstrIPC_PIPENAME = "Foxtrot64";
		/// <summary>
		/// This has the same text as the pipe name, but it is a separate constant, so either can
		/// change without the other.
		/// </summary>
		public const string gstrFOXTROT64_APP_TITLE = "Foxtrot64";
		public const int gstrPIPE_BUFFER_SIZE = 4096;
		public const string gstrIPC_FUNCTNAME_GET_EXE_INFO_FROM_HWND = "GetExeInfoFromHwnd";
		public const string gstrIPC_FUNCTNAME_START_MSG_HOOK = "StartMsgHook";
		public const string gstrIPC_FUNCTNAME_FILE_EXISTS = "FileExists";
		public const string gstrIPC_FUNCTNAME_IS_APP_RUNNING = "IsAppRunning";
		public const string gstrIPC_FUNCTNAME_IS_APP_RUNNING_BY_NAME = "IsAppRunningByName";
		public const string gstrIPC_FUNCTNAME_IS_PROCESS_RUNNING = "IsProcessRunning";
		public const string gstrIPC_FUNCTNAME_REFRESH_EMULATORS = "RefreshEmulators";
		public const string gstrIPC_FUNCTNAME_GETMODULEINFO = "GetModuleInfo";
		/// <summary>
		/// The string value carries a "_64" suffix that the constant's name does not show. Go by
		/// the value when matching it.
		/// </summary>
		public const string gstrIPC_FUNCTNAME_CREATEPROCESS = "CreateProcess_64";
		public const string gstrIPC_FUNCTNAME_IS_UNLOCKER_INSTALLED = "IsUnlockerInstalled";

		public const string gstrIPC_RETURN_PROCESS_NOT_FOUND = "ProcessNotFound";
		public const string gstrAPPLICATIONFRAMEHOSTEXE = "ApplicationFrameHost.exe";
		public const string gstrISUWPAPP = "$UWPAPPLICATION";

		/// <summary>
		/// These are the standard Win32 process access-right bits. OR-ing the two gives 0x0410,
		/// which asks for both query-information and memory-read access.
		/// </summary>
		public const uint PROCESS_QUERY_INFORMATION = 0x0400;
		public const uint PROCESS_VM_READ = 0x0010;
		public const string gstrCHROME_EXE_FILENAME = "chrome.exe";

		public const string gstrPROCESS_ID_64BIT = "ProcessID_64Bit";
		public const string gstrMODULEINFO_MODULENAME = "ModuleName";
		public const string gstrMODULEINFO_EXEFILENAME = "ExeFileName";
		public const string gstrMODULEINFO_FILEDESCRIPTION = "FileDescription";
		public const string gstrMODULEINFO_FILEVERSION = "FileVersion";
		/// <summary>
		/// The text "Error_No" and "Error_Des" is repeated in the module-info, process-info and
		/// process-running groups. All three groups resolve to the same two strings.
		/// </summary>
		public const string gstrMODULEINFO_RETURNERROR_NO = "Error_No";
		public const string gstrMODULEINFO_RETURNERROR_DES = "Error_Des";
		public const string gstrPROCESS_NAME_64BIT = "ProcessName_64Bit";
		public const string gstrPROCESS_COMMAND_64BIT = "ProcessCommand";
		public const string gstrPROCESSINFO_PROCESS = "Process";
		public const string gstrPROCESSINFO_THREAD = "Thread";
		public const string gstrPROCESSINFO_PROCESSID = "ProcessId";
		public const string gstrPROCESSINFO_THREADID = "ThreadId";
		public const string gstrPROCESSINFO_RETURNERROR_NO = "Error_No";
		public const string gstrPROCESSINFO_RETURNERROR_DES = "Error_Des";
		/// <summary>
		/// This holds the same text as gstrMODULEINFO_EXEFILENAME, "ExeFileName".
		/// </summary>
		public const string gstrISPROCESSRUNNING_FILENAME_64BIT = "ExeFileName";
		public const string gstrISPROCESSRUNNING_IGNOREBACKGROUNDPROC_64BIT = "IgnoreBackgroundProc";
		public const string gstrISPROCESSRUNNING_SEARCHTYPE = "SearchType";
		public const string gstrISPROCESSRUNNING_CUSTOMNAME = "CustomName";
		public const string gstrISPROCESSRUNNING_RETURNERROR_NO = "Error_No";
		public const string gstrISPROCESSRUNNING_RETURNERROR_DES = "Error_Des";
		public const string gstrISPROCESSRUNNING_APPHWND = "ApphWnd";

		/// <summary>
		/// These are three product-name variants. They are plain display strings with no link to
		/// the constants above.
		/// </summary>
		public const string gstrPRODUCT_NAME_FOXTROT_UNLOCKER = "Foxtrot Unlocker";
		public const string gstrPRODUCT_NAME_CYTEMEX_RPA_UNLOCKER = "Cytemex RPA Unlocker";
		public const string gstrPRODUCT_NAME_CYTEMEX_FOXTROT_RPA_UNLOCKER = "Cytemex Foxtrot RPA Unlocker";

	}
}
