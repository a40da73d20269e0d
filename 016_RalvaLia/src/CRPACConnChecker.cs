/*
 * Raises the SetRPACConnection event every 3 seconds from a System.Timers.Timer. StartThread
 * stores the diagnostics object and starts a short-lived background thread. That thread's worker,
 * ThreadWorker_SetRPACConnection, only creates, configures and enables the timer before returning.
 * Each tick then runs ThreadWorker_SetRPACConnection_Inner on a thread-pool thread, which traces
 * and raises the event. Dispose disposes the timer first, then calls StopThread, which waits for
 * the worker thread and aborts it if needed. Each method catches its own exceptions and reports
 * them only through the optional CDiag trace.
 */
using System;
using FOXEnum;
using System.Threading;
using System.Reflection;
using System.Timers;
using FOXDiag;
using RPAPipe;

namespace RalvaLia
{
    /// <summary>
    /// Subscribers to SetRPACConnection should be attached before the first tick. A tick with no
    /// subscriber throws inside the inner handler, where the exception is caught and traced.
    /// </summary>
    public class CRPACConnChecker : IDisposable
    {
        /// <summary>
        /// The thread that only sets up tmrMain. It normally ends right after enabling the timer,
        /// so StopThread usually finds it stopped.
        /// </summary>
        private Thread mobjThread = null;
        /// <summary>
        /// Trace sink stored by StartThread and cleared by Dispose; all tracing is skipped while it
        /// is null or tracing is off.
        /// </summary>
        private CDiag mobjDiag = null;
        /// <summary>
        /// A second diagnostics object held for callers through BotRPACDiag.
        /// </summary>
        private CDiag mobjBotRPACDiag = null;
        /// <summary>
        /// Created on the worker thread and disposed by Dispose. The timer, not the worker thread,
        /// keeps the periodic event going.
        /// </summary>
        private System.Timers.Timer tmrMain;
        private bool mblnDisposedValue = false;
        private string mstrPipeClientResponse = string.Empty;
        /// <summary>
        /// Stored by the session constructor.
        /// </summary>
        private string mstrSessionID = string.Empty;
        /// <summary>
        /// A field initialiser runs on the constructing thread. This field therefore holds that
        /// thread's managed ID, not the ID of the worker or of a timer tick.
        /// </summary>
        private int mintThreadID = Thread.CurrentThread.ManagedThreadId;
        public delegate void SetRPACConectionDelegate();
        /// <summary>
        /// Raised with no arguments every 3000 ms while the timer is enabled, on a thread-pool
        /// thread.
        /// </summary>
        public event SetRPACConectionDelegate SetRPACConnection;

        public CDiag BotRPACDiag
        {
            get { return mobjBotRPACDiag; }
            set { mobjBotRPACDiag = value; }
        }
        /// <summary>
        /// StartThread overwrites this with its argument.
        /// </summary>
        public CDiag Diag
        {
            get { return mobjDiag; }
            set { mobjDiag = value; }
        }

        public CRPACConnChecker()
        {

        }

