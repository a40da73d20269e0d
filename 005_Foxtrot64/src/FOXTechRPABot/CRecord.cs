namespace FOXTechRPABot
{
	using System;
	using System.Collections.Generic;
	using FoxCentral.Integration.Models;

	/// <summary>
	/// One data set record as the bot works on it: each field's value and type by field name,
	/// with the fields the bot adds (PROCESSED, BOT_ERRORMSG).
	/// </summary>
	public class CRecord : IDisposable
	{
		public const string mstrPROCESSED = "PROCESSED";
		public const string mstrBOT_ERRORMSG = "BOT_ERRORMSG";

		public Dictionary<string, object> FieldValueDictionary { get; } = new Dictionary<string, object>();

		public Dictionary<string, CRecordDataType> FieldTypeDictionary { get; } = new Dictionary<string, CRecordDataType>();

		/// <summary>
		/// A record holds data set fields; an empty one (no data row) is not a record to report on.
		/// </summary>
		public bool IsValid => FieldValueDictionary.Count > 0;

		public void SetProcessedField(bool blnProcessed) => SetField(mstrPROCESSED, blnProcessed, CRecordDataType.Boolean);

		public void SetBotErrorMsgField(string strErrorMsg) => SetField(mstrBOT_ERRORMSG, strErrorMsg, CRecordDataType.String);

		private void SetField(string strKey, object objValue, CRecordDataType venmType)
		{
			FieldValueDictionary[strKey] = objValue;
			FieldTypeDictionary[strKey] = venmType;
		}

		public void Dispose()
		{
			FieldValueDictionary.Clear();
			FieldTypeDictionary.Clear();
		}
	}
}
