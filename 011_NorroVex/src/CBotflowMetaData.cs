/*
 * Holds twelve integer counts, each exposed as a public read-write property, and round-trips them
 * through .NET custom serialization. GetObjectData writes every count under a fixed string key,
 * and the serialization constructor walks whatever entries the stream holds, copying back only
 * those whose names match the same keys. Both methods therefore depend on the shared key constants
 * staying unchanged. Two ordinary constructors build an instance either all at zero or from twelve
 * explicit values, and a standard dispose pattern with a finalizer tracks a disposed flag.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;
using System.Diagnostics;
using System.Reflection;
using System.Threading;
using Newtonsoft.Json;
using FoxCentral.Integration.Models;

namespace NorroVex
{
	#region CBotflowMetaData
	/// <summary>
	/// Because the class implements ISerializable, the formatter calls GetObjectData and the
	/// (SerializationInfo, StreamingContext) constructor instead of copying fields itself, so both
	/// members must stay in place and agree on their keys.
	/// </summary>
	[Serializable]
	public class CBotflowMetaData : ISerializable, IDisposable
	{
		#region Serialization Constants
		/// <summary>
		/// These key strings are written into the stream; changing the text of any of them means
		/// data saved under the old name is no longer matched on read, and that property silently
		/// stays 0 rather than raising an error.
		/// </summary>
		const string mstrKEY_Actions = "KEY_mintActions";
		const string mstrKEY_EmulatorConnections = "KEY_mintEmulatorConnectioins";
		const string mstrKEY_EmailAccounts = "KEY_mintEmailAccounts";
		const string mstrKEY_ExcelConnections = "KEY_mintExcelConnections";
		const string mstrKEY_FTPConnections = "KEY_mintFTPConnections";
		const string mstrKEY_LookupLists = "KEY_mintLookupLists";
		const string mstrKEY_NWCConnections = "KEY_mintNWCConnections";
		const string mstrKEY_PDFConnections = "KEY_mintPDFConnectioins";
		const string mstrKEY_SlackConnections = "KEY_mintSlackConnections";
		const string mstrKEY_SQLConnections = "KEY_mintSQLConnections";
		const string mstrKEY_Variables = "KEY_mintVariables";
		const string mstrKEY_TASKS = "KEY_mintTasks";
		#endregion //Serialization Constants
		#region Member Variables
		int mintActions;
		int mintEmulatorConnections;
		int mintEmailAccounts;
		int mintExcelConnections;
		int mintFTPConnections;
		int mintLookupLists;
		int mintNWCConnections;
		int mintPDFConnections;
		int mintSlackConnections;
		int mintSQLConnections;
		int mintVariables;
		int mintTasks;
		#endregion //Member Variables
		public int Actions { get { return mintActions; } set { mintActions = value; } }
		public int EmailAccounts { get { return mintEmailAccounts; } set { mintEmailAccounts = value; } }
		public int EmulatorConnections { get { return mintEmulatorConnections; } set { mintEmulatorConnections = value; } }
		public int ExcelConnections { get { return mintExcelConnections; } set { mintExcelConnections = value; } }
		public int FTPConnections { get { return mintFTPConnections; } set { mintFTPConnections = value; } }
		public int LookupLists { get { return mintLookupLists; } set { mintLookupLists = value; } }
		public int NWCConnections { get { return mintNWCConnections; } set { mintNWCConnections = value; } }
		public int PDFConnections { get { return mintPDFConnections; } set { mintPDFConnections = value; } }
		public int SlackConnections { get { return mintSlackConnections; } set { mintSlackConnections = value; } }
		public int SQLConnections { get { return mintSQLConnections; } set { mintSQLConnections = value; } }
		public int Variables { get { return mintVariables; } set { mintVariables = value; } }
		public int Tasks { get { return mintTasks; } set { mintTasks = value; } }

		#region Serialization Methods
		/// <summary>
		/// Adds one entry per count, twelve in all; passing the value's GetType() records each
		/// entry as Int32.
		/// </summary>
		public void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			// The guard comes before any AddValue call, so a null info fails before anything is
			// written.
			if (info == null) { throw new ArgumentNullException("info"); }
			info.AddValue(mstrKEY_Actions, Actions, Actions.GetType());
			info.AddValue(mstrKEY_EmulatorConnections, EmulatorConnections, EmulatorConnections.GetType());
			info.AddValue(mstrKEY_EmailAccounts, EmailAccounts, EmailAccounts.GetType());
			info.AddValue(mstrKEY_ExcelConnections, ExcelConnections, ExcelConnections.GetType());
			info.AddValue(mstrKEY_FTPConnections, FTPConnections, FTPConnections.GetType());
			info.AddValue(mstrKEY_LookupLists, LookupLists, LookupLists.GetType());
			info.AddValue(mstrKEY_NWCConnections, NWCConnections, NWCConnections.GetType());
			info.AddValue(mstrKEY_PDFConnections, PDFConnections, PDFConnections.GetType());
			info.AddValue(mstrKEY_SlackConnections, SlackConnections, SlackConnections.GetType());
			info.AddValue(mstrKEY_SQLConnections, SQLConnections, SQLConnections.GetType());
			info.AddValue(mstrKEY_Variables, Variables, Variables.GetType());
			info.AddValue(mstrKEY_TASKS, Tasks, Tasks.GetType());
		}

		/// <summary>
		/// Entries are matched by name while enumerating, so a key absent from the stream leaves
		/// its field at the default 0 and an unrecognised name is skipped; for example, a stream
		/// holding only KEY_mintActions = 5 yields Actions 5 and every other count 0.
		/// </summary>
		public CBotflowMetaData(SerializationInfo info, StreamingContext context)
		{
			if (info == null) { throw new ArgumentNullException("info"); }
			SerializationInfoEnumerator enumerator = info.GetEnumerator();
			while (enumerator.MoveNext())
			{
				// A switch on strings is possible here only because every key is a compile-time
				// const.
				switch (enumerator.Name)
				{
					case mstrKEY_Actions:
						// The value is fetched again by key through GetInt32 rather than taken
						// from enumerator.Value, so it passes through the formatter's converter to
						// an int.
						Actions = info.GetInt32(mstrKEY_Actions);
						break;
					case mstrKEY_EmulatorConnections:
						EmulatorConnections = info.GetInt32(mstrKEY_EmulatorConnections);
						break;
					case mstrKEY_EmailAccounts:
						EmailAccounts = info.GetInt32(mstrKEY_EmailAccounts);
						break;
					case mstrKEY_ExcelConnections:
						ExcelConnections = info.GetInt32(mstrKEY_ExcelConnections);
						break;
					case mstrKEY_FTPConnections:
						FTPConnections = info.GetInt32(mstrKEY_FTPConnections);
						break;
					case mstrKEY_LookupLists:
						LookupLists = info.GetInt32(mstrKEY_LookupLists);
						break;
					case mstrKEY_NWCConnections:
						NWCConnections = info.GetInt32(mstrKEY_NWCConnections);
						break;
					case mstrKEY_PDFConnections:
						PDFConnections = info.GetInt32(mstrKEY_PDFConnections);
						break;
					case mstrKEY_SlackConnections:
						SlackConnections = info.GetInt32(mstrKEY_SlackConnections);
						break;
					case mstrKEY_SQLConnections:
						SQLConnections = info.GetInt32(mstrKEY_SQLConnections);
						break;
					case mstrKEY_Variables:
						Variables = info.GetInt32(mstrKEY_Variables);
						break;
					case mstrKEY_TASKS:
						Tasks = info.GetInt32(mstrKEY_TASKS);
						break;
				}
			}
		}
		#endregion //Serialization Methods

		#region Constructors and Destructors
		//Default Constructor
		public CBotflowMetaData()
		{
			try
			{
				// Sets every count to zero, giving the same starting state as a stream that
				// carries no entries.
				mintActions = 0;
				mintEmulatorConnections = 0;
				mintEmailAccounts = 0;
				mintExcelConnections = 0;
				mintFTPConnections = 0;
				mintLookupLists = 0;
				mintNWCConnections = 0;
				mintPDFConnections = 0;
				mintSlackConnections = 0;
				mintSQLConnections = 0;
				mintVariables = 0;
				mintTasks = 0;
			}
			catch (Exception exc)
			{
				// Debug.Print is only compiled in when DEBUG is defined, so in a release build a
				// caught exception here leaves no trace.
				Debug.Print(MethodInfo.GetCurrentMethod().ToString() + " -> Error: [" + exc.ToString() + "]");
			}
		}  //End of Default Constructor

		/// <summary>
		/// Arguments are stored exactly as given, in the same order as the fields, with no range
		/// check, so negative counts are accepted.
		/// </summary>
		public CBotflowMetaData(int intActions, int intEmulatorConnections, int intEmailAccounts, int intExcelConnections, int intFTPConnections, int intLookupLists, int intNWCConnections, int intPDFConnections, int intSlackConnections, int intSQLConnections, int intVariables, int intTasks)
		{
			try
			{
				mintActions = intActions;
				mintEmulatorConnections = intEmulatorConnections;
				mintEmailAccounts = intEmailAccounts;
				mintExcelConnections = intExcelConnections;
				mintFTPConnections = intFTPConnections;
				mintLookupLists = intLookupLists;
				mintNWCConnections = intNWCConnections;
				mintPDFConnections = intPDFConnections;
				mintSlackConnections = intSlackConnections;
				mintSQLConnections = intSQLConnections;
				mintVariables = intVariables;
				mintTasks = intTasks;
			}
			catch (Exception exc)
			{
				Debug.Print(MethodInfo.GetCurrentMethod().ToString() + " -> Error: [" + exc.ToString() + "]");
			}
		}
		#endregion //Constructors and Destructors

		#region Dispose Methods
		/// <summary>
		/// Starts false and is set by the first Dispose call; nothing clears it again.
		/// </summary>
		bool mblnDisposedValue;

		// IDisposable
		protected virtual void Dispose(bool blnDisposing)
		{
			int intThreadID = Thread.CurrentThread.ManagedThreadId;
			try
			{
				// The flag check makes repeated Dispose calls skip any release work after the
				// first.
				if (!mblnDisposedValue)
				{
					if (blnDisposing)
					{
					}
				}

				// Set on every path that reaches it, whether the call came from Dispose() or from
				// the finalizer.
				mblnDisposedValue = true;
			}
			catch (Exception exc)
			{
				Debug.Print(MethodInfo.GetCurrentMethod().ToString() + " -> Error: [" + exc.ToString() + "]");
			}
		}

		public void Dispose()
		{
			try
			{
				// Runs the managed-disposal path first; SuppressFinalize then stops the finalizer
				// from calling Dispose(false) on the same object later.
				Dispose(true);
				GC.SuppressFinalize(this);
			}
			catch (Exception exc)
			{
				Debug.Print(MethodInfo.GetCurrentMethod().ToString() + " -> Error: [" + exc.ToString() + "]");
			}
		}

		/// <summary>
		/// Runs only when Dispose() was never called, and passes false so the managed-disposal
		/// branch is not entered during finalization.
		/// </summary>
		~CBotflowMetaData()
		{
			try
			{
				Dispose(false);
			}
			catch (Exception exc)
			{
				Debug.Print(MethodInfo.GetCurrentMethod().ToString() + " -> Error: [" + exc.ToString() + "]");
			}
		}
		#endregion //Dispose Methods
	}
	#endregion //CBotflowMetaData
}
