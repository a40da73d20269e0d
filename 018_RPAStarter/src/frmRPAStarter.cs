/*
 * Runs as a hidden form for one Windows session and decides whether that session's RPA Central
 * connection is held by this starter or by a running bot process. The constructor takes the
 * session id from the command line, opens a named pipe listener keyed by that id and settles who
 * owns the connection. It then starts CRPACConnChecker, whose SetRPACConnection callback repeats a
 * simpler check later. The starter and bots exchange numeric text codes joined by "<|||>" over
 * named pipes; GetEnumFromMsgString and GetMsgStringFromEnum translate the codes, and
 * HandleBotMessage dispatches them. When RPA Central raises a pre-task event and no bot is
 * running, the starter launches the RPA executable and keeps its process id so later pipe messages
 * reach it.
 */
using System;
using System.Diagnostics;
using System.Windows.Forms;
using System.Reflection;
using System.Threading;
using FOXTechRPABot;
using FOXEnum;
using FOXWin32;
using FOXWin32API;
using FOXDiag;
using RPAPipe;
using RalvaLia;
using System.IO;

namespace RPAStarter
{
    /// <summary>
    /// The fields below are shared state that the constructor, pipe messages, checker callbacks and
    /// messenger events all read and overwrite in turn. Most decisions are made by sending a
    /// message and then reading a field that HandleBotMessage filled in from the reply.
    /// </summary>
    public class frmRPAStarter : Form
    {
        // Constants // 
        private const string mstrNO_BOT_STATUS_REPLY = "***no bot status answer***";
        private const string mstrNO_BOT_REPLY_FOR_ASK_TO_CONNECT_TO_RPAC = "***no answer from ask to connect to RPAC***";
        /// <summary>
        /// File name appended to the application's base directory in Init_Form_FromCmdLineArgs to
        /// form mstrRPAExePath, which is the program HandlePreTaskEvent launches as the bot.
        /// </summary>
        private const string mstrRPA_EXE_NAME = "Foxtrot.exe";
        /// <summary>
        /// Switch name placed after a slash in the bot's launch arguments so the launched process
        /// receives this starter's session id, e.g. "/SESSIONID 5".
        /// </summary>
        public const string mstrCMDLINE_RPA_SESSIONID = "SESSIONID";

        // Enums //

        public enum commands
        {
            RequestBotStatus = 254,
            CheckConnection=255,
            StartBot = 253
        }
    
        // Member variables //

        CDiag mobjDiag;
        /// <summary>
        /// Builds the session control file path and reads and writes its RPACentral section. It
        /// stays null if its constructor threw; calls through it then throw into the surrounding
        /// catch blocks.
        /// </summary>
        CWin32Helper mobjFTWin32;
        /// <summary>
        /// Looks up the login name for mintSessionID in Init_Form_FromCmdLineArgs. It is null when
        /// its constructor failed, and the lookup is then skipped with a trace line.
        /// </summary>
        CApplicationLoad mobjApplicationLoad;
        private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// Program name plus all arguments joined by spaces. Init_Form_FromCmdLineArgs finds the
        /// session id and an optional log folder only by the positions of "/" in this text.
        /// </summary>
        private string mstrCommand = string.Empty;
        /// <summary>
        /// Session id text cut from the command line. It names the listening pipe
        /// ("LISTENERSTARTER" + id), is given to CRPACConnChecker and is passed to the bot on
        /// launch.
        /// </summary>
        private string mstrSessionID = string.Empty;
        private string mstrUserName = string.Empty;
        private string mstrRPAExePath = string.Empty;
        /// <summary>
        /// Numeric form of mstrSessionID from Int32.TryParse. It is 0 when parsing fails, and it is
        /// the key for the user name lookup.
        /// </summary>
        private int mintSessionID;
        /// <summary>
        /// Process id of the bot the starter talks to. SendMsgToBot addresses the pipe
        /// "LISTENERBOT" + this value, so 0 targets "LISTENERBOT0". It is set on launch in
        /// HandlePreTaskEvent or from a bot's Connected reply, and reset to 0 whenever the starter
        /// takes the connection itself.
        /// </summary>
        private int mintCurrentRunningProcess;
        /// <summary>
        /// Run state text from field 1 of the bot's 300 reply, or the no-reply sentinel while a
        /// request is pending or went unanswered.
        /// </summary>
        private string mstrBotRunState = "";
        private string mstrBotDetail = "";
        private string mstrAskBotToConnectToRPACReply = "";
        /// <summary>
        /// The starter's own RPA Central state as text: "Connected", "NotConnected", or empty
        /// before any path has set it. ReplyToBot sends it as is in answer to a 202 query, and a
        /// 206 request makes the starter reconnect only when it equals "NotConnected".
        /// </summary>
        private string mstrConnectionStatus = "";
        /// <summary>
        /// Together with mintInstanceID and mintBotflowID, holds the ids from the last pre-task
        /// event that led to a launch. All three stay 0 until then and are sent back in the 307
        /// reply.
        /// </summary>
        private int mintJobID;
        /// <summary>
        /// Server end of the pipe on which bots reach this starter. Incoming messages raise
        /// PipeMessage into HandleBotMessage, and ReplyToBot answers through its Reply method.
        /// </summary>
        private CPipeServer mobjBotToStarterPipe;
        /// <summary>
        /// Created with the session id. Its SetRPACConnection event drives
        /// ReestablishCorrectConnection, and Dispose stops its thread before disposing it.
        /// </summary>
        private CRPACConnChecker mobjRPACConnChecker;
        /// <summary>
        /// Connection to RPA Central, built only by ConnectToRPACAndAwaitPreTask when a non-empty
        /// URL differs from the last one read. It raises PreTaskEvent and RestartEvent into this
        /// form and is torn down when the configured URL becomes empty.
        /// </summary>
        private CServiceRPACentralMessenger mobjServiceRPACentralMessenger;
        private int mintInstanceID;
        private int mintBotflowID;
        /// <summary>
        /// Id of the thread that constructed the form. Many trace lines are stamped with it instead
        /// of the id of the thread that is actually calling.
        /// </summary>
        private int mintThreadID = Thread.CurrentThread.ManagedThreadId;
        /// <summary>
        /// Re-entry flag for ReestablishCorrectConnection. While it is set, further calls return at
        /// once instead of checking and connecting again.
        /// </summary>
        private bool mblnConnectionTestInProgress = false;
        /// <summary>
        /// Status tag passed between bot and RPA Central. A 206 message supplies it so the starter
        /// can restart its connection with that state. A 205 message takes it from the messenger's
        /// client so it can be returned in the 305 reply.
        /// </summary>
        private string mstrDisconnectStatusTag=string.Empty;
        /// <summary>
        /// Result of the latest pipe exchange. SendMsgToBot and ReplyToBot first set it to
        /// "***unknown***". HandleBotMessage then overwrites it with the reply's second field, or
        /// with "SUCCESS" for a status reply. Callers read it right after sending to learn the
        /// outcome.
        /// </summary>
        private string mstrStarterToBotResult = string.Empty;
        /// <summary>
        /// Full path of FTSessionControl.cfg in the default preferences folder. It stays empty if
        /// building the path failed.
        /// </summary>
        private string mstrFTSessionControlPath = string.Empty;
        /// <summary>
        /// Last RPA Central URL read from the session control file. ConnectToRPACAndAwaitPreTask
        /// compares a fresh read against it, ignoring case, to decide whether to rebuild the
        /// messenger.
        /// </summary>
        private string mstrFOX_CENTRAL_BASE_URL = "";
        /// <summary>
        /// Bot name read together with the URL and passed to the messenger's constructor. A change
        /// to the bot name alone does not rebuild the messenger, because only the URL is compared.
        /// </summary>
        private string mstrRPA_CENTRAL_BOTNAME = "";



        // Constructors/Destructor //

