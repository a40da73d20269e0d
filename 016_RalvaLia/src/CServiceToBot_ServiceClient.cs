/*
 * Sends one text message to a named-pipe listener from a background STA worker thread and offers a
 * bounded way to wait for that worker to end. StartThread stores the message and the diagnostics
 * object in fields, then starts ThreadWorker_SendMessageToBot, which builds a CPipeClient and
 * calls Send with a pipe name built from a listener prefix and the session ID. StopThread and
 * Dispose act on the same thread field: they poll its state up to a time limit and abort it if it
 * is still alive. The usual order is construct, StartThread, then StopThread or Dispose; every
 * step reports errors only through trace output and never rethrows.
 */
#region NameSpaces

using System;
using System.Threading;

using System.Reflection;

using RPAPipe;
using FOXDiag;
using FOXTimer;
using FOXTechRPABot;
using FoxCentral.Integration;

using FoxCentral.Integration.Models;



#endregion NameSpaces


namespace RalvaLia
{
    /// <summary>
    /// Implements IDisposable with a finalizer as well, so an instance that is never disposed still
    /// stops its worker thread when the garbage collector finalizes it.
    /// </summary>
    public class CServiceToBot_ServiceClient : IDisposable
    {
        #region Members

        private string mstrPipeClientResponse = string.Empty;
        /// <summary>
        /// Appended to the listener prefix to form the pipe name, but only for instances made with
        /// the two-argument constructor.
        /// </summary>
        private string mstrSessionID = string.Empty;

        // for Pipe Client
        private CPipeClient mobjPipeClient;

        /// <summary>
        /// The worker started by StartThread; StopThread and Dispose act only on the thread held
        /// here, i.e. the one from the most recent StartThread call.
        /// </summary>
        private Thread mobjThread;

        private CDiag mobjDiag;
        /// <summary>
        /// Can be set before StartThread, but StartThread replaces it with its own argument; the
        /// worker thread reads the same field for its traces.
        /// </summary>
        public CDiag Diag
        {
            get { return mobjDiag; }
            set { mobjDiag = value; }
        }
        /// <summary>
        /// Written by StartThread before the thread starts and read by the worker as the text to
        /// send.
        /// </summary>
        private string mstrMessage;
        /// <summary>
        /// True only through the two-argument constructor; when false the worker uses the fixed
        /// pipe name "LISTENERBOT" and ignores the session and RPA flag.
        /// </summary>
        private bool mblnUseUniqueIdentifier;
        /// <summary>
        /// Chooses the pipe name prefix: true gives "LISTENERRPA", false gives "LISTENERBOT".
        /// </summary>
        private bool mblnIsRPAListener;
        /// <summary>
        /// Guards Dispose(bool) so the cleanup block runs at most once successfully.
        /// </summary>
        private bool mblnDisposedValue = false;

        #endregion Members


        /// <summary>
        /// Leaves the unique-identifier flag false, so messages go to the plain "LISTENERBOT" pipe
        /// with no session suffix.
        /// </summary>
        public CServiceToBot_ServiceClient()
        {

        }

