/*
 * Runs a named-pipe server on its own background thread and turns each message the pipe delivers
 * into a BotReplied event. StartThread stores the diagnostics object and launches
 * ThreadWorker_ListenForBotMessage. That worker builds a CPipeServer, subscribes
 * HandleMessageReturnedFromBot to its PipeMessage event and listens on a pipe name that carries
 * the session ID when one was given. HandleMessageReturnedFromBot keeps the latest message and
 * forwards it to subscribers. StopThread and Dispose shut the worker down by first waiting for it
 * and then aborting it, and Dispose then releases the pipe server. The methods catch their own
 * exceptions and report them only through the optional CDiag trace.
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
    /// Owns the pipe server and the listener thread. Callers should attach a BotReplied handler
    /// before messages arrive. HandleMessageReturnedFromBot invokes the event directly, and with no
    /// subscriber the resulting exception is caught and traced inside that handler.
    /// </summary>
    public class CBotToService_ServiceListener : IDisposable
    {
        /// <summary>
        /// Created on the worker thread, not in a constructor. Dispose releases it only after the
        /// thread has been stopped.
        /// </summary>
        private CPipeServer mobjPipeServer = null;
        /// <summary>
        /// The listener thread. StopThread reads its ThreadState to decide whether to return, wait
        /// or abort.
        /// </summary>
        private Thread mobjThread = null;
        /// <summary>
        /// Optional trace sink; every trace call is skipped while it is null or its tracing is off.
        /// StartThread replaces it and Dispose clears it.
        /// </summary>
        private CDiag mobjDiag = null;
        /// <summary>
        /// Set only by the session constructor. When true, the worker appends mstrSessionID to the
        /// pipe name.
        /// </summary>
        private bool mblnUseUniqueIdentifier = false;
        /// <summary>
        /// Guards Dispose(bool) so the cleanup steps run once, even if both Dispose and the
        /// finalizer reach it.
        /// </summary>
        private bool mblnDisposedValue = false;
        public delegate void DelegateMessage(string strMsg);

        /// <summary>
        /// Raised synchronously from HandleMessageReturnedFromBot with the raw message text. It
        /// runs on the thread that raises the pipe server's PipeMessage event.
        /// </summary>
        public event DelegateMessage BotReplied;

        /// <summary>
        /// A value set here before StartThread does not last, because StartThread overwrites
        /// mobjDiag with its own argument.
        /// </summary>
        public CDiag Diag
        {
            get { return mobjDiag; }
            set { mobjDiag = value; }
        }

        /// <summary>
        /// Holds the most recent message text received from the bot.
        /// </summary>
        private string mstrBotStatus = string.Empty;
        /// <summary>
        /// Used as the pipe name suffix only when mblnUseUniqueIdentifier is true, so each session
        /// can listen on its own pipe.
        /// </summary>
        private string mstrSessionID = string.Empty;

        /// <summary>
        /// Leaves the flag false, so the worker listens on the bare name LISTENERSTARTER.
        /// </summary>
        public CBotToService_ServiceListener()
        {

        }

        /// <summary>
        /// Any string passed here, even an empty one, sets the flag. An empty session ID therefore
        /// yields the same pipe name as the parameterless constructor.
        /// </summary>
        public CBotToService_ServiceListener(string strSessionID)
        {
            try
            {
                mstrSessionID = strSessionID;
                mblnUseUniqueIdentifier = true;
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
            // Captured once, so the enter, item and exit traces of this call all carry the
            // caller's managed thread ID.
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

                // Cleanup runs only on the first call. Later calls skip straight to setting the
                // flag and tracing.
                if (!(this.mblnDisposedValue))
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn == true)
                        {
                            mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black,
                                tmpTID);

                            // Only the trace text differs between the explicit path and the
                            // finalizer path; the cleanup below is the same for both.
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

                    // The thread is stopped before the pipe server is disposed, so the worker has
                    // ended or been aborted before the server it created is released.
                    if (mobjThread != null)
                    {
                        // Stop background thread
                        StopThread();
                    }
                    mobjThread = null;

                    if (mobjPipeServer != null)
                    {
                        mobjPipeServer.Dispose();
                        mobjPipeServer = null;
                    }

                    // Cleared last so the steps above can still trace. After this the finally
                    // block finds it null and writes no exit trace.
                    mobjDiag = null;
                }

                // Set outside the guard, so it is true after any call that reaches this point
                // without an exception.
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
                // Keeps the runtime from later calling the finalizer, which would run
                // Dispose(false) on an object that is already disposed.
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
        /// Runs only when Dispose was never called. It reaches the same guarded cleanup through
        /// Dispose(false).
        /// </summary>
        ~CBotToService_ServiceListener()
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
        /// No constructor starts the thread, so listening begins only when this is called.
        /// </summary>
        public void StartThread(CDiag objDiag)
        {
            int tmpTID = Thread.CurrentThread.ManagedThreadId;

            try
            {
                // This enter trace uses whatever Diag held before the call, because objDiag is
                // stored only on the next step. The exit trace in finally uses objDiag.
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black,
                            tmpTID);
                    }
                }

                mobjDiag = objDiag;
                // The worker runs ThreadWorker_ListenForBotMessage, so the pipe server is created
                // on this new thread rather than on the caller's.
                mobjThread = new System.Threading.Thread(ThreadWorker_ListenForBotMessage);
                // A background thread does not keep the process alive once the foreground threads
                // end.
                mobjThread.IsBackground = true;
                // The apartment state has to be set before Start; setting it afterwards makes the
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
                        mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black,
                            tmpTID);
                    }
                }
            }
        }

        /// <summary>
        /// Returns at once when there is no thread, or when it is unstarted, aborted or stopped.
        /// Otherwise it waits up to 3000 ms for the worker to end by itself, then aborts it and
        /// waits up to 50 ms more. The worst case is therefore about 3050 ms plus polling time.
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
                        mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black,
                            tmpTID);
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

                // Busy-polls ThreadState with no sleep, re-reading it on each pass. The
                // non-short-circuit & still gives an ordinary AND of the two tests.
                while (mobjThread.ThreadState != System.Threading.ThreadState.Stopped & mobjThread.ThreadState != System.Threading.ThreadState.Aborted)
                {
                    // Leaves the loop once more than dblInterval milliseconds have passed since
                    // StartTimer.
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
                    // Restarting the same timer makes the 50 ms abort window count from zero.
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
                        mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.modFOX_Black,
                            tmpTID);
                    }
                }

                objMyTimer = null;
            }
        }

        /// <summary>
        /// Subscribed to the pipe server's PipeMessage in the worker. It stores the message, traces
        /// it, then forwards it unchanged to BotReplied.
        /// </summary>
        private void HandleMessageReturnedFromBot(string strMessage)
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
                mstrBotStatus = strMessage;
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn == true)
                    {
                        // The message is traced with the same flag and colour as the error
                        // entries.
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Message from Bot -> " + strMessage, 0, 0,
                            true, genmTraceLineColor.modFOX_Error,
                            true, false);
                    }
                }
                // Exceptions thrown by subscribers, and the one raised when nobody has subscribed,
                // are caught below and traced rather than passed back to the pipe server.
                BotReplied(strMessage);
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
        /// This function is the entry point for our worker thread that handles messages from the bot.
        /// It starts the pipe server and listens for messages.
        /// </summary>
        private void ThreadWorker_ListenForBotMessage()
        {
            // Runs on the thread created by StartThread, so the pipe server is built and Listen is
            // called on that thread.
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

                // Its reference is kept in the field so that Dispose can release it from another
                // thread.
                mobjPipeServer = new CPipeServer(mobjDiag);
                // Subscribed before Listen, so any message the server delivers once listening
                // begins reaches the handler.
                mobjPipeServer.PipeMessage += HandleMessageReturnedFromBot;
                // For example, session ID "7" gives the pipe name "LISTENERSTARTER7".
                if (mblnUseUniqueIdentifier)
                {
                    mobjPipeServer.Listen("LISTENERSTARTER" + mstrSessionID);
                }
                else
                {
                    mobjPipeServer.Listen("LISTENERSTARTER");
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
                // When Listen returns or throws, the worker ends after this block, and StopThread
                // then sees the thread as stopped.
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
