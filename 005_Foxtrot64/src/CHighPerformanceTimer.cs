/*
 * Measures elapsed milliseconds from the Stopwatch timestamp and pauses the caller while pumping
 * Windows Forms messages. The constructor reads the counter's resolution and decides whether Pause
 * uses a counter loop or falls back to a time-of-day loop in whole seconds. StartTimer records the
 * start tick, and CalculateElapsedTime calls StopTimer every time and measures from that start, so
 * StartTimer must run first. Every method swallows its exceptions.
 */
namespace Foxtrot64
{
	using System;
	using System.Runtime.InteropServices;

	public class CHighPerformanceTimer
	{
		/// <summary>
		/// This is the number of seconds in a day (24 × 3600). Pause_Seconds subtracts it from the
		/// end time when the clock passes midnight.
		/// </summary>
		public static int mintTOTAL_DAILY_SECS = 86400;

		private bool mblnUseHighPerfTimer;
		private long mlngFrequency;
		private long mlngStartTime;
		private long mlngStopTime;

		// The performance counter is read through Stopwatch, which has it on Windows and Mono alike.
		private static bool QueryPerformanceCounter(out long lpPerformanceCount) { lpPerformanceCount = System.Diagnostics.Stopwatch.GetTimestamp(); return true; }
		/// <summary>
		/// Returns false when Stopwatch lacks high resolution, which sends the constructor to the
		/// fallback path. The frequency is still stored, but unscaled.
		/// </summary>
		private static bool QueryPerformanceFrequency(out long lpFrequency) { lpFrequency = System.Diagnostics.Stopwatch.Frequency; return System.Diagnostics.Stopwatch.IsHighResolution; }

		public CHighPerformanceTimer()
		{
			if (QueryPerformanceFrequency(out mlngFrequency) == false)
			{
				mblnUseHighPerfTimer = false;
			}
			else
			{
				mblnUseHighPerfTimer = true;
				// Multiplying by 10000 here is cancelled by the × 10000 in CalculateElapsedTime.
				mlngFrequency = mlngFrequency * 10000;
			}
		}
		public double CalculateElapsedTime()
		{
			double Calculate_ElapsedTime = 0;
			try
			{
				StopTimer();
				// The cast makes this floating-point division. Example: a 10,000,000 Hz counter is
				// stored as 1e11, and 5,000,000 ticks give 5e6 / 1e11 × 10000 = 0.5 s. The next
				// line turns that into 500 ms.
				Calculate_ElapsedTime = (double)(mlngStopTime - mlngStartTime) / mlngFrequency * 10000;
				Calculate_ElapsedTime = Calculate_ElapsedTime * 1000;
				return Calculate_ElapsedTime;
			}
			catch (Exception)
			{
				return Calculate_ElapsedTime;
			}
		}
		public void Pause(int intMilliseconds, int intSleep_Milliseconds)
		{
			double dblElapsed = 0;
			try
			{
				// Clamping stops one sleep from being longer than the whole pause.
				if (intSleep_Milliseconds > intMilliseconds)
				{ intSleep_Milliseconds = intMilliseconds; }

				if (mblnUseHighPerfTimer == false)
				{
					int intSeconds = 0;
					// Integer division truncates, so 1500 ms becomes 1 s. Anything under 1000 ms
					// becomes 0, and Pause_Seconds returns at once for that.
					intSeconds = intMilliseconds / 1000;

					Pause_Seconds(intSeconds, intSleep_Milliseconds); return;
				}
				StartTimer();

				while (dblElapsed < intMilliseconds)
				{
					// Elapsed time is read before the sleep, so the pause can overrun by up to one
					// sleep interval. For example, Pause(100, 30) reads 90, sleeps to about 120,
					// then reads 120 and sleeps again to about 150 before it exits.
					dblElapsed = CalculateElapsedTime();
					if (intSleep_Milliseconds > 0) { System.Threading.Thread.Sleep(intSleep_Milliseconds); }
					System.Windows.Forms.Application.DoEvents();
				}
			}
			catch (Exception)
			{
			}
		}
		public void Pause_Seconds(float sngSeconds, int intSleep_Milliseconds)
		{
			double dblStart_Time = 0;
			double dblEnd_Time = 0;
			try
			{
				if (sngSeconds <= 0) { return; }
				dblStart_Time = DateTime.Now.TimeOfDay.TotalSeconds;
				dblEnd_Time = dblStart_Time + sngSeconds;

				while (DateTime.Now.TimeOfDay.TotalSeconds < dblEnd_Time)
				{
					// A time of day lower than the start means midnight has passed, so on that
					// pass the end time is moved back by one day.
					if (DateTime.Now.TimeOfDay.TotalSeconds < dblStart_Time)
					{
						dblEnd_Time = dblEnd_Time - mintTOTAL_DAILY_SECS;
					}
					if (intSleep_Milliseconds > 0) { System.Threading.Thread.Sleep(intSleep_Milliseconds); }
					System.Windows.Forms.Application.DoEvents();
				}
			}
			catch (Exception)
			{
			}
		}
		public void StartTimer()
		{
			try
			{
				// CalculateElapsedTime measures from this tick and never resets it, so repeated
				// calls all count from the same start.
				QueryPerformanceCounter(out mlngStartTime);
			}
			catch (Exception)
			{
			}
		}
		public void StopTimer()
		{
			try
			{
				QueryPerformanceCounter(out mlngStopTime);
			}
			catch (Exception)
			{
			}
		}
	}
}
