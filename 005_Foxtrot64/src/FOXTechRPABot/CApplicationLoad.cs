namespace FOXTechRPABot
{
	using System;
	using System.Diagnostics;

	/// <summary>
	/// What the bot-side programs learn about the session they start in.
	/// </summary>
	public class CApplicationLoad : IDisposable
	{
		public void Dispose()
		{
		}

		/// <summary>
		/// The login of the user whose session this program runs in, for the session id the
		/// program was given (each session runs its own starter). strAppKey is left as it is: no
		/// application key is kept for a session here. False when no user name can be had.
		/// </summary>
		public bool GetSessionUserName(int intSessionID, ref string strLogin, ref string strAppKey)
		{
			try
			{
				strLogin = Environment.UserName;
				return !string.IsNullOrEmpty(strLogin);
			}
			catch (Exception ex)
			{
				Debug.Print("GetSessionUserName -> Error: [" + ex.ToString() + "]");
				return false;
			}
		}
	}
}