        ~frmRPAStarter()
        {
            // The finalizer goes through Dispose(true). Dispose sets each field to null after
            // releasing it, so anything an earlier Dispose already released is skipped on this
            // pass.
            try
            {
                Dispose(true);
            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error);
                }
            }
        }

        /// <summary>
        /// The order of steps matters. Diagnostics and helpers are built before the command line is
        /// parsed, because parsing may start a trace log and looks up the user. The session id must
        /// be known before the pipe listener is named, and the listener is set up before
        /// SetCorrectConnectionToRPAC runs. An exception in any later step ends the constructor
        /// silently and skips the remaining steps.
        /// </summary>
        public frmRPAStarter()
        {
            // InitializeComponent sets the designer defaults, and ManuallySetFormProperties then
            // overrides them to shrink and move the window. mobjDiag is still null at this point,
            // so neither method writes trace lines.
            InitializeComponent();
            ManuallySetFormProperties();
            try
            {
                string strReg = string.Empty;
                try
                {
                    // Each helper is built in its own try, so a failing constructor leaves only
                    // that field null and start-up continues. mobjDiag and mobjApplicationLoad are
                    // null-checked wherever they are used later.
                    mobjDiag = new CDiag();
                }
                catch (Exception) { }
                try
                {
                    mobjFTWin32 = new FOXWin32.CWin32Helper();
                }
                catch (Exception) { }
                try
                {
                    mobjApplicationLoad = new CApplicationLoad();
                }
                catch (Exception) { }
                try
                {
                    // Joins FTSessionControl.cfg onto the folder returned by GetDefaultPrefsPath.
                    // If mobjFTWin32 is null this throws and the path stays empty.
                    mstrFTSessionControlPath = mobjFTWin32.FinishPath(mobjFTWin32.GetDefaultPrefsPath(ref strReg, false), "FTSessionControl.cfg");
                }
                catch (Exception) { }
                // Parse Command Line
                Init_Form_FromCmdLineArgs();
                // The pipe server is created only after Init_Form_FromCmdLineArgs, because its
                // listening name carries mstrSessionID; for example, session "5" listens on
                // "LISTENERSTARTER5".
                mobjBotToStarterPipe = new CPipeServer(mobjDiag);
                mobjBotToStarterPipe.PipeMessage += new DelegateMessage(HandleBotMessage);
                // Start listner named pipe 
                mobjBotToStarterPipe.Listen("LISTENERSTARTER"+mstrSessionID);
                // Decides once, at start, whether this starter or an already running bot should
                // hold the RPA Central connection. The checker started below repeats a simpler
                // version of this decision later, through ReestablishCorrectConnection.
                SetCorrectConnectionToRPAC();
                // Create CRPACConnChecker variables (required)
                mobjRPACConnChecker = new CRPACConnChecker(mstrSessionID);
                // Create its thread
                mobjRPACConnChecker.Diag = mobjDiag;
                // The handler is attached before StartThread, so it is already in place for any
                // callback the started thread raises.
                mobjRPACConnChecker.SetRPACConnection += new CRPACConnChecker.SetRPACConectionDelegate(this.ReestablishCorrectConnection);
                mobjRPACConnChecker.StartThread(mobjDiag);
            }
            catch (Exception) {}
        }

        /// <summary>
        /// Releases the helpers, the pipe, the messenger and the checker in turn, removing this
        /// form's handlers from each before disposing it. Each field is set to null afterwards, so
        /// a repeated call skips it. Removing a handler with a newly created delegate works because
        /// C# delegates compare equal by target and method.
        /// </summary>
        protected override
        void Dispose(bool disposing)
        {
            try
            {

              
                int intThreadID = Thread.CurrentThread.ManagedThreadId;
                // Every trace call in this class sits behind a null check and an IsTraceOn test.
                // mobjDiag can be null if CDiag failed to build, while the form is still being
                // constructed, and after Dispose.
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
                // Release objects
                if (mobjFTWin32 != null)
                {
                    // mobjFTWin32 is released first; nothing released later in this method uses
                    // it.
                    mobjFTWin32.Dispose();
                    mobjFTWin32 = null;
                }
                
                if (mobjApplicationLoad != null)
                {
                    mobjApplicationLoad.Dispose();
                    mobjApplicationLoad = null;
                }
                
                if (mobjBotToStarterPipe != null)
                {
                    mobjBotToStarterPipe.PipeMessage -= new DelegateMessage(HandleBotMessage);
                    mobjBotToStarterPipe.Dispose();
                    mobjBotToStarterPipe = null;
                }
                
                if (mobjServiceRPACentralMessenger != null)
                {
                    mobjServiceRPACentralMessenger.PreTaskEvent -= new CServiceRPACentralMessenger.PreTaskEventDelegate(HandlePreTaskEvent);
                    mobjServiceRPACentralMessenger.RestartEvent -= new CServiceRPACentralMessenger.RestartEventDelegate(ResetRPACentralURLOnRestart);
                    mobjServiceRPACentralMessenger.Dispose();
                    mobjServiceRPACentralMessenger = null;
                }
                
                if (mobjRPACConnChecker != null)
                {
                    mobjRPACConnChecker.SetRPACConnection -= new CRPACConnChecker.SetRPACConectionDelegate(this.ReestablishCorrectConnection);
                    // The checker's thread is stopped after its handler has been removed and
                    // before the object is disposed.
                    mobjRPACConnChecker.StopThread();
                    mobjRPACConnChecker.Dispose();
                    mobjRPACConnChecker = null;
                }

                
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
                // mobjDiag is cleared before base.Dispose runs, so an exception from this point on
                // is caught but not traced.
                mobjDiag = null;
                if (disposing && components != null)
                {
                    components.Dispose();
                }
                base.Dispose(disposing);


            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error);
                }
            }
        }


        // Public Methods


        // Private Methods //

        private void AskBotToConnectToRPAC()
        {
            // Sends code 206 to the bot with a 2 second wait. Whatever reply comes back goes
            // through HandleBotMessage, so the outcome the caller checks is left in
            // mstrStarterToBotResult: either the reply's second field, or "***unknown***" if the
            // send threw.
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            try
            {
                
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
                if (SendMsgToBot(genmRPACPipeCommands.StarterTaskInProgress, 2))
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)
                                   mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Request for Bot to connect was sent Succssfully", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                    }
                }
                else
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)
                            mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Request for Bot to connect was NOT sent Succssfully", 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                    }
                }
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot reply from asking to connect to RPAC -> " + mstrAskBotToConnectToRPACReply, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                }


            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// Re-reads the RPACentral URL and BotName from the session control file and brings the
        /// messenger in line with them in one of three ways. An empty URL disposes the messenger. A
        /// URL that differs from the previous one, ignoring case, replaces the messenger and starts
        /// its connection. An unchanged URL only restarts the connection of an existing messenger
        /// that is disconnected. The pre-task itself arrives later, through the messenger's
        /// PreTaskEvent, in HandlePreTaskEvent.
        /// </summary>
        private void ConnectToRPACAndAwaitPreTask()
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            string origionalUrl = string.Empty;
            bool blnStarted = false;
            try
            {
                   
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
                try
                {
                    // Keeps the previous URL so the fresh read can be compared against it.
                    origionalUrl = mstrFOX_CENTRAL_BASE_URL;
                    // Retrieve configuration params (e.g. FOX Central URL, the bots name etc)
                    mstrFOX_CENTRAL_BASE_URL = mobjFTWin32.GetPrivateProfileString("RPACentral", "URL", "", mstrFTSessionControlPath);
                    // A missing key reads as the empty default, which leads to the empty-URL
                    // branch below.
                    mstrRPA_CENTRAL_BOTNAME = mobjFTWin32.GetPrivateProfileString("RPACentral", "BotName", "", mstrFTSessionControlPath);
                    // Empty URL: the messenger is unhooked and disposed. mstrFOX_CENTRAL_BASE_URL
                    // is now empty too, so the next non-empty read counts as a change and builds a
                    // new messenger.
                    if (mstrFOX_CENTRAL_BASE_URL == "")
                    {
                        // Dispose of CServiceRPACentralMessenger object if it exists
                        if (mobjServiceRPACentralMessenger != null)
                        {
                            mobjServiceRPACentralMessenger.PreTaskEvent -= new CServiceRPACentralMessenger.PreTaskEventDelegate(HandlePreTaskEvent);
                            mobjServiceRPACentralMessenger.RestartEvent -= new CServiceRPACentralMessenger.RestartEventDelegate(ResetRPACentralURLOnRestart);
                            mobjServiceRPACentralMessenger.Dispose();
                            mobjServiceRPACentralMessenger = null;
                        }
                    }
                    else if (origionalUrl.ToUpper() != mstrFOX_CENTRAL_BASE_URL.ToUpper())
                    {
                        // Dispose of existing instance of CServiceRPACentralMessenger if it exists
                        if (mobjServiceRPACentralMessenger != null)
                        {
                            mobjServiceRPACentralMessenger.PreTaskEvent -= new CServiceRPACentralMessenger.PreTaskEventDelegate(HandlePreTaskEvent);
                            mobjServiceRPACentralMessenger.RestartEvent -= new CServiceRPACentralMessenger.RestartEventDelegate(ResetRPACentralURLOnRestart);
                            mobjServiceRPACentralMessenger.Dispose();
                            mobjServiceRPACentralMessenger = null;
                        }
                        // Changed URL, for example an empty previous value on the first call, or
                        // "abc" becoming "xyz". A change only in case, such as "abc" to "ABC",
                        // falls through to the unchanged branch instead. The old messenger is
                        // unhooked and disposed before a new one is built with the new URL and bot
                        // name.
                        if (mobjServiceRPACentralMessenger == null)
                        {
                            mobjServiceRPACentralMessenger = new CServiceRPACentralMessenger(mobjDiag, mstrFOX_CENTRAL_BASE_URL, mstrRPA_CENTRAL_BOTNAME);
                            mobjServiceRPACentralMessenger.PreTaskEvent += new CServiceRPACentralMessenger.PreTaskEventDelegate(HandlePreTaskEvent);
                            mobjServiceRPACentralMessenger.RestartEvent += new CServiceRPACentralMessenger.RestartEventDelegate(ResetRPACentralURLOnRestart);
                            // The new messenger starts with run state Unknown. Its handlers are
                            // attached before StartConnection, so the form is subscribed from the
                            // moment the connection starts.
                            mobjServiceRPACentralMessenger.RPACentralWorkItemRunState = genmRPACentralWorkItemRunState.Unknown;
                            // Start CServiceRPACentralMessenger - connects to RPA Central
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bef -> mobjServiceRPACentralMessenger.StartConnection(" + mstrFOX_CENTRAL_BASE_URL + ")", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                                    mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bef -> mobjServiceRPACentralMessenger.RPACentralWorkItemRunState -> " + mobjServiceRPACentralMessenger.RPACentralWorkItemRunState.ToString(), 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                                }
                            }
                            try
                            {
                                // An exception from StartConnection is traced and swallowed here,
                                // so the rest of the branch still runs; blnStarted then stays
                                // false.
                                blnStarted = mobjServiceRPACentralMessenger.StartConnection();
                            }
                            catch (Exception ex)
                            {
                                if (mobjDiag != null)
                                {
                                    if (mobjDiag.IsTraceOn)
                                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                                }
                            }
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)
                                    mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Aft -> mobjServiceRPACentralMessenger.StartConnection(" + mstrFOX_CENTRAL_BASE_URL + ") -> Connected -> " + blnStarted.ToString(), 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                            }
                            // mstrConnectionStatus becomes "Connected" whatever StartConnection
                            // returned; blnStarted only appears in the trace.
                            mstrConnectionStatus = "Connected";
                        }
                    }
                    else
                    {
                        // Same URL: only an existing messenger that reports IsConnected as false
                        // is restarted. If the messenger is null here, the else branch only writes
                        // a trace line and nothing is built.
                        if (mobjServiceRPACentralMessenger != null && !mobjServiceRPACentralMessenger.IsConnected)
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bef -> mobjServiceRPACentralMessenger.StartConnection(" + mstrFOX_CENTRAL_BASE_URL + ")", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                            }
                            try
                            {
                                blnStarted = mobjServiceRPACentralMessenger.StartConnection();
                            }
                            catch (Exception ex)
                            {
                                if (mobjDiag != null)
                                {
                                    if (mobjDiag.IsTraceOn)
                                    mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                                }
                            }
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Aft -> mobjServiceRPACentralMessenger.StartConnection(" + mstrFOX_CENTRAL_BASE_URL + ") -> Connected -> " + blnStarted.ToString(), 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                            }
                            mstrConnectionStatus = "Connected";
                        }
                        else
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "RPAStarter is already Connected to RPA Central", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)
                                       mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                    }
                }
                finally
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn) mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                    }
                }
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                                   mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// Asks the bot for its run state with code 200 and a 10 second wait. The sentinel is
        /// stored first, and a 300 reply handled by HandleBotMessage replaces it with the bot's
        /// state. The caller therefore tells "no answer" from any real state by comparing
        /// mstrBotRunState with mstrNO_BOT_STATUS_REPLY.
        /// </summary>
        private void GetBotRunState()
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            try
            {
                
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
                mstrBotRunState = mstrNO_BOT_STATUS_REPLY;
                // The request goes to the pipe "LISTENERBOT" + mintCurrentRunningProcess; at
                // start-up that id is still 0.
                if (SendMsgToBot(genmRPACPipeCommands.AskBotForRunStatus, 10))
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Request for Bot run state was sent Succssfully", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                    }
                }
                else
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Request for Bot run state was NOT sent Succssfully", 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                    }
                }
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "BotStatus result from GetBotStatus -> " + mstrBotRunState, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                }
             
            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// Maps the leading numeric code of a pipe message to its genmRPACPipeCommands value. It
        /// returns Unknown for an unrecognised code, and also for a null message because that
        /// exception is caught. The split treats '&lt;', '|' and '&gt;' as separate delimiters, so
        /// element 0 is the text before the first of them. For example, "300&lt;|||&gt;S" gives
        /// "300", a bare "205" gives "205", and an empty message gives "", which maps to Unknown.
        /// </summary>
        private genmRPACPipeCommands GetEnumFromMsgString( string strMessage)
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            genmRPACPipeCommands venmRPACCommand = genmRPACPipeCommands.Unknown;
            try
            {
                
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
                // Parse the Message for extra data in the message 
                string[] aryMsg = strMessage.Split("<|||>".ToCharArray());
                if (aryMsg[0] == "200")
                {
                    venmRPACCommand = genmRPACPipeCommands.AskBotForRunStatus;
                }
                else if (aryMsg[0] == "202")
                {
                    venmRPACCommand = genmRPACPipeCommands.AskBotIfConnectedToRPAC;
                }
                else if (aryMsg[0] == "203")
                {
                    venmRPACCommand = genmRPACPipeCommands.BotIsConnectedToRPAC;
                }
                else if (aryMsg[0] == "206")
                {
                    venmRPACCommand = genmRPACPipeCommands.StarterTaskInProgress;
                }
                else if (aryMsg[0] == "205")
                {
                    venmRPACCommand = genmRPACPipeCommands.StarterTaskCompleted;
                }
                else if (aryMsg[0] == "207")
                {
                    venmRPACCommand = genmRPACPipeCommands.StarterTaskFail;
                }
                else if (aryMsg[0] == "300")
                {
                    venmRPACCommand = genmRPACPipeCommands.ReplyToBotStatusRequest;
                }
                else if (aryMsg[0] == "302")
                {
                    venmRPACCommand = genmRPACPipeCommands.ReplyToAskIsBotConnected;
                }
                else if (aryMsg[0] == "303")
                {
                    venmRPACCommand = genmRPACPipeCommands.ReplyToBotWasToldToConnect;
                }
                else if (aryMsg[0] == "306")
                {
                    venmRPACCommand = genmRPACPipeCommands.StarterConnected;
                }
                else if (aryMsg[0] == "305")
                {
                    venmRPACCommand = genmRPACPipeCommands.StarterDisconnected;
                }
                else if (aryMsg[0] == "307")
                {
                    venmRPACCommand = genmRPACPipeCommands.ReplyWorkItemStatusRequest;
                }
                else if (aryMsg[0] == "100")
                {
                    venmRPACCommand = genmRPACPipeCommands.CloseStarter;
                }
                else if (aryMsg[0] == "204")
                {
                    venmRPACCommand = genmRPACPipeCommands.sendCurrentProcessId;
                }
                else if (aryMsg[0] == "204")
                {
                    venmRPACCommand = genmRPACPipeCommands.SendCurrentProcessId;
                }
                else
                {
                    // Unrecognised codes are only traced; the caller's switch then takes its
                    // default branch.
                    if ((mobjDiag != null))
                    {
                        if (mobjDiag.IsTraceOn)
                            mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Unknown genmRPACPipeCommands to Message ->" + strMessage, 0, 0, false, genmTraceLineColor.RegularTrace,true,false,mintThreadID);
                    }
                }
                return venmRPACCommand;

            }
            catch(Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
                return venmRPACCommand;
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// The reverse of GetEnumFromMsgString for the commands this starter sends or answers with.
        /// It also produces reply codes 308 and 309, which GetEnumFromMsgString does not decode.
        /// Any other command, including Unknown, yields an empty string and a trace line.
        /// </summary>
        private string GetMsgStringFromEnum( genmRPACPipeCommands venmRPACCommand)
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            string strMessage = string.Empty;
            try
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
                switch (venmRPACCommand)
                {
                    case genmRPACPipeCommands.AskBotForRunStatus:
                        strMessage = "200";
                        break;
                    case genmRPACPipeCommands.AskBotIfConnectedToRPAC:
                        strMessage = "202";
                        break;
                    case genmRPACPipeCommands.BotIsConnectedToRPAC:
                        strMessage = "203";
                        break;
                    case genmRPACPipeCommands.StarterTaskInProgress:
                        strMessage = "206";
                        break;
                    case genmRPACPipeCommands.StarterTaskCompleted:
                        strMessage = "205";
                        break;
                    case genmRPACPipeCommands.StarterTaskFail:
                        strMessage = "207";
                        break;
                    case genmRPACPipeCommands.ReplyToBotStatusRequest:
                        strMessage = "300";
                        break;
                    case genmRPACPipeCommands.ReplyToAskIsBotConnected:
                        strMessage = "302";
                        break;
                    case genmRPACPipeCommands.ReplyToBotWasToldToConnect:
                        strMessage = "303";
                        break;
                    case genmRPACPipeCommands.StarterConnected:
                        strMessage = "306";
                        break;
                    case genmRPACPipeCommands.StarterDisconnected:
                        strMessage = "305";
                        break;
                    case genmRPACPipeCommands.ReplyWorkItemStatusRequest:
                        strMessage = "307";
                        break;
                    case genmRPACPipeCommands.ReplyToStarterTaskInProgress :
                        strMessage = "308";
                        break;
                    case genmRPACPipeCommands.ReplyToStarterTaskFail:
                        strMessage = "309";
                        break;
                    // Both spellings of the process id command encode as 204. When decoding,
                    // GetEnumFromMsgString returns the lower-case one, which HandleBotMessage
                    // treats as the request and answers with the other.
                    case genmRPACPipeCommands.sendCurrentProcessId:
                        strMessage = "204";
                        break;
                    case genmRPACPipeCommands.SendCurrentProcessId:
                        strMessage = "204";
                        break;
                    default:
                        if (mobjDiag != null)
                        {
                            if(mobjDiag.IsTraceOn)
                            mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Unknown Message to genmRPACPipeCommands ->" + venmRPACCommand.ToString(), 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                        }
                        break;
                }
                // Returns "" for unmapped commands and also when an exception was caught.
                return strMessage;
            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
                return strMessage;
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// Single dispatcher for pipe traffic. It runs when the listening pipe raises PipeMessage,
        /// and SendMsgToBot also calls it with the reply to an outgoing request. Replies (300, 302,
        /// 303) update the state fields, while requests (206, 205, 202, 207, 100, 204) are answered
        /// through ReplyToBot. Fields after the code are read by index from a split on the whole
        /// "&lt;|||&gt;" separator. A message with too few fields throws IndexOutOfRangeException,
        /// which the outer catch traces, and the rest of that case does not run.
        /// </summary>
        private void HandleBotMessage(string strMessage)
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            genmRPACPipeCommands venmCommand = genmRPACPipeCommands.Unknown;
            try
            {
                
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "***Recieved Message from bot -> " + strMessage, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                    }
                }
                // Parse out the command as it always comes prepended with the command Number and could have extra parameters on the end 
                venmCommand = GetEnumFromMsgString(strMessage);
                switch (venmCommand)
                {
                    // Reply to a 200 request, e.g. "300<|||>S<|||>201<|||>D". Field 1 becomes
                    // mstrBotRunState, replacing the sentinel GetBotRunState set. Field 3 is read
                    // into mstrBotDetail only when field 2 is "201", so at least three fields are
                    // always required.
                    case genmRPACPipeCommands.ReplyToBotStatusRequest:
                        string[] aryResultParser = strMessage.Split(new string[] { "<|||>" },StringSplitOptions.None);
                        mstrBotRunState = aryResultParser[1];
                        if (aryResultParser[2] == "201")
                        {
                            // Exception only
                            mstrBotDetail = aryResultParser[3];
                        }
                        if (mobjDiag != null)
                        {
                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot has returned the Bots run state mobjBotRunState.BotRunState -> " + mstrBotRunState + " mobjBotRunState.BotRunState_Detail -> " + mstrBotDetail, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                        }
                        // Marks the exchange as answered for callers that read
                        // mstrStarterToBotResult.
                        mstrStarterToBotResult = "SUCCESS";
                        break;
                    // Reply to a 206 request. "303<|||>Connected<|||>4321" records "Connected" and
                    // sets mintCurrentRunningProcess to 4321, which sends later SendMsgToBot calls
                    // to "LISTENERBOT4321". A non-numeric third field leaves the id at 0, because
                    // TryParse writes 0 on failure. Any status other than "Connected" also resets
                    // the id to 0, and with only two fields the id keeps its previous value.
                    case genmRPACPipeCommands.ReplyToBotWasToldToConnect:
                        aryResultParser = strMessage.Split(new string[] { "<|||>" },StringSplitOptions.None);
                        mstrStarterToBotResult = aryResultParser[1];
                        if (mstrStarterToBotResult == "Connected")
                        {
                            if (aryResultParser.Length == 3)
                            {
                                if (Int32.TryParse(aryResultParser[2], out mintCurrentRunningProcess))
                                {
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot has replied Connected to RPAC and returned a process Id -> " + mintCurrentRunningProcess, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                }
                                else
                                {
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot has replied Connected to RPAC and Try pares FAILED returned a process Id -> " + mintCurrentRunningProcess, 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                }
                            }
                            else
                            {
                                if (mobjDiag != null)
                                {
                                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot has replied Connected to RPAC aryResultParser.Length NOT EQUAL 3 -> " + mintCurrentRunningProcess, 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                }
                            }
                        }
                        else
                        {
                            mintCurrentRunningProcess = 0;
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot has replied NOT Connected to RPAC -> " + mintCurrentRunningProcess, 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                        }
                        if (mobjDiag != null)
                        {
                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot has replied with results of attempt to Connect to RPAC -> " + mstrStarterToBotResult, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                        }
                        break;
                    // Reply to a 202 request. It has the same layout and process id handling as
                    // the 303 case above, with field 1 giving the bot's connection state.
                    case genmRPACPipeCommands.ReplyToAskIsBotConnected:
                        aryResultParser = strMessage.Split(new string[] { "<|||>" },StringSplitOptions.None);
                        mstrStarterToBotResult = aryResultParser[1];
                        if (mstrStarterToBotResult == "Connected")
                        {
                            if (aryResultParser.Length == 3)
                            {
                                if (Int32.TryParse(aryResultParser[2], out mintCurrentRunningProcess))
                                {
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot has replied Connected to RPAC and returned a process Id -> " + mintCurrentRunningProcess, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                }
                                else
                                {
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot has replied Connected to RPAC and Try pares FAILED returned a process Id -> " + mintCurrentRunningProcess, 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                }
                            }
                            else
                            {
                                if (mobjDiag != null)
                                {
                                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot has replied Connected to RPAC aryResultParser.Length NOT EQUAL 3 -> " + mintCurrentRunningProcess, 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                }
                            }
                        }
                        else
                        {
                            mintCurrentRunningProcess = 0;
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot has replied NOT Connected to RPAC -> " + mintCurrentRunningProcess, 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                        }
                        if (mobjDiag != null)
                        {
                            if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot has replied with Bot connection state to RPAC strStatus -> " + mstrStarterToBotResult, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                        }
                        break;
                    // Request from a bot asking the starter to take over the RPA Central
                    // connection, e.g. "206<|||>T", whose tag T is kept in
                    // mstrDisconnectStatusTag. The starter reconnects only if it had marked itself
                    // "NotConnected". It does so through the existing messenger, using
                    // StartConnectionWithState and that tag, or through a full
                    // ConnectToRPACAndAwaitPreTask when no messenger exists. Either way it answers
                    // "306<|||>SUCCESS".
                    case genmRPACPipeCommands.StarterTaskInProgress:
                        aryResultParser = strMessage.Split(new string[] { "<|||>" },StringSplitOptions.None);
                        mstrDisconnectStatusTag = aryResultParser[1];
                        try
                        {
                           if (mstrConnectionStatus == "NotConnected")
                           {
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bef Request for Starter to Connect call mobjServiceRPACentralMessenger.ChangeConnectionAsync(genmRPAClientCommand.StartConnectionWithState, " + mstrDisconnectStatusTag + ") Starter is not Connected ATTEMPT to Connect!", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                    if (mobjServiceRPACentralMessenger != null)
                                    {
                                        if (mobjDiag != null)
                                        {
                                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "mobjServiceRPACentralMessenger is something call mobjServiceRPACentralMessenger.ChangeConnectionAsync(genmRPAClientCommand.StartConnectionWithState, " + mstrDisconnectStatusTag + ") Starter is not Connected ATTEMPT to Connect!", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                        }
                                        // The result of ChangeConnectionAsync is not checked here;
                                        // the trace after it marks the state as not verified.
                                        mobjServiceRPACentralMessenger.ChangeConnectionAsync(genmRPAClientCommand.StartConnectionWithState, mstrDisconnectStatusTag);
                                    }
                                    else
                                    {
                                        if (mobjDiag != null)
                                        {
                                            if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "mobjServiceRPACentralMessenger is null call ConnectToRPACAndAwaitPreTask()", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                        }
                                        this.ConnectToRPACAndAwaitPreTask();
                                    }
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Aft Call mobjServiceRPACentralMessenger.ChangeConnectionAsync(genmRPAClientCommand.StartConnectionWithState, " + mstrDisconnectStatusTag + ") mstrConnectionStatus -> " + mstrConnectionStatus + " Not verified", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                    if (ReplyToBot(genmRPACPipeCommands.StarterConnected))
                                    {
                                        if (mobjDiag != null)
                                        {
                                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Reply for CONNECT was sent successful ", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                        }
                                    }
                                    else
                                    {
                                        if (mobjDiag != null)
                                        {
                                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Reply for CONNECT was Failed to send ", 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                        }
                                    }
                                }
                                else
                                {
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Request for Starter to Connect is NOT necessary alrady connected, Reply SUCCESS!", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                    if (ReplyToBot(genmRPACPipeCommands.StarterConnected))
                                    {
                                        if (mobjDiag != null)
                                        {
                                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Reply for CONNECT was sent successful ", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                        }
                                    }
                                    else
                                    {
                                        if (mobjDiag != null)
                                        {
                                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Reply for CONNECT was Failed to send ", 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                        }
                                    }
                                }
                                // No matter what reply we are connected now
                                mstrConnectionStatus = "Connected";
                                // The bot has given up the connection, so later sends go to
                                // "LISTENERBOT0" until a new bot id is learned.
                                mintCurrentRunningProcess = 0;
                        }
                        catch (Exception ex)
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                            }
                            // If any step of the takeover throws, the starter answers
                            // "309<|||>FAIL" instead and still clears the bot process id;
                            // mstrConnectionStatus keeps its previous value.
                            if (ReplyToBot(genmRPACPipeCommands.ReplyToStarterTaskFail))
                            {
                                if (mobjDiag != null)
                                {
                                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Reply for CONNECT FAILED was sent successful ", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                }
                            }
                            else
                            {
                                if (mobjDiag != null)
                                {
                                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Reply for CONNECT FAILED, Failed to send ", 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                }
                            }
                            mintCurrentRunningProcess = 0;
                        }
                        break;
                    // The bot has finished its task. The starter takes the current status tag from
                    // the messenger's client, stops its own connection and marks itself
                    // "NotConnected". It then answers "305<|||>SUCCESS<|||>" plus that tag, so the
                    // bot can carry on with the same state. With no messenger it still answers
                    // 305, carrying whatever tag it last held.
                    case genmRPACPipeCommands.StarterTaskCompleted:
                        try
                        {
                                if (mobjServiceRPACentralMessenger != null)
                                {
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bef disconnect status tag -> " + mstrDisconnectStatusTag, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                    mstrDisconnectStatusTag = mobjServiceRPACentralMessenger.RPAClient.StatusTag;
                                    mobjServiceRPACentralMessenger.ChangeConnectionAsync(genmRPAClientCommand.Stop, string.Empty);
                                    // From here on, a bot's 206 request makes the starter
                                    // reconnect, because that path checks for "NotConnected".
                                    mstrConnectionStatus = "NotConnected";
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bef disconnect status tag -> " + mstrDisconnectStatusTag, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                }
                                if (ReplyToBot(genmRPACPipeCommands.StarterDisconnected))
                                {
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Reply was successful tag -> " + mstrDisconnectStatusTag, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                }
                                else
                                {
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "reply FAILED tag -> " + mstrDisconnectStatusTag, 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                }
                         }
                         catch (Exception ex)
                         {
                                if (mobjDiag != null)
                                {
                                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                                }
                                // If stopping throws, the bot gets "308<|||>FAIL" instead.
                                if (ReplyToBot(genmRPACPipeCommands.ReplyToStarterTaskInProgress))
                                {
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "FAILED Reply was successful tag -> " + mstrDisconnectStatusTag, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                }
                                else
                                {
                                    if (mobjDiag != null)
                                    {
                                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "FAILED reply FAILED tag -> " + mstrDisconnectStatusTag, 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                    }
                                }
                        }
                        finally
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bef set mobjServiceRPACentralMessenger.RPACentralWorkItemRunState -> " + mobjServiceRPACentralMessenger.RPACentralWorkItemRunState.ToString(), 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                            // This finally resets the messenger's work item run state to Unknown
                            // after every 205, whether it succeeded or failed. If the messenger is
                            // null, the property access throws into the outer catch.
                            mobjServiceRPACentralMessenger.RPACentralWorkItemRunState = genmRPACentralWorkItemRunState.Unknown;
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Aft set mobjServiceRPACentralMessenger.RPACentralWorkItemRunState -> " + mobjServiceRPACentralMessenger.RPACentralWorkItemRunState.ToString(), 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                        }
                        break;
                    // A bot's query about the starter's state is answered with "302<|||>" plus
                    // mstrConnectionStatus, which may be empty if no path has set it yet.
                    case genmRPACPipeCommands.AskBotIfConnectedToRPAC:
                        try
                        {
                        if (ReplyToBot(genmRPACPipeCommands.ReplyToAskIsBotConnected))
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Reply Connection Status was successful -> " + mstrConnectionStatus, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                        }
                        else
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "FAILED Reply Connection Status  -> " + mstrConnectionStatus, 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                        }
                        }
                        catch (Exception ex)
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                            }
                        }
                        break;

                    // On a task failure report, the starter answers "307" with the instance,
                    // botflow and job ids of the last pre-task event it acted on; all three are 0
                    // if none has been handled.
                    case genmRPACPipeCommands.StarterTaskFail:
                        try
                        {
                        if (ReplyToBot(genmRPACPipeCommands.ReplyWorkItemStatusRequest))
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Reply was successful tag -> " + mstrDisconnectStatusTag, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                        }
                        else
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "reply FAILED tag -> " + mstrDisconnectStatusTag, 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                        }
                        }
                        catch (Exception ex)
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                            }
                        }
                        break;
                    // Close request, e.g. "100<|||>5": field 1 is traced as the session id and the
                    // form is closed. Without that field the index throws first and the form stays
                    // open.
                    case genmRPACPipeCommands.CloseStarter:
                        aryResultParser = strMessage.Split(new string[] { "<|||>" },StringSplitOptions.None);
                        mstrStarterToBotResult = aryResultParser[1];
                        if (mobjDiag != null)
                        {
                            if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Recieved Message from Service to Close -> " + "'" + aryResultParser[0] + "' Session Id -> " + mstrStarterToBotResult, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                        }
                        this.Close();
                        break;
                    // Answers "204<|||>" plus the bot process id the starter currently holds,
                    // which is 0 when it holds none.
                    case genmRPACPipeCommands.sendCurrentProcessId:
                        try
                        {
                        if (ReplyToBot(genmRPACPipeCommands.SendCurrentProcessId))
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Reply for Current Process id was successful ID -> " + mintCurrentRunningProcess, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                        }
                        else
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "reply FAILED Current Process id -> " + mintCurrentRunningProcess, 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                        }
                        }
                        catch (Exception ex)
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                            }
                        }
                        break;
                    default:
                        if (mobjDiag != null)
                        {
                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Invalid genmRPACPipeCommands -> " + venmCommand.ToString() + " strMessage -> " + strMessage, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                        }
                        break;
                }
            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// Takes the session id, and optionally a log folder, from the slash-separated command line
        /// and turns tracing on or off accordingly. It then uses the numeric session id to look up
        /// the login name. Two shapes are read: "&lt;program&gt; /&lt;id&gt;" and, when "STARTLOG"
        /// appears anywhere in any case, "&lt;program&gt; /&lt;id&gt; /STARTLOG /&lt;folder&gt;".
        /// In both, only the positions of the slashes matter.
        /// </summary>
        private void Init_Form_FromCmdLineArgs()
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            int intPos = 0 ;
            int intPos2 = 0;
            string strLogFilePath = string.Empty;
            try
            {
                // The program's name and its arguments: the path Mono puts first holds slashes.
                mstrCommand = AppDomain.CurrentDomain.FriendlyName + " " + string.Join(" ", Environment.GetCommandLineArgs(), 1, Environment.GetCommandLineArgs().Length - 1);
                if (!string.IsNullOrWhiteSpace(mstrCommand))
                {
                    // First split off the command
                    intPos = mstrCommand.IndexOf("/");
                    // If there is no slash (IndexOf returns -1) or the slash is at position 0,
                    // there is no argument to read. Close is called, and the method still goes on
                    // with the position it found.
                    if (intPos <= 0)
                    {
                        this.Close();
                    }
                    // Find the exe path to FTWS to ensure app still open & start if not
                    mstrRPAExePath = AppDomain.CurrentDomain.BaseDirectory + mstrRPA_EXE_NAME; 
                    // Log mode, traced with "RPAStarter.exe /5 /STARTLOG /C:\Logs". The first
                    // slash is at 15 and the next at 18, so Substring(16, 2) trimmed gives session
                    // "5". The third slash is at 28, and everything after it, "C:\Logs", becomes
                    // the log folder.
                    if (mstrCommand.ToUpper().Contains("STARTLOG"))
                    {
                        intPos2 = mstrCommand.IndexOf("/", intPos + 1);
                        mstrSessionID = mstrCommand.Substring(intPos + 1, intPos2 - intPos - 1 ).Trim();
                        // now find the session id, often login is after this parameter but we want SessId.
                        intPos = intPos2;
                        intPos2 = mstrCommand.IndexOf("/", intPos + 1);
                        // The log file name joins the session id and a timestamp in yyMMdd_hhmmss
                        // format, where hh is the 12-hour clock. Session 5 therefore writes
                        // RPAStarterLog_5_<timestamp>.txt inside the given folder.
                        strLogFilePath = Path.Combine(mstrCommand.Substring(intPos2 + 1).Trim(), "RPAStarterLog_" + mstrSessionID + "_" + DateTime.Now.ToString("yyMMdd_hhmmss") + ".txt" );
                        if (mobjDiag != null)
                        {
                            // Only this log branch switches tracing on; the other branches below
                            // switch it off.
                            mobjDiag.IsTraceOn = true;
                            mobjDiag.SilentMode = true;
                            mobjDiag.StartTrace(false, ref strLogFilePath, true);
                        }
                        if (mobjDiag != null)
                        {
                            if (mobjDiag.IsTraceOn)
                            {
                                mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Login -> '" + mstrSessionID + "'", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                                mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "mstrSessionID -> '" + mstrSessionID + "'", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                                mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "mstrCommand -> '" + mstrCommand, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                                mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "strLogFilePath -> '" + strLogFilePath + "'", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                            }
                        }
                        // Get the session id to be used to find out the users name
                        if (!Int32.TryParse(mstrSessionID, out mintSessionID))
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Invalid Session Id mstrSessionID -> '" + mstrSessionID + "'", 0, 0, true, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                            }
                            // A non-numeric session id in log mode is traced and Close is called;
                            // mintSessionID is then 0.
                            this.Close();
                        }
                    }
                    else
                    {
                        // Plain mode: everything after the first slash is the session id, so
                        // "RPAStarter.exe /5" gives "5". A non-numeric value leads to a Close call
                        // and leaves mintSessionID at 0.
                        mstrSessionID = mstrCommand.Substring(intPos + 1).Trim();
                        //  Possiblle Login name from pre 10.2 client without a session, fi so close and error
                        if (!Int32.TryParse(mstrSessionID, out mintSessionID))
                        {
                           this.Close();
                        }
                        // Get the session id to be used to find out the users name
                        if (!Int32.TryParse(mstrSessionID, out mintSessionID))
                        {
                            this.Close();
                        }
                        mobjDiag.IsTraceOn = false;
                    }
                }
                else
                {
                    // An empty or whitespace-only command line turns tracing off and leaves the
                    // session id empty.
                    if (mobjDiag != null) mobjDiag.IsTraceOn = false;
                }

                if (mobjApplicationLoad != null)
                {
                    string strAppKey = string.Empty;
                    string strLogin = string.Empty;
                    // Looks up the login for mintSessionID, which is 0 if parsing failed. The name
                    // is kept only when the call returns true.
                    if (mobjApplicationLoad.GetSessionUserName(mintSessionID, ref strLogin, ref strAppKey))
                    {
                        mstrUserName = strLogin;
                        if (mobjDiag != null)
                        {
                            if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Login User name-> '" + mstrUserName + "'", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                        }
                    }
                    else
                    {
                        if (mobjDiag != null)
                        {
                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "mobjApplicationLoad.GetSessionUserName(" + mintSessionID.ToString() + ") FAILED!", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                        }
                    }
                }
                else
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "mobjApplicationLoad != null!", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                    }
                }


            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
            }
        }

        /// <summary>
        /// Start-up decision about who holds the RPA Central connection. If no RPA process runs in
        /// this session, the starter connects itself, and it does the same if a process gives no
        /// status reply within 10 seconds. If a process answers, the starter asks with 202 whether
        /// the bot is connected. On "NotConnected" it asks the bot to connect with 206; on anything
        /// else it leaves the connection to the bot and marks itself "NotConnected".
        /// </summary>
        private void SetCorrectConnectionToRPAC()
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            // Assume no bot has been started by anyone, so we should launch it
            try
            {
                
                if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn) mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                    }
                if (!IsRPARunning())
                {
                    // Need to start our application, but check first to see if it is running first.
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Aft -> IsRPARunning() returned False Connect to RPAC and wait for Pretask event.", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                    }
                    // The bot id is cleared before connecting, so later sends go to "LISTENERBOT0"
                    // until a bot is launched or reports its id.
                    mintCurrentRunningProcess = 0;
                    ConnectToRPACAndAwaitPreTask();
                }
                else
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "An instance of RPA is running.", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                    }
                    GetBotRunState();
                    // Only the sentinel left in place by GetBotRunState counts as no reply; any
                    // reply text, even an empty field, is treated as coming from a bot.
                    if (mstrBotRunState == mstrNO_BOT_STATUS_REPLY)
                    {
                        //  No answer for asking the bot for status, just run the connect 
                        if (mobjDiag != null)
                        {
                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "The RPA instance didn't respond to the call to GetBotRunState(). call ConnectToRPACAndAwaitPreTask()", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                        }
                        mintCurrentRunningProcess = 0;
                        ConnectToRPACAndAwaitPreTask();
                    }
                    else
                    {
                        // Assume Bot is being run we can ask it to connect to RPA Central
                        if (mobjDiag != null)
                        {
                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "The RPA instance is a bot Request Connection Status", 0, 0, false, genmTraceLineColor.RegularTrace,true,false,mintThreadID);
                        }
                        // Reset to unknown to clearn current state
                        if (SendMsgToBot(genmRPACPipeCommands.AskBotIfConnectedToRPAC))
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Request for Bot connection Status was sent Succssfully", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                        }
                        else
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Request for Bot connection status was NOT sent Succssfully", 0, 0, true, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                        }
                        // mstrStarterToBotResult now holds field 1 of the 302 reply. If the send
                        // threw it holds "***unknown***", which is not "NotConnected" and so leads
                        // to the else branch.
                        if (mstrStarterToBotResult == "NotConnected")
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "The bot is not connected, attempt to connect", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }

                            // Need to ask the Bot to connect
                            this.AskBotToConnectToRPAC();
                            // After the 206 request, "***unknown***" (no reply) or any result
                            // containing "FAIL" means the bot did not take the connection, so the
                            // starter connects itself. Any other answer means the bot connected,
                            // and the starter marks itself "NotConnected".
                            if ((mstrStarterToBotResult == "***unknown***") || (mstrStarterToBotResult.Contains("FAIL")))
                            {
                                // We need to assume the Bot exe is not running. meaning this is a running Foxpro 6 task that was executed before so even if we started foxtrot and this instance the thread will access the FTSessionControl.cfg and see the connection is not NotConnected
                                if (mobjDiag != null)
                                {
                                    if (mobjDiag.IsTraceOn)
                                    {
                                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Aft AskBotToConnectToRPAC() Bot failed to respond, Must assume it is a running NON Bot exe", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Set the connection status to Not connected then attempt to Connect and wiat for Pretask", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                                    }
                                }
                                mstrConnectionStatus = "Connected";
                                mintCurrentRunningProcess = 0;
                                ConnectToRPACAndAwaitPreTask();
                            }
                            else
                            {
                                if (mobjDiag != null)
                                {
                                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot CONNECTED to RPAC successful.", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                                }
                                mstrConnectionStatus = "NotConnected";
                            }
                        }
                        else
                        {
                            if (mobjDiag != null)
                            {
                                if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot is connected and Starter is not, perfect.", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                            }
                            // The bot already reported a connection, so the starter stays out of
                            // RPA Central; a later 206 from the bot will make it connect.
                            mstrConnectionStatus = "NotConnected";

                        }
                    }
                }
            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// Reports whether any process returned for the RPA executable's name runs in this
        /// process's Windows session or has a main window title starting with a fixed bot prefix.
        /// It writes the id of a matching process into intBotProcID and leaves the ref value
        /// unchanged when nothing matches. A failed process lookup returns false.
        /// </summary>
        private bool IsBotRunning( ref int intBotProcID)
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            Process[] localByName = null;
            bool blnIsRunning = false;
            try
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
                try
                {
                    localByName = new CWin32APIHelper().GetProcessesByName("Foxtrot");
                }
                catch (Exception expected)
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                    }
                    if(mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                    }
                    return blnIsRunning;
                }
                // Every match overwrites intBotProcID, so with several matches the last one in the
                // returned order wins.
                foreach (Process current in localByName)
                {
                    // The title test applies whatever the session, so a matching process in
                    // another session also counts.
                    if (current.SessionId == Process.GetCurrentProcess().SessionId || current.MainWindowTitle.StartsWith(" Cytemex Bot") )
                    {
                        blnIsRunning = true;
                        intBotProcID = current.Id;
                        
                        if (mobjDiag != null)
                        {
                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Found a running RPA Bot processId [" + current.Id.ToString() + "] in Session '" + mintSessionID + "'", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                        }

                    }
                }
                return blnIsRunning;


            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
                blnIsRunning = false;
                return blnIsRunning;
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// Runs the same process search as IsBotRunning, but matches on this process's session id
        /// alone and reports no process id. If the lookup throws, localByName stays null, the loop
        /// throws, and the outer catch returns false.
        /// </summary>
        private bool IsRPARunning()
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            Process[] localByName = null;
            bool blnIsRunning = false;
            try
            {
                
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(),0,genmTraceLineColor.RegularTrace,intThreadID);
                }
                try
                {
                    localByName = new CWin32APIHelper().GetProcessesByName("Foxtrot");
                }
                catch (Exception expected)
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                    }
                }
                finally
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                    }
                }
                foreach (Process current in localByName)
                {
                    // Unlike IsBotRunning, there is no window title test here.
                    if (current.SessionId == Process.GetCurrentProcess().SessionId)
                    {
                        blnIsRunning = true;
                        if (mobjDiag != null)
                        {
                            if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Found a running Foxtrot processId [" + current.Id.ToString() + "] in Session '" + mintSessionID + "'", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                        }

                    }
                }
                return blnIsRunning;


            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
                blnIsRunning = false;
                return blnIsRunning;
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// Overrides the designer values so the form never shows. It gets a 1 by 1 client area at
        /// -20000, -20000 with a manual start position, no border or control box, and no taskbar
        /// entry or icon, and it is minimised and hidden. It runs before mobjDiag is created, so
        /// its trace calls do nothing.
        /// </summary>
        private void ManuallySetFormProperties()
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            try
            {
                
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
                this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
                this.AutoScaleMode = AutoScaleMode.Font;
                this.BackColor = System.Drawing.SystemColors.Control;
                this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                this.ClientSize = new System.Drawing.Size(1, 1);
                this.ControlBox = false;
                this.ForeColor = System.Drawing.SystemColors.ControlText;
                this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
                this.Location = new System.Drawing.Point(-20000,-20000);
                this.Name = "frmRPAStarter";
                this.ShowIcon = false;
                this.ShowInTaskbar = false;
                this.StartPosition = FormStartPosition.Manual;
                TransparencyKey = System.Drawing.Color.Transparent;
                this.WindowState = FormWindowState.Minimized;
                this.Visible = false;

            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                        mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// Callback from CRPACConnChecker's SetRPACConnection event. If IsBotRunning finds a bot
        /// process, the bot is left to reconnect on its own. Otherwise the starter re-reads its
        /// configuration and connects through ConnectToRPACAndAwaitPreTask, which also picks up a
        /// URL changed by ResetRPACentralURLOnRestart.
        /// </summary>
        private void ReestablishCorrectConnection()
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            int intBotID = 0;
            try
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
                // A call that arrives while an earlier one is still inside returns straight away
                // without touching the connection.
                if (mblnConnectionTestInProgress)
                {
                    return;
                }
                mblnConnectionTestInProgress = true;
                if (IsBotRunning(ref intBotID))
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot is running and will reconnect itself.", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                    }
                }
                else
                {
                    this.ConnectToRPACAndAwaitPreTask();
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bot is NOT running. Connect RPA Stater to RPA Central.", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                    }
                }
                // The flag is cleared on both the normal path and the exception path. The early
                // return above leaves it set, because it belongs to the call that is still
                // running.
                mblnConnectionTestInProgress = false;
            }
            catch (Exception expected)
            {
                mblnConnectionTestInProgress = false;
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// Sends one command to the bot's pipe "LISTENERBOT" + mintCurrentRunningProcess through a
        /// new CPipeClient and passes the returned text straight to HandleBotMessage, so the
        /// reply's effects on the shared fields are in place when this returns. The result is true
        /// when Send returned, whatever the reply said, and false when anything threw. Messages
        /// sent this way carry only the code, with no "&lt;|||&gt;" fields.
        /// </summary>
        private bool SendMsgToBot( genmRPACPipeCommands venmCommand, int intMaxWaitInSecs = 0)
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            int intTimeOut = 0;
            string strMessage = string.Empty;
            bool bCommandExcuted = false;
            CPipeClient myClient = new CPipeClient( mobjDiag);
            try
            {
                
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
                // Reset before sending, so a failed or unanswered send leaves "***unknown***" for
                // the caller to test.
                mstrStarterToBotResult = "***unknown***";
                strMessage = GetMsgStringFromEnum(venmCommand);
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bef Execute Command -> " + venmCommand.ToString() + " String Message -> " + strMessage, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                }
                // Wait time: 0, the default, becomes 5000 ms; otherwise seconds are converted, so
                // 2 becomes 2000 ms for the 206 request and 10 becomes 10000 ms for the 200
                // request.
                if (intMaxWaitInSecs == 0)
                {
                    //  Default, 1000 is 1 sec so use a 5 sec time out
                    intTimeOut = 5000;
                }
                else
                {
                    // User set the time out limit, convert seconds to milli
                    intTimeOut = intMaxWaitInSecs * 1000;
                }
                string strReply = string.Empty;
                strReply = myClient.Send(strMessage, "LISTENERBOT" + mintCurrentRunningProcess.ToString(), intTimeOut, 1000);
                // An empty reply decodes to Unknown and only reaches HandleBotMessage's default
                // trace line.
                this.HandleBotMessage(strReply);
                bCommandExcuted = true;
            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
                return bCommandExcuted;
            }
            finally
            {
                myClient = null;
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
            return bCommandExcuted;
        }

        /// <summary>
        /// Writes a reply through the listening pipe's Reply as a code plus a payload. 305 adds
        /// SUCCESS and the disconnect tag, 308 and 309 add FAIL, 306 adds SUCCESS, and 307 adds the
        /// instance, botflow and job ids. 302 adds mstrConnectionStatus, 204 adds the bot process
        /// id, and other commands go out as the bare code. Returns false when building or writing
        /// the reply threw.
        /// </summary>
        private bool ReplyToBot( genmRPACPipeCommands venmCommand)
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            string strResponse = string.Empty;
            bool bCommandExcuted = false;
            try
            {
                
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
                // Reset here as well, so a reply sent from inside HandleBotMessage clears any
                // result an earlier exchange left behind.
                mstrStarterToBotResult = "***unknown***";
                strResponse = GetMsgStringFromEnum(venmCommand);
 
                if (venmCommand == genmRPACPipeCommands.StarterDisconnected)
                {
                    // For example, tag "T" gives "305<|||>SUCCESS<|||>T".
                    strResponse = strResponse + "<|||>SUCCESS<|||>" + mstrDisconnectStatusTag;
                }
                else if (venmCommand == genmRPACPipeCommands.ReplyToStarterTaskInProgress)
                {
                    strResponse = strResponse + "<|||>" + "FAIL";
                }
                else if (venmCommand == genmRPACPipeCommands.ReplyToStarterTaskFail)
                {
                    strResponse = strResponse + "<|||>" + "FAIL";
                }
                else if (venmCommand == genmRPACPipeCommands.StarterConnected)
                {
                    strResponse = strResponse + "<|||>SUCCESS";
                }
                else if (venmCommand == genmRPACPipeCommands.ReplyWorkItemStatusRequest)
                {
                    // For example, ids 11, 22 and 33 give "307<|||>11<|||>22<|||>33"; all three
                    // are 0 until HandlePreTaskEvent launches a bot.
                    strResponse = strResponse + "<|||>" + mintInstanceID.ToString() + "<|||>" + mintBotflowID.ToString() + "<|||>" + mintJobID.ToString();
                }
                else if (venmCommand == genmRPACPipeCommands.ReplyToAskIsBotConnected)
                {
                    strResponse = strResponse + "<|||>" + mstrConnectionStatus ;
                }
                else if (venmCommand == genmRPACPipeCommands.SendCurrentProcessId)
                {
                    strResponse = strResponse + "<|||>" + mintCurrentRunningProcess.ToString();
                }
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bef Execute Command -> " + venmCommand.ToString() + " String Message -> " + strResponse, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                }
                mobjBotToStarterPipe.Reply(strResponse);
                bCommandExcuted = true;

            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
                return bCommandExcuted;
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
            return bCommandExcuted;
        }

        /// <summary>
        /// Only writes a trace line naming the session; the releasing of resources happens in
        /// Dispose.
        /// </summary>
        private void frmRPAStarter_FormClosing(object sender, FormClosingEventArgs e)
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            try
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Session " + mstrSessionID + "Loging out", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, intThreadID);
                }
            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, -1);
                }
            }
        }

        /// <summary>
        /// Handler for the messenger's PreTaskEvent. When IsBotRunning finds no bot, it stores the
        /// three ids, calls InvokeJobInstancePreTaskStarted with the instance id and launches the
        /// RPA executable in bot mode. When a bot is already present it only writes a trace line,
        /// leaving the stored ids and process id as they were.
        /// </summary>
        private void HandlePreTaskEvent(int intInstanceID, int intBotflowID,int intJobId)
        {
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            string strCommand = string.Empty;
            int intBotID = 0;
            try
            {
                
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceEnter(MethodInfo.GetCurrentMethod(),0,genmTraceLineColor.RegularTrace,intThreadID);
                }
                if( ! IsBotRunning(ref intBotID))
                {
                    mintInstanceID = intInstanceID;
                    mintBotflowID = intBotflowID;
                    mintJobID = intJobId;
                    mobjServiceRPACentralMessenger.InvokeJobInstancePreTaskStarted(intInstanceID);

                    // Launch arguments: machine PC1 and session 5 give "/BOT /SERVER PC1
                    // /SESSIONID 5".
                    strCommand = "/BOT /SERVER " + Environment.MachineName + " /" + mstrCMDLINE_RPA_SESSIONID + " " + mstrSessionID;
                    
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bef Start Process strCommandLine -> " + strCommand + " RPAExePath -> " + mstrRPAExePath + "WorkingDirectory -> " + AppDomain.CurrentDomain.BaseDirectory, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                    }
                    Process p = new Process();
                    ProcessStartInfo start = new ProcessStartInfo();

                    start.FileName = mstrRPAExePath;
                    start.Arguments = strCommand;
                    start.UseShellExecute = true;
                    start.RedirectStandardOutput = false;
                    start.WindowStyle = ProcessWindowStyle.Normal;
                    // The working directory is the starter's own base directory, the same folder
                    // mstrRPAExePath points into.
                    start.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory;
                    p.StartInfo = start;
                    p.Start();
                    // The new process id becomes the pipe target, so SendMsgToBot will address
                    // "LISTENERBOT" plus this id.
                    mintCurrentRunningProcess = p.Id;
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Aft Start Process mintCurrentRunningProcess -> " + mintCurrentRunningProcess.ToString(), 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                    }
                }
                else
                {
                    if (mobjDiag != null)
                    {
                        if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "A Bot is currently running -> Process ID: " + intBotID + " -> Most likely locked up.", 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                    }
                }
            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// Called from the service when a test control message is sent to RPAStarter for it to reset its RPAC URL to the one passed in.
        /// </summary>
        /// <param name="strNewRpaHostingUrl"></param>
        public void ResetRPACentralURLOnRestart(string strNewRpaHostingUrl)
        {
            // Attached to the messenger's RestartEvent. Only the file changes here;
            // mstrFOX_CENTRAL_BASE_URL keeps its old value, so the next
            // ConnectToRPACAndAwaitPreTask sees the difference and rebuilds the messenger with the
            // new URL. A new URL that differs only in case does not count as a difference.
            int intThreadID = Thread.CurrentThread.ManagedThreadId;
            string pstrValue = string.Empty;

            try
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Bef mobjFTWin32.WritePrivateProfileString('RPACentral', URL', " + strNewRpaHostingUrl + ", " + mstrFTSessionControlPath + ") Value -> " + mstrFOX_CENTRAL_BASE_URL, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);

                }

                mobjFTWin32.WritePrivateProfileString("RPACentral", "URL", strNewRpaHostingUrl, mstrFTSessionControlPath);


                // Read back only so the trace shows what the file now holds.
                pstrValue = mobjFTWin32.GetPrivateProfileString("RPACentral", "URL", string.Empty, mstrFTSessionControlPath);
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn) mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Aft mobjFTWin32.GetPrivateProfileString(//RPACentral//, URL//, " + strNewRpaHostingUrl + ", " + mstrFTSessionControlPath + ") Value -> " + pstrValue, 0, 0, false, genmTraceLineColor.RegularTrace, true, false, mintThreadID);
                }

            }
            catch (Exception expected)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + expected.ToString() + "]", 0, 0, true, genmTraceLineColor.Error, true, false, intThreadID);
                }
            }
            finally
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)mobjDiag.AddTraceExit(MethodInfo.GetCurrentMethod(), 0, genmTraceLineColor.RegularTrace, intThreadID);
                }
            }
        }

        /// <summary>
        /// Designer-style defaults: borderless, minimised, 10 by 10, with no taskbar entry and no
        /// controls. ManuallySetFormProperties later shrinks the window and moves it off screen.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.ClientSize = new System.Drawing.Size(10, 10);
            this.ControlBox = false;
            this.ForeColor = System.Drawing.SystemColors.ControlText;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "frmRPAStarter";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.TransparencyKey = System.Drawing.Color.Transparent;
            this.WindowState = FormWindowState.Minimized;
            this.ResumeLayout(false);
        }
    }
}
