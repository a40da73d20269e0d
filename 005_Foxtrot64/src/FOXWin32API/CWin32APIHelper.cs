namespace FOXWin32API
{
	/// <summary>
	/// Helper for the Windows API calls of the bot-side parts. The starter makes one while it looks
	/// for a running bot and calls none of its members.
	/// </summary>
	public class CWin32APIHelper
	{
	}
}