        public CRPACConnChecker(string strSessionID)
        {
            try
            {
                mstrSessionID = strSessionID;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, genmTraceLineColor.modFOX_Error, true, false);
                    }
                }
            }
        }

        #region IDisposable Support
        // This code added by Visual Basic to correctly implement the disposable pattern.
        protected virtual void Dispose(bool blnDisposing)
        {
            // Captured once per call, so all traces from this call carry the same thread ID.
            int tmpTID = Thread.CurrentThread.ManagedThreadId;

            try
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black,
                            tmpTID);
                    }
                }

                // Only the first call runs cleanup; the flag below is set either way.
                if (!(this.mblnDisposedValue))
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn == true)
                        {
                            mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black,
                                tmpTID);

                            if (blnDisposing)
                            {
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(),
                                    "blnDisposing = True -> Explicitly called programmatically", 0, 0
                                    , false,
                                    genmTraceLineColor.modFOX_Black,
                                    true, false, tmpTID);
                            }
                            else
                            {
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(),
                                    "blnDisposing = False -> Called by Garbage Collection via Finalize() method",
                                    0, 0,
                                    false, genmTraceLineColor.modFOX_Black,
                                    true, false, tmpTID);
                            }
                        }
                    }

                    // The timer is disposed before the thread is stopped, so periodic ticks are
                    // halted before the rest of the teardown.
                    if (tmrMain != null)
                    {
                        tmrMain.Dispose();
                        tmrMain = null;
                    }

                    if (mobjThread != null)
                    {
                        // Stop background thread
                        StopThread();
                    }
                    mobjThread = null;
                    // Cleared last so the earlier steps can still trace. The finally block then
                    // finds it null and writes no exit trace.
                    mobjDiag = null;
                }

                this.mblnDisposedValue = true;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, genmTraceLineColor.modFOX_Error, true, false, tmpTID);
                    }
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black,
                            tmpTID);
                    }
                }
            }
        }

        // This code added by Visual Basic to correctly implement the disposable pattern.
        public void Dispose()
        {
            try
            {
                // Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
                Dispose(true);
                // Prevents the finalizer from running Dispose(false) later on an already disposed
                // object.
                GC.SuppressFinalize(this);
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, genmTraceLineColor.modFOX_Error, true, false);
                    }
                }
            }
        }
        #endregion

        #region IDisposable Support

        /// <summary>
        /// Runs only when Dispose was not called, and goes through the same guarded cleanup.
        /// </summary>
        ~CRPACConnChecker()
        {
            try
            {
                // Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
                Dispose(false);
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, genmTraceLineColor.modFOX_Error, true, false);
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Unlike the listener's StartThread, objDiag is stored before the enter trace, so the
        /// enter and exit traces go to the same sink.
        /// </summary>
        public void StartThread(CDiag objDiag)
        {
            int tmpTID = Thread.CurrentThread.ManagedThreadId;

            try
            {
                mobjDiag = objDiag;

                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black, tmpTID);
                    }
                }

                mobjThread = new System.Threading.Thread(ThreadWorker_SetRPACConnection);
                // A background thread does not keep the process alive once the foreground threads
                // end.
                mobjThread.IsBackground = true;
                // The apartment state must be set before Start; setting it afterwards makes the
                // runtime throw.
                mobjThread.SetApartmentState(System.Threading.ApartmentState.STA);
                mobjThread.Start();
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, genmTraceLineColor.modFOX_Error, true, false);
                    }
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                       mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black, tmpTID);
                    }
                }
            }
        }

        /// <summary>
        /// Returns immediately if the thread is null, unstarted, aborted or stopped. Otherwise it
        /// polls for up to 3000 ms, aborts, and polls up to 50 ms more, about 3050 ms in the worst
        /// case.
        /// </summary>
        public void StopThread()
        {
            int tmpTID = Thread.CurrentThread.ManagedThreadId;
            FOXTimer.CHighPerformanceTimer objMyTimer = null;
            double dblInterval = 0;
            string strError = "";

            try
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black, tmpTID);
                    }
                }

                if (mobjThread == null)
                {
                    return;
                }
                else if ((mobjThread != null) && (mobjThread.ThreadState == System.Threading.ThreadState.Unstarted | mobjThread.ThreadState == System.Threading.ThreadState.Aborted | mobjThread.ThreadState == System.Threading.ThreadState.Stopped))
                {
                    return;
                }

                // Wait for the thread to close on its own before forcibly aborting it
                dblInterval = 3000;   //Wait 3 seconds
                objMyTimer = new FOXTimer.CHighPerformanceTimer();
                objMyTimer.StartTimer();

                // Spins without sleeping, re-reading ThreadState on each pass until the thread
                // ends or the window expires.
                while (mobjThread.ThreadState != System.Threading.ThreadState.Stopped & mobjThread.ThreadState != System.Threading.ThreadState.Aborted)
                {
                    if (objMyTimer.GetElapsedMillisecs(false, ref strError) > dblInterval)
                    {
                        break;
                    }
                }

                // True only when the 3000 ms window ran out with the thread still alive.
                if (mobjThread.ThreadState != System.Threading.ThreadState.Stopped & mobjThread.ThreadState != System.Threading.ThreadState.Aborted)
                {
                    // It failed to gracefull shutdown, so forcibly close it by aborting it
                    mobjThread.Abort();

                    //Give it 50 mS to close after aborting it
                    dblInterval = 50;
                    // Restarts the timer so the 50 ms window counts from zero.
                    objMyTimer.StartTimer();

                    while (mobjThread.ThreadState != System.Threading.ThreadState.Stopped & mobjThread.ThreadState != System.Threading.ThreadState.Aborted)
                    {
                        if (objMyTimer.GetElapsedMillisecs(false, ref strError) > dblInterval)
                        {
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, genmTraceLineColor.modFOX_Error, true, false);
                    }
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black, tmpTID);
                    }
                }

                objMyTimer = null;
            }
        }

        /// <summary>
        /// Entry point of the worker thread. It returns right after enabling the timer, so this
        /// thread lives only for the setup.
        /// </summary>
        private void ThreadWorker_SetRPACConnection()
        {
            int tmpTID = Thread.CurrentThread.ManagedThreadId;
            try
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black,
                            tmpTID);
                    }
                }

                tmrMain = new System.Timers.Timer();

                // 3 second interval
                tmrMain.Interval = 3000;

                // Each Elapsed tick calls the inner handler. The first tick comes 3000 ms after
                // enabling, not immediately.
                tmrMain.Elapsed += new System.Timers.ElapsedEventHandler(ThreadWorker_SetRPACConnection_Inner);

                // With AutoReset true the timer fires repeatedly, at about 3, 6 and 9 seconds
                // after enabling, until it is disposed.
                tmrMain.AutoReset = true;
                tmrMain.Enabled = true;

            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, genmTraceLineColor.modFOX_Error, true, false);
                    }
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black,
                            tmpTID);
                    }
                }
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread for each tick. If a subscriber takes longer than 3000 ms,
        /// ticks can overlap and run this method concurrently.
        /// </summary>
        private void ThreadWorker_SetRPACConnection_Inner(object source, ElapsedEventArgs e)
        {
            int tmpTID = Thread.CurrentThread.ManagedThreadId;

            try
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black,
                            tmpTID);
                    }
                }


                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Raising event SetRPACConnection", 0, 0, false,
                            genmTraceLineColor.modFOX_Black,
                            true, false, tmpTID);
                    }
                }

                // Invoked without a null check. With no subscriber the exception is caught below
                // and traced, and later ticks still fire because the timer stays enabled.
                SetRPACConnection();
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, genmTraceLineColor.modFOX_Error, true, false);
                    }
                }
            }
            finally
            {
                // This exit trace is written on the tick's thread, so tmpTID differs from the
                // thread that created the timer.
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black,
                            tmpTID);
                    }
                }
            }
        }
    }
}
