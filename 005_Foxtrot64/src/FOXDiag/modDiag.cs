namespace FOXDiag
{
	using System.Diagnostics;
	using System.Reflection;

	public static class modDiag
	{
		/// <summary>
		/// Prints an error with the module and method it came from to the debug output.
		/// </summary>
		public static void MyPrintErr(MethodBase objMethodBase, long lngErrNumber, string strErrDescription)
		{
			Debug.Print("Module = " + (objMethodBase == null ? "" : objMethodBase.Module.Name) + " Method = " + (objMethodBase == null ? "" : objMethodBase.Name) + " -> Error " + lngErrNumber.ToString() + ": [" + strErrDescription + "]");
		}
	}
}