        /// <summary>
        /// Example: session "42" with blnIsRPA true makes the worker send to pipe "LISTENERRPA42";
        /// with false it sends to "LISTENERBOT42".
        /// </summary>
        public CServiceToBot_ServiceClient(string strSessionID, bool blnIsRPA)
        {
            try
            {
                mstrSessionID = strSessionID;
                mblnUseUniqueIdentifier = true;
                mblnIsRPAListener = blnIsRPA;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, FOXEnum.genmTraceLineColor.Error, true);

                }
            }
            finally
            {
            }
        }

        #region Dispose

        /// <summary>
        /// The bool only changes which trace text is written; both the explicit and the finalizer
        /// path run the same cleanup, including StopThread.
        /// </summary>
        protected virtual void Dispose(bool blnDisposing)
        {
            // The thread ID is captured once so the enter, item and exit traces of this call all
            // carry the same value.
            int intCurrentManagedThreadID = Thread.CurrentThread.ManagedThreadId;

            try
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    // Trace statement --------------------------------------------------------------------------
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, FOXEnum.genmTraceLineColor.enterexitcomplete, intCurrentManagedThreadID);
                    // ------------------------------------------------------------------------------------------
                }

                if (!mblnDisposedValue)
                {
                    if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, FOXEnum.genmTraceLineColor.enterexitcomplete, intCurrentManagedThreadID);

                        if (blnDisposing == true)
                        {
                            // Note: Called programmatically
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "blnDisposing = True -> Explicitly called programmatically", 0, 0, false, FOXEnum.genmTraceLineColor.enterexitcomplete, true, false
                                , intCurrentManagedThreadID);
                        }
                        else
                        {
                            // Note: Called by Garbage Collection (via Finalize() method)
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "blnDisposing = False -> Called by Garbage Collection via Finalize() method", 0, 0, false, FOXEnum.genmTraceLineColor.enterexitcomplete, true, false
                                , intCurrentManagedThreadID);
                        }
                    }

                    // Free any other managed objects:
                    if (mobjThread != null)
                    {
                        // May block the caller for a little over three seconds (the 3000 ms wait
                        // plus the 50 ms wait after Abort) if the worker is still running.
                        StopThread();
                    }
                    mobjThread = null;

                    if (mobjPipeClient != null)
                    {
                        // The reference is dropped without calling any cleanup on the pipe client.
                        mobjPipeClient = null;
                    }

                    // Dont Dispose objects !!!
                    mobjDiag = null;
                }
                // Placed after the cleanup block, so if cleanup throws, the flag stays false and a
                // later call runs the cleanup again.
                mblnDisposedValue = true;
            }

            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, FOXEnum.genmTraceLineColor.Error, true, false
                        , intCurrentManagedThreadID);

                }
            }
            finally
            {

                // After a first successful dispose mobjDiag is already null here, so the exit
                // trace is written only when the cleanup block did not run.
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    // Trace statement --------------------------------------------------------------------------
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, FOXEnum.genmTraceLineColor.enterexitcomplete, intCurrentManagedThreadID);
                    // ------------------------------------------------------------------------------------------
                }
            }
        }

        public void Dispose()
        {
            try
            {
                // Do not change this code.  
                // Put cleanup code in Dispose(bool blnDisposing) above.
                
                Dispose(true); 
                // Runs after Dispose(true) so the finalizer does not repeat the cleanup; if
                // Dispose(true) throws, this line is skipped and the finalizer will still run
                // later.
                GC.SuppressFinalize(this);
            }

            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, FOXEnum.genmTraceLineColor.Error, true);
                }
            }
            finally
            {
            }
        }

        // Note that this is C# destructor syntax (and not a C++ destructor). 
        ~CServiceToBot_ServiceClient()
        {
            // Do not change this code. 
            // Put cleanup code in Dispose(bool blnDisposing) above.
            try
            {
                // Passes false so the trace notes a finalizer call; the cleanup itself is
                // identical to the explicit path.
                Dispose(false);
            }

            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, FOXEnum.genmTraceLineColor.Error, true);
                }
            }
            finally
            {
            }
        }

        #endregion Dispose


        /// <summary>
        /// The enter trace is written with whatever diagnostics object was held before this call,
        /// because objDiag is stored only after it.
        /// </summary>
        public void StartThread(CDiag objDiag, string strMessage)
        {
            int intCurrentManagedThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId;

            try
            {

                // Stored before the thread starts so the worker always finds the message already
                // set.
                mstrMessage = strMessage;

                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    // Trace statement --------------------------------------------------------------------------
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, FOXEnum.genmTraceLineColor.enterexitcomplete, intCurrentManagedThreadID);
                    // ------------------------------------------------------------------------------------------
                }

                mobjDiag = objDiag;

                // Each call creates a new thread and overwrites the field; an earlier worker is
                // not stopped here.
                mobjThread = new Thread(this.ThreadWorker_SendMessageToBot);

                // A background thread does not keep the process alive, so an unfinished send does
                // not block process exit.
                mobjThread.IsBackground = true;

                // Set the Thread to be in Single Threaded Apartment (STA) mode.
                mobjThread.SetApartmentState(System.Threading.ApartmentState.STA);

                // Returns at once; the pipe send happens later on the worker thread, and its
                // result is seen only in trace output.
                mobjThread.Start();

            }

            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, FOXEnum.genmTraceLineColor.Error, true);

                }
            }
            finally
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    // Trace statement --------------------------------------------------------------------------
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, FOXEnum.genmTraceLineColor.enterexitcomplete, intCurrentManagedThreadID);
                    // ------------------------------------------------------------------------------------------
                }
            }
        }

        /// <summary>
        /// Waits for the worker in two stages: up to 3000 ms for it to end by itself, then Abort
        /// and up to 50 more ms for the abort to take effect.
        /// </summary>
        public void StopThread()
        {
            int intCurrentManagedThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId;

            // Measures elapsed time for both wait loops; it is restarted before the second loop.
            CHighPerformanceTimer objTimer = null;

            double dblDurationTimeout = 0.0;
            string strError = "";

            try
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    // Trace statement --------------------------------------------------------------------------
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, FOXEnum.genmTraceLineColor.enterexitcomplete, intCurrentManagedThreadID);
                    // ------------------------------------------------------------------------------------------
                }

                // ThreadState is tested by flag: a thread whose state has extra flags set (for
                // example Background combined with Stopped) must still match these values. Since
                // the worker is started with IsBackground = true, this matters here.
                if (mobjThread == null || ((mobjThread != null) && ((mobjThread.ThreadState & (ThreadState.Unstarted | ThreadState.Aborted | ThreadState.Stopped)) != 0)))
                {
                    // Never Mind - Thread was not Started
                    return;
                }

                // Maximum time in milliseconds to wait for the worker to finish on its own before
                // aborting it.
                dblDurationTimeout = 3000; //#314 increase timeout to 3s

                objTimer = new CHighPerformanceTimer();

                // Start timer
                strError = "";
                objTimer.StartTimer();

                // NOTE: BE CAREFUL USING mobjThread.ThreadState == ThreadState.Running !!!
                // This can hang the system!!!
                do
                {
                    // The loop spins without sleeping, checking the elapsed time and the thread
                    // state on every pass until one of them ends it.
                    if (objTimer.GetElapsedMillisecs(false, ref strError) > dblDurationTimeout)
                    {
                        break;
                    }
                } while ((mobjThread.ThreadState & (ThreadState.Stopped | ThreadState.Aborted)) == 0);

                // Checked again because the loop above also ends on timeout; only a worker still
                // not Stopped or Aborted is aborted.
                if ((mobjThread.ThreadState & (ThreadState.Stopped | ThreadState.Aborted)) == 0)
                {
                    // Kill the Thread (this works ok)
                    mobjThread.Abort();
                    // Short grace period in milliseconds after Abort; if the thread has not ended
                    // by then, the method returns anyway.
                    dblDurationTimeout = 50;

                    // Start timer
                    objTimer.StartTimer();

                    do
                    {
                        if (objTimer.GetElapsedMillisecs(false, ref strError) > dblDurationTimeout)
                        {
                            break;
                        }
                    } while ((mobjThread.ThreadState & (ThreadState.Stopped | ThreadState.Aborted)) == 0);
                }

            }

            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, FOXEnum.genmTraceLineColor.Error, true);

                }
            }
            finally
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    // Trace statement --------------------------------------------------------------------------
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, FOXEnum.genmTraceLineColor.enterexitcomplete, intCurrentManagedThreadID);
                    // ------------------------------------------------------------------------------------------
                }
                // Runs on every exit path, including the early return for a thread that was never
                // started or has already ended.
                objTimer = null;
            }
        }



        /// <summary>
        /// Any exception from creating the pipe client or from Send is caught and traced, so the
        /// thread ends normally and StopThread then sees it as Stopped.
        /// </summary>
        private void ThreadWorker_SendMessageToBot()
        {
            int intCurrentManagedThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId;
            string strMessageToSend;

            try
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    // Trace statement --------------------------------------------------------------------------
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, FOXEnum.genmTraceLineColor.enterexitcomplete, intCurrentManagedThreadID);
                    // ------------------------------------------------------------------------------------------
                }

                // Created on the worker thread and kept in the field only so that Dispose can drop
                // the reference.
                mobjPipeClient = new CPipeClient(mobjDiag);

                // This holds the outgoing message, not a reply from the server.
                strMessageToSend = mstrMessage;

                #region Timeouts of 1 Second

                // Both values are passed to Send: one limits the wait for a pipe connection, the
                // other the wait for the read to complete.
                int intWaitPipeConnectionTimeoutMilliseconds = 1000;
                int intReadPipeCompleteTimeoutMilliseconds = 1000;

                #endregion Timeouts of 1 Second


                // Example: the default constructor sends to "LISTENERBOT"; a session "7" with the
                // RPA flag set sends to "LISTENERRPA7".
                if (mblnUseUniqueIdentifier == true)
                {
                    if (mblnIsRPAListener)
                    {
                        // Send the message
                        mobjPipeClient.Send(strMessageToSend, "LISTENERRPA" + mstrSessionID, intWaitPipeConnectionTimeoutMilliseconds, intReadPipeCompleteTimeoutMilliseconds);
                    }
                    else
                    {
                        // Send the message
                        mobjPipeClient.Send(strMessageToSend, "LISTENERBOT" + mstrSessionID, intWaitPipeConnectionTimeoutMilliseconds, intReadPipeCompleteTimeoutMilliseconds);
                    }
                    
                }
                else
                {
                    // Send the message
                    mobjPipeClient.Send(strMessageToSend, "LISTENERBOT", intWaitPipeConnectionTimeoutMilliseconds, intReadPipeCompleteTimeoutMilliseconds);

                }

                // Written only after Send returns without throwing, so this trace line appears
                // only for sends that did not raise an exception.
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Sending response -> " + strMessageToSend, 0, 0, false, FOXEnum.genmTraceLineColor.enterexitcomplete, true, false
                        , intCurrentManagedThreadID);
                }


            }

            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, FOXEnum.genmTraceLineColor.Error, true);

                }
            }
            finally
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    // Trace statement --------------------------------------------------------------------------
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, FOXEnum.genmTraceLineColor.enterexitcomplete, intCurrentManagedThreadID);
                    // ------------------------------------------------------------------------------------------
                }
            }
        }
    }
}
