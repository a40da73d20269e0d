namespace FOXTimer
{
	/// <summary>
	/// The bot parts' timer: Foxtrot64's performance-counter timer with the elapsed-time read the
	/// bot parts call.
	/// </summary>
	public class CHighPerformanceTimer : Foxtrot64.CHighPerformanceTimer
	{
		/// <summary>
		/// Milliseconds since StartTimer. blnRestartTimer starts the next interval from now. On a
		/// failure strError gets the message and 0 is returned.
		/// </summary>
		public double GetElapsedMillisecs(bool blnRestartTimer, ref string strError)
		{
			double dblElapsed = 0;
			try
			{
				dblElapsed = CalculateElapsedTime();
				if (blnRestartTimer)
				{
					StartTimer();
				}
			}
			catch (System.Exception ex)
			{
				strError = ex.Message;
			}
			return dblElapsed;
		}
	}
}
