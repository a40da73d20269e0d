/*
 * Connects this service to a FoxCentral hub through a FoxCentralClient. The constructor normalizes
 * the base URL, resolves a bot name and subscribes four client callbacks; StartConnection or
 * ChangeConnectionAsync then open or close the link. An incoming pre-task is handed to
 * PreTaskEvent subscribers on a pool thread, and while it runs the class records the job instance
 * ID and a ProcessingPreTask run state. Status requests are answered from that shared state as
 * Busy or Idle, reset requests are acknowledged directly, and a restart naming a different hosting
 * URL is passed on through RestartEvent. Dispose unhooks the callbacks, closes a live connection
 * and releases the Win32 helper and diagnostics.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Reflection;

using FOXEnum;

using FoxCentral.Integration.Clients;
using FoxCentral.Integration.Models;

namespace RalvaLia
{
    /// <summary>
    /// Owns one FoxCentralClient and one Win32 helper for its lifetime. Callers construct it,
    /// attach PreTaskEvent and RestartEvent, call StartConnection, and finally Dispose it.
    /// </summary>
    public class CServiceRPACentralMessenger : IDisposable
    {
        /// <summary>
        /// Signature of PreTaskEvent. It receives the job instance, botflow and job IDs from the
        /// client's pre-task event args, in that order.
        /// </summary>
        public delegate void PreTaskEventDelegate(int intInstanceID, int intBotFlowID, int intJobId);
        public delegate void RunWorkItemDelegate();
        public delegate void PauseWorkItemDelegate();
        public delegate void LoadBotflowDelegate(string strBotflow);
        /// <summary>
        /// Signature of RestartEvent. It receives the hosting URL exactly as the server sent it,
        /// not the canonical form used in the comparison.
        /// </summary>
        public delegate void RestartEventDelegate(string NewRpaHostingUrl);
        /// <summary>
        /// Raised on a thread-pool thread, and awaited, each time the client delivers a pre-task.
        /// The handler calls Invoke directly, so with no subscriber the call throws and is only
        /// traced.
        /// </summary>
        public event PreTaskEventDelegate PreTaskEvent;
        /// <summary>
        /// Raised only when a restart message carries a hosting URL that differs ordinally from the
        /// current base URL.
        /// </summary>
        public event RestartEventDelegate RestartEvent;

        /// <summary>
        /// Supplies the default bot name and the product version sent to the client, and is
        /// disposed together with this object.
        /// </summary>
        private FOXWin32.CWin32Helper mobjWin32Helper = new FOXWin32.CWin32Helper();

        private FOXDiag.CDiag mobjDiag = null;

        /// <summary>
        /// Created in the constructor. Every connection call and every reply goes through it, and
        /// Dispose sets it to null after unhooking the handlers.
        /// </summary>
        private FoxCentralClient mobjFoxCentralClient = null;

        /// <summary>
        /// Shared between ReceivePreTask, which sets ProcessingPreTask, and ReceiveStatusRequest,
        /// which reports Busy only for that value. It starts as NoInstallOrConnectDisabled.
        /// </summary>
        genmRPACentralWorkItemRunState mvenmCurrentWorkItemRunState = genmRPACentralWorkItemRunState.NoInstallOrConnectDisabled;

        // need 14-Sept-2022 - robotic processing is in pre-task or post-task
        private int mintPreTaskJobInstanceID = 0;

        /// <summary>
        /// Holds the URL in its UriBuilder-normalized form. ReceiveRPACentralRestart compares
        /// incoming hosting URLs against it.
        /// </summary>
        private string mstrFoxCentralBaseUrl = String.Empty;

        /// <summary>
        /// Falls back to the Win32 helper's default bot name when the constructor receives a blank
        /// name.
        /// </summary>
        private string mstrRPACentralBotName = string.Empty;

        /// <summary>
        /// Diag Object, this is diagnostic object for writing debug statements
        /// </summary>
        public FOXDiag.CDiag Diag
        {
            // Every method checks this object and IsTraceOn before writing, so setting it to null,
            // or replacing it, switches tracing for the whole class.
            get { return mobjDiag; }
            set { mobjDiag = value; }
        }
        /// <summary>
        /// returns true if Client is created and connection state is good
        /// </summary>
        public bool IsConnected
        {
            get
            {
                // The null check comes first, so a disposed messenger, or one whose constructor
                // failed, reports false instead of throwing.
                if (mobjFoxCentralClient != null && mobjFoxCentralClient.ConnectionState == FoxCentral.Integration.Models.ConnectionState.Connected)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }
        public genmRPACentralWorkItemRunState RPACentralWorkItemRunState
        {
            get { return mvenmCurrentWorkItemRunState; }
            // The setter lets the owner move the state out of ProcessingPreTask; nothing else in
            // this class resets it.
            set { mvenmCurrentWorkItemRunState = value; }
        }
        public FoxCentralClient RPAClient
        {
            get { return mobjFoxCentralClient; }
            // Replacing the client here does not move the four handlers the constructor attached
            // to the previous client.
            set { mobjFoxCentralClient = value; }
        }
        // overriden constructor
        public CServiceRPACentralMessenger(FOXDiag.CDiag objDiag, string strFoxCentralBaseUrl, string strRPACentralBotName)
        {
            // enter trace accumulator
            int intThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId;
            // Any failure below, such as a string UriBuilder cannot parse, is traced and
            // swallowed, so the object can exist with a null client.
            try
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }

                // instantiate object
                mobjDiag = objDiag;

                mstrFoxCentralBaseUrl = strFoxCentralBaseUrl;

                // Whitespace-only names count as blank too and also take the default name.
                if (string.IsNullOrWhiteSpace(strRPACentralBotName) == true)
                {
                    mstrRPACentralBotName = mobjWin32Helper.GetDefaultBotName();
                }
                else
                {
                    mstrRPACentralBotName = strRPACentralBotName;
                }

                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Before call to UriBuilder: mstrFoxCentralBaseUrl = [" + mstrFoxCentralBaseUrl + "]", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                }

                // remove appended chars if missing
                mstrFoxCentralBaseUrl = (new UriBuilder(mstrFoxCentralBaseUrl)).ToString();

                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "After call to UriBuilder: mstrFoxCentralBaseUrl = [" + mstrFoxCentralBaseUrl + "]", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                }

                // instantiate FoxCentral.Integration.Client
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef -> instantiation of FoxCentralClient", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                }
                // The client is given the machine name, product version and bot name, which
                // identify this bot to the server.
                mobjFoxCentralClient = new FoxCentralClient(mstrFoxCentralBaseUrl, Environment.MachineName, this.mobjWin32Helper.ProductVersion, mstrRPACentralBotName);
                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft -> instantiation of FoxCentralClient", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                }

                // Event handlers have to be added on instantiation

                mobjFoxCentralClient.JobInstancePreTaskReceiver += ReceivePreTask;

                // These subscriptions must match the four removals in Dispose one for one. A
                // handler left attached keeps the client calling into this object.
                mobjFoxCentralClient.ResetBotReceiver += ReceiveResetBot;

                mobjFoxCentralClient.RestartReceiver += ReceiveRPACentralRestart;

                // Status requests are answered from mvenmCurrentWorkItemRunState, so this
                // subscription is what makes the run state visible to the server.
                mobjFoxCentralClient.StatusUpdateRequestReceiver += ReceiveStatusRequest;

            }
            catch (Exception ex)
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
                }
            }
            finally
            {
                // exit trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }
            }

        } // public CServiceRPACentralMessenger(FOXDiag.CDiag objDiag, string strFoxCentralBaseUrl, string strRPACentralBotName)

        // To detect redundant calls
        private bool mblnDisposedValue = false;

        /// <summary>
        /// The disposed flag guards the release steps, so a later call after a successful pass only
        /// traces. The explicit path and the finalizer path take the same steps; blnDisposing only
        /// chooses the trace message.
        /// </summary>
        protected virtual void Dispose(bool blnDisposing)
        {
            // enter trace accumulator
            int intThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId;
            try
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }

                if (!mblnDisposedValue)
                {
                    if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                    {
                        mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                        if (blnDisposing == true)
                        {
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "blnDisposing = True -> Explicitly called programmatically", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                        }
                        else
                        {
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "blnDisposing = False -> Called by Garbage Collection via Finalize() method", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                        }
                    }

                    // The handlers come off first, and only then does a client that is still
                    // connected get a Close command.
                    if (mobjFoxCentralClient != null)
                    {

                        // remove event handlers
                        this.mobjFoxCentralClient.JobInstancePreTaskReceiver -= ReceivePreTask;
                        this.mobjFoxCentralClient.ResetBotReceiver -= ReceiveResetBot;
                        this.mobjFoxCentralClient.RestartReceiver -= ReceiveRPACentralRestart;
                        this.mobjFoxCentralClient.StatusUpdateRequestReceiver -= ReceiveStatusRequest;

                        if (mobjFoxCentralClient.ConnectionState == FoxCentral.Integration.Models.ConnectionState.Connected)
                        {
                            // ChangeConnectionAsync is async void, so this call returns at its
                            // first pending await and the field is cleared right after. The close
                            // carries on with the client reference already read inside that
                            // method.
                            ChangeConnectionAsync(genmRPAClientCommand.Close);
                        }

                        // remove object
                        mobjFoxCentralClient = null;

                    } // if (mobjFoxCentralClient != null)

                    // clean-up
                    if (this.mobjWin32Helper != null)
                    {
                        // The helper is disposed and nulled. mobjDiag is nulled just below, which
                        // silences tracing from that point on, including the exit trace in
                        // finally.
                        this.mobjWin32Helper.Dispose();
                        this.mobjWin32Helper = null;
                    }

                    mobjDiag = null;

                } // if (! mblnDisposedValue)

                // This is reached only if nothing above threw. A throw leaves the flag false, so a
                // later call runs the release steps again.
                mblnDisposedValue = true;
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, intThreadId);
                }
            }
            finally
            {
                // exit trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }
            }
        } // protected virtual void Dispose(bool blnDisposing)

        #region "	 IDisposable Support	 "

        public void Dispose()
        {
            // Do not change this code.  Put cleanup code in Dispose(bool blnDisposing) above.
            try
            {
                // Dispose(true) followed by SuppressFinalize keeps the finalizer from repeating
                // the same steps.
                Dispose(true);
                GC.SuppressFinalize(this);
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
                }
            }
        }

        #endregion

        /// <summary>
        /// Runs only if Dispose was never called, and takes the same release path with blnDisposing
        /// false.
        /// </summary>
        ~CServiceRPACentralMessenger()
        {
            // see metionned doc for implemenotations detail: Implement Finalize(ByVal disposing As Boolean) only if you need to release unmanaged resources when the client does not call Dispose()
            try
            {
                // have to call the overloaded version because Dispose() which is what the Dispose() method calls in the non-finalizer case
                // to implement 'dual' finalization/dispose pattern.
                Dispose(false);
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
                }
            }
        }


        /// <summary>
        /// Bound to the client's pre-task callback. It marks the messenger busy with the job
        /// instance ID, then hands the three IDs to PreTaskEvent on a pool thread and awaits it.
        /// The busy state and ID therefore stay visible to status requests for as long as the
        /// subscriber runs. Errors are traced and not rethrown, since an exception leaving an async
        /// void method cannot be observed by the client that raised it.
        /// </summary>
        private async void ReceivePreTask(object objSender, PrePostTaskEventArgs objPreTaskEvent)
        {
            int intThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId;
            try
            {
                // enter trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn == true))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }

                // processing pretask
                mvenmCurrentWorkItemRunState = genmRPACentralWorkItemRunState.ProcessingPreTask;

                // need 14-Sept-2022 - robotic processing is in pre-task or post-task
                mintPreTaskJobInstanceID = objPreTaskEvent.JobInstanceId;

                if (objPreTaskEvent != null)
                {
                    if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "objPreTaskEvent.JobInstanceId(" + objPreTaskEvent.JobInstanceId + ")", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                    }
                }

                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef -> PreTaskEvent.Invoke", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                }

                // Task.Run moves the subscriber's work off the client's callback thread. The await
                // holds back the finally block, which clears the instance ID, until the subscriber
                // returns.
                await (Task.Run(() => { PreTaskEvent.Invoke(objPreTaskEvent.JobInstanceId, objPreTaskEvent.BotflowId, objPreTaskEvent.JobId); }));

                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft -> PreTaskEvent.Invoke", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                }

            }
            catch (Exception ex)
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
                }
            }
            finally
            {
                // Only the instance ID is cleared; the run state stays ProcessingPreTask. A status
                // request after this point reports Busy with JobInstanceId 0 until the owner
                // changes the state through the property.
                mintPreTaskJobInstanceID = 0;

                // exit trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }
            }// try, catch, finally
        }

        /// <summary>
        /// Acknowledges a reset request by calling InvokeResetCompleted right away; no local state
        /// is changed.
        /// </summary>
        private async void ReceiveResetBot(object objSender, EventArgs objTaskEvent)
        {
            int intThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId;
            try
            {
                // enter trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }

                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef -> mobjFoxCentralClient.InvokeResetCompleted()", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                }

                await (this.mobjFoxCentralClient.InvokeResetCompleted());

                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft -> mobjFoxCentralClient.InvokeResetCompleted()", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                }


            }
            catch (Exception ex)
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
                }
            }
            finally
            {
                // exit trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }
            }// try, catch, finally
        } // private void ReceiveResetBot(object objSender, EventArgs objTaskEvent)

        /// <summary>
        /// Passes on a restart only when the server names a hosting URL different from the current
        /// one. The stored base URL is first given, or stripped of, a trailing slash to match the
        /// incoming URL, so a difference in the slash alone does not trigger a restart.
        /// </summary>
        private async void ReceiveRPACentralRestart(object objSender, RestartEventArgs objRestartEvent)
        {
            int intThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId;
            string strCanonBaseUrl = "";
            try
            {
                // enter trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef -> CompareOrdinal(" + this.mstrFoxCentralBaseUrl + ". " + objRestartEvent.NewRpaHostingUrl + ")", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                }

                if(objRestartEvent.NewRpaHostingUrl.EndsWith("/"))
                {
                    if(this.mstrFoxCentralBaseUrl.EndsWith("/"))
                    {
                        strCanonBaseUrl = this.mstrFoxCentralBaseUrl;
                    }
                    else
                    {
                        strCanonBaseUrl = this.mstrFoxCentralBaseUrl + "/";
                    }
                }
                else
                {
                    if(this.mstrFoxCentralBaseUrl.EndsWith("/"))
                    {
                        // Remove(Length - 1, 1) drops exactly the last character, which is the
                        // trailing slash.
                        strCanonBaseUrl = this.mstrFoxCentralBaseUrl.Remove(this.mstrFoxCentralBaseUrl.Length - 1, 1);
                    }
                    else
                    {
                        strCanonBaseUrl = this.mstrFoxCentralBaseUrl;
                    }
                }

                if (string.CompareOrdinal(strCanonBaseUrl, objRestartEvent.NewRpaHostingUrl) != 0)
                {
                    // Subscribers get the URL as received. As with PreTaskEvent, a missing
                    // subscriber throws inside Task.Run and the catch traces it.
                    await (Task.Run(() => { RestartEvent.Invoke(objRestartEvent.NewRpaHostingUrl); }));
                    if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft -> RaiseEvent UpdateFoxCentralBaseUrl(" + objRestartEvent.NewRpaHostingUrl + ")", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                    }
                }
                else
                {
                    if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft -> CompareOrdinal(" + this.mstrFoxCentralBaseUrl + ". " + objRestartEvent.NewRpaHostingUrl + ") No Event Raised", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                    }
                }
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
                }
            }
            finally
            {
                // exit trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }
            }// try, catch, finally
        }

        /// <summary>
        /// Builds a BotStatusUpdate that echoes the request and answers Busy with the pre-task
        /// instance ID while the run state is ProcessingPreTask, or Idle with instance ID 0
        /// otherwise. WorkItemId is 0 in both cases.
        /// </summary>
        private async void ReceiveStatusRequest(object objSender, StatusUpdateRequest objStatusUpdateRequest)
        {
            int intThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId;

            try
            {
                // enter trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }

                BotStatusUpdate objSendStatusUpdate = new BotStatusUpdate();

                objSendStatusUpdate.UpdateRequest = objStatusUpdateRequest;

                // Id of work item associated with the response. 0 means no work item associated.
                objSendStatusUpdate.WorkItemId = 0;

                // Example: while a pre-task for instance 42 runs, the reply is Busy with 42. Under
                // any other state, for example NoInstallOrConnectDisabled, it is Idle with 0.
                switch (mvenmCurrentWorkItemRunState)
                {
                    case genmRPACentralWorkItemRunState.ProcessingPreTask:

                        objSendStatusUpdate.Status = FoxCentral.Integration.Models.Constants.BotProcessingStatus.Busy;

                        // need 14-Sept-2022 - robotic processing is in pre-task or post-task
                        objSendStatusUpdate.JobInstanceId = mintPreTaskJobInstanceID;

                        break;
                    default:
                        objSendStatusUpdate.Status = FoxCentral.Integration.Models.Constants.BotProcessingStatus.Idle;
                        objSendStatusUpdate.JobInstanceId = 0;
                        break;
                }

                if (this.mobjDiag != null && this.mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "BotProcessingStatus returned for job instance " + objSendStatusUpdate.JobInstanceId.ToString() + " -> " + objSendStatusUpdate.Status.ToString(), 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                }

                // The reply goes back through the same client that delivered the request; a
                // failure to send is only traced.
                await this.mobjFoxCentralClient.InvokeStatusUpdateEmitted(objSendStatusUpdate);

            }
            catch(Exception ex)
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" + ex.ToString() + "'", 0, 0, true, genmTraceLineColor.Red, true, false, intThreadId);
                }
            }
            finally
            {
                // exit trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }
            }// try, catch, finally
        }
        // method to represent call to FoxCentral.Integration
        public async void InvokeJobInstancePreTaskStarted(int intInstanceID)
        {
            // Passes the instance ID straight to the client call of the same name. Being async
            // void, it cannot be awaited, and a failure is only traced.
            int intThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId;

            try
            {
                // enter trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }

                await this.mobjFoxCentralClient.InvokeJobInstancePreTaskStarted(intInstanceID);
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
                }
            }
            finally
            {
                // exit trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }
            }// try, catch, finally
        }

        /// <summary>
        /// Issues StartConnection through ChangeConnectionAsync, then returns true only if the
        /// client reads Connected at that moment. ChangeConnectionAsync is async void and returns
        /// at its first pending await, so the result reflects the state when that call hands back
        /// control, not necessarily after the attempt has finished.
        /// </summary>
        public bool StartConnection()
        {
            int intThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId;

            bool blnReturnValue = false;

            try
            {
                // enter trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }

                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef -> mobjFoxCentralClient.StartConnection", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                }

                ChangeConnectionAsync(genmRPAClientCommand.StartConnection);

                if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft -> mobjFoxCentralClient.StartConnection", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                }

                // A null client, as after a failed constructor or after Dispose, throws here, and
                // the catch returns false.
                if (mobjFoxCentralClient.ConnectionState == FoxCentral.Integration.Models.ConnectionState.Connected)
                {
                    blnReturnValue = true;
                }

                return blnReturnValue;
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
                }

                blnReturnValue = false;

                return blnReturnValue;
            }
            finally
            {
                // exit trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }
            }// try, catch, finally

        } // public bool StartConnection()

        // To asynchronously run connection operations against FoxCentral
        public async void ChangeConnectionAsync(genmRPAClientCommand venmCommand, string strStatusTag = "")
        {
            // Dispatches one of three commands to the client: StartConnection, Close, or
            // StartConnectionWithTaggedState; any other value is traced as invalid. Each branch
            // traces and swallows its own error, so a failed command leaves the messenger usable
            // for the next one.
            int intThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId;

            try
            {
                switch (venmCommand)
                {
                    case genmRPAClientCommand.StartConnection:
                        try
                        {
                            await (mobjFoxCentralClient.StartConnection());
                            if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                            {
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft call to  mobjFoxCentralClient.StartConnection()", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                            }
                        }
                        catch (Exception ex)
                        {
                            if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                            {
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
                            }
                        }
                        finally
                        {
                            // exit trace accumulator
                            if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                            {
                                mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                            }
                        }// try, catch, finally

                        break;
                    case genmRPAClientCommand.Close:


                        try
                        {
                            await (mobjFoxCentralClient.CloseConnection());
                            if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                            {
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft call to  mobjFoxCentralClient.CloseConnection()", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                            }
                        }
                        catch (Exception ex)
                        {
                            if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                            {
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
                            }
                        }
                        finally
                        {
                            // exit trace accumulator
                            if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                            {
                                mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                            }
                        }// try, catch, finally
                        break;
                    // Only this command uses strStatusTag; the other branches ignore it.
                    case genmRPAClientCommand.StartConnectionWithTaggedState:
                        try
                        {
                            await (mobjFoxCentralClient.StartConnectionWithState(strStatusTag));
                            if (mobjDiag != null && mobjDiag.IsTraceOn == true)
                            {
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft call to  mobjFoxCentralClient.StartConnectionWithState(" + strStatusTag + ")", 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                            }
                        }
                        catch (Exception ex)
                        {
                            if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                            {
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
                            }
                        }
                        finally
                        {
                            // exit trace accumulator
                            if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                            {
                                mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                            }
                        }// try, catch, finally
                        break;
                    // An enum value not handled above reaches no client call and is only traced.
                    default:
                        if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                        {
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Invalid Enum -> " + venmCommand.ToString(), 0, 0, false, genmTraceLineColor.Black, true, false, intThreadId);
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
                }
            }
            finally
            {
                // exit trace accumulator
                if ((mobjDiag != null && mobjDiag.IsTraceOn) == true)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadId);
                }
            }// try, catch, finally

        } // public async void ChangeConnectionAsync(genmRPAClientCommand venmCommand, string strStatusTag = "")

    }// public class CServiceRPACentralMessenger
} // namespace RalvaLia
