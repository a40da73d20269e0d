' Holds the connection settings and run state of one work item for a messenger that talks to the
' central service, and handles that state's lifecycle. The constructor stores two diagnostics
' sinks and puts the work item into the copy-project state. Setting the base URL rebuilds the
' client, and ConnectToRPAClient then reads the client's status tag and hands it to
' ChangeConnectionAsync, so the URL must be set before connecting. Cancel, pause and resume
' handlers share mvenmCurrentWorkItemState: cancel and pause write it and raise events, and resume
' reads it to decide whether to start RaiseResume on another thread. Dispose closes the client and
' releases the helper objects exactly once.
Imports FOXEnum
Imports FOXDiag
Imports FoxCentral.Integration.Models
Imports FoxCentral.Integration.Clients

Partial Public Class CFoxCentralMessenger
    Implements IDisposable
    Private mstrFoxCentralBaseUrl As String = String.Empty
    ''' <summary>
    ''' Current work item number; in this part it only appears in the trace text written when a
    ''' resume is ignored after a skipped item.
    ''' </summary>
    Private mintCurrentWorkItemID As Integer = 0
    Private mintCurrentJobInstanceID As Integer = 0
    Private mstrRPACentralBotName As String = String.Empty

    ''' <summary>
    ''' Created together with the instance and disposed in Dispose, which then sets it to Nothing so
    ''' a later cleanup pass skips it.
    ''' </summary>
    Private mobjWin32Helper As New FOXWin32.CWin32Helper

    ''' <summary>
    ''' Shared run state of the current work item. It holds RunNothing only until the constructor
    ''' sets CopyFoxProject. ReceiveCancel and ReceivePause write it, and ReceiveResume reads it to
    ''' decide whether to resume.
    ''' </summary>
    Private mvenmCurrentWorkItemState As genmRPACentralWorkItemRunState = genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunNothing
    Private mstrAbortedTaskName As String = String.Empty
    Private mstrAbortedActionName As String = String.Empty
    Private mblnIsConnected As Boolean = False

    Private mstrCurrentStausTag As String = String.Empty
    Private mblnIsBotMode As Boolean = False

    Private mstrAbortedActionError As String = String.Empty
    Private mstrAbortedActionNo As String = String.Empty

    Private mblnInPreTask As Boolean = False
    Private mblnInPostTask As Boolean = False



    Public Property FoxCentralBaseUrl As String
        Get
            Return mstrFoxCentralBaseUrl
        End Get
        Set(value As String)
            ' The thread id is captured once and passed to every trace call so entry and exit
            ' lines from different threads can be told apart.
            Dim intCurrThreadID As Integer = Threading.Thread.CurrentThread.ManagedThreadId
            ' Any error jumps to Err_Handler, which logs it and resumes at the statement after the
            ' one that failed, so the setter never raises to its caller.
            On Error GoTo Err_Handler
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
            End If

            ' The client is rebuilt only when the text actually changes. Assigning the same URL
            ' twice creates the client once and leaves the existing connection alone.
            If mstrFoxCentralBaseUrl <> value Then
                mstrFoxCentralBaseUrl = value
                ' The new URL is stored before the rebuild, so if CreateRPAClient raises, the new
                ' value stays stored while the handler logs the error and continues to the exit
                ' trace.
                CreateRPAClient()
            End If

            ' From here on, errors are ignored so that a failing exit trace cannot reach
            ' Err_Handler and loop back into the body.
            On Error Resume Next
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
            End If
            Exit Property

Err_Handler:
            Dim intLocalErr As Integer = Err.Number
            Dim strLocalErr As String = Err.Description
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn Then mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, intLocalErr, strLocalErr, 0, genmTraceLineColor.mgenmTraceLineColorError, -1)
            End If
            MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, intLocalErr, strLocalErr)
            ' Resume Next continues after the failing statement. A failure in CreateRPAClient
            ' therefore still ends with the exit trace and Exit Property.
            Resume Next
        End Set
    End Property


    Public Property IsBotMode As Boolean
        Get
            Return mblnIsBotMode
        End Get
        Set(value As Boolean)
            mblnIsBotMode = value
        End Set
    End Property


    ''' <summary>
    ''' Asks the client directly instead of keeping a flag, so the answer follows the client's live
    ''' state.
    ''' </summary>
    ReadOnly Property IsConnected As Boolean
        Get
            ' Returns True only when a client exists and reports Connected. With no client, or in
            ' any other state such as attempting, it returns False.
            Return If(Not mobjFoxCentralClient Is Nothing, mobjFoxCentralClient.ConnectionState = ConnectionState.Connected, False)
        End Get
    End Property

    Public Property Project As FOXProject.CProject
        Get
            Return mobjProject
        End Get
        Set(value As FOXProject.CProject)
            mobjProject = value
        End Set
    End Property


    Public Property RPACentralHelper As RPACentralHelper.CRPACentralHelper
        Get
            Return mobjRPACentralHelper
        End Get
        Set(value As RPACentralHelper.CRPACentralHelper)
            mobjRPACentralHelper = value
        End Set
    End Property
    Public Property Run As FOXSession.CRun
        Get
            Return mobjRun
        End Get
        Set(value As FOXSession.CRun)
            mobjRun = value
        End Set
    End Property

    ''' <summary>
    ''' Both diagnostics objects are stored before the first trace call, so the constructor's own
    ''' entry trace already goes to them. Either one may be Nothing, and every trace call below
    ''' checks for that.
    ''' </summary>
    Public Sub New(ByRef objDiag As CDiag, ByRef objBotRPACDiag As CDiag)

        Dim intCurrThreadID As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Try
            mobjDiag = objDiag
            mobjBotRPACDiag = objBotRPACDiag

            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
            End If

            mstrFoxCentralBaseUrl = ""
            ' A new instance starts in the copy-project state, which is also the state
            ' ReceiveCancel returns to after an abort.
            mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunCopyFoxProject
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ")", 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
            End If
            If Not mobjBotRPACDiag Is Nothing Then
                If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ")", 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
            End If
            ' Exit Sub inside Try still runs the Finally block, so the exit trace is written
            ' whether the body succeeds or fails.
            Exit Sub
        Catch ex As Exception
            ' The exception is only traced and not rethrown, so the caller always receives a
            ' constructed instance.
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", 0, 0, True, genmTraceLineColor.mgenmTraceLineColorError, True, False, intCurrThreadID)
            End If
        Finally
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
            End If
        End Try


    End Sub

#Region "IDisposable - Clean up resources when FHF is closing or aborted"

    ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal blnDisposing As Boolean)

        ' Errors during cleanup are logged by Err_Handler and skipped with Resume Next, so one
        ' failing step does not stop the remaining releases.
        On Error GoTo Err_Handler

        ' Guards against running cleanup twice. A second call, whether from Dispose or the
        ' finalizer, skips straight to setting the flag again.
        If Not Me.mblnDisposedValue Then
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then
                    mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, -1)
                    ' The trace records whether cleanup came from an explicit Dispose call (True)
                    ' or from the finalizer (False). The same release steps run in both cases.
                    If blnDisposing Then
                        mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "blnDisposing = True -> Explicitly called programmatically", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
                    Else
                        mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "blnDisposing = False -> Called by Garbage Collection via Finalize() method", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
                    End If
                End If
            End If


            If Not mobjBotRPACDiag Is Nothing Then
                If mobjBotRPACDiag.IsTraceOn() Then
                    mobjBotRPACDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, -1)
                    If blnDisposing Then
                        mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "blnDisposing = True -> Explicitly called programmatically", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
                    Else
                        mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "blnDisposing = False -> Called by Garbage Collection via Finalize() method", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
                    End If

                End If
            End If


            ' The client is closed only if one was ever created. If the base URL was never
            ' changed, no client exists and this step is skipped.
            If Not mobjFoxCentralClient Is Nothing Then
                CloseRPAClient()
            End If

            ' Project and run references are only dropped, not disposed, because this object does
            ' not create them; they are assigned through the Project and Run properties.
            mobjProject = Nothing
            mobjRun = Nothing

            If Not mobjWin32Helper Is Nothing Then
                mobjWin32Helper.Dispose()
                mobjWin32Helper = Nothing
            End If

            ' The exit trace is written before mobjDiag is cleared. After this point Err_Handler
            ' skips its trace branch and reports only through MyPrintErr.
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, -1)
            End If
            mobjDiag = Nothing
        End If
        ' Set outside the If, so the flag is True after the first call even if a cleanup step
        ' failed and was skipped.
        Me.mblnDisposedValue = True

        ' Switching to Resume Next before Exit Sub keeps an error on the way out from re-entering
        ' Err_Handler.
        On Error Resume Next
        Exit Sub

Err_Handler:
        Dim intLocalErr As Integer = Err.Number
        Dim strLocalErr As String = Err.Description
        If Not mobjDiag Is Nothing Then
            If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, intLocalErr, strLocalErr, 0, genmTraceLineColor.mgenmTraceLineColorError, -1)
        End If
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, intLocalErr, strLocalErr)
        ' Resumes at the statement after the one that failed, so cleanup continues step by step.
        Resume Next
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs the managed cleanup path, in which blnDisposing is True.
        Dispose(True)
        ' Tells the garbage collector not to call the finalizer, so cleanup is not repeated later
        ' with blnDisposing False.
        GC.SuppressFinalize(Me)
    End Sub

#End Region


    ''' <summary>
    ''' Handler for a cancel signal. It marks the work item Aborted, raises CancelWorkItem, and then
    ''' puts the state back to CopyFoxProject so that the next work item starts fresh.
    ''' </summary>
    Private Sub ReceiveCancel(objSender As Object, objEvent As EventArgs)
        Dim intCurrThreadID As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        On Error GoTo Err_Handler
        If Not mobjDiag Is Nothing Then
            If mobjDiag.IsTraceOn() Then
                mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ") Changes to " & genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunAborted.ToString(), 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
            End If
        End If
        If Not mobjBotRPACDiag Is Nothing Then
            If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ") Changes to " & genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunAborted.ToString(), 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
        End If
        ' Set before the event is raised, so any CancelWorkItem handler that reads the state sees
        ' Aborted.
        mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunAborted
        If Not mobjDiag Is Nothing Then
            If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ")", 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
        End If
        If Not mobjBotRPACDiag Is Nothing Then
            If mobjBotRPACDiag.IsTraceOn() Then
                mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ")", 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
                mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> RaiseEvent CancelWorkItem", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
            End If
        End If
        ' Handlers run synchronously on this thread. The state is reset only after every handler
        ' returns, so the trace reads Running, then Aborted, then CopyFoxProject.
        RaiseEvent CancelWorkItem()
        If Not mobjBotRPACDiag Is Nothing Then
            If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> RaiseEvent CancelWorkItem", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
        End If
        ' Errors after the event are ignored. Before this line, an error is logged by Err_Handler
        ' and execution resumes at the next statement.
        On Error Resume Next
        If Not mobjDiag Is Nothing Then
            If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ") Changes to " & genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunCopyFoxProject.ToString(), 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
        End If
        If Not mobjBotRPACDiag Is Nothing Then
            If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ") Changes to " & genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunCopyFoxProject.ToString(), 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
        End If
        ' Returning to the copy-project state, the constructor's starting state, lets a new work
        ' item be accepted after an abort.
        mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunCopyFoxProject
        If Not mobjBotRPACDiag Is Nothing Then
            If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ")", 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
        End If
        If Not mobjDiag Is Nothing Then
            If mobjDiag.IsTraceOn() Then
                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ")", 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
                mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
            End If
        End If

        Exit Sub

Err_Handler:
        Dim intLocalErr As Integer = Err.Number
        Dim strLocalErr As String = Err.Description
        If Not mobjDiag Is Nothing Then
            If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, intLocalErr, strLocalErr, 0, genmTraceLineColor.mgenmTraceLineColorError, -1)
        End If
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, intLocalErr, strLocalErr)
        Resume Next

    End Sub
    ''' <summary>
    ''' Handler for a pause signal. It pauses only a running work item, and it raises
    ''' ShowSkipRecordButton and then PauseWorkItemEvent, in that order.
    ''' </summary>
    Private Sub ReceivePause(objSender As Object, objEvent As EventArgs)
        Dim intCurrThreadID As Integer = Threading.Thread.CurrentThread.ManagedThreadId

        If Not mobjDiag Is Nothing Then
            If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
        End If

        If Not mobjBotRPACDiag Is Nothing Then
            If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
        End If

        Try
            ' Only the Running state moves to Paused. For example, a second pause that arrives
            ' while the item is already Paused, or when it was Skipped, only writes a trace line
            ' and raises no events.
            If mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunRunning Then
                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ") Changes to " & genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunPaused.ToString(), 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
                End If
                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ") Changes to " & genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunPaused.ToString(), 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
                End If
                ' The state changes before either event fires, so handlers of both events already
                ' see Paused.
                mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunPaused

                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn() Then
                        mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ")", 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
                        mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> RaiseEvent ShowSkipRecordButton", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
                    End If
                End If
                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn() Then
                        mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString() & ")", 1, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, -1)
                        mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> RaiseEvent ShowSkipRecordButton", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
                    End If
                End If
                ' Raised before the pause event, so the skip option is offered before the pause
                ' handlers run.
                RaiseEvent ShowSkipRecordButton()

                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> RaiseEvent PauseWorkItem", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
                End If
                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> RaiseEvent PauseWorkItem", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
                End If
                RaiseEvent PauseWorkItemEvent()

                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> RaiseEvent PauseWorkItem", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
                End If
                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> RaiseEvent PauseWorkItem", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
                End If


            Else

                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "The Current WorkItem is not Running. No need to pause.", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
                End If

                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "The Current WorkItem is not Running. No need to pause.", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
                End If

            End If

        Catch ex As Exception
            ' The Catch block reads the error through the Err object, which VB sets from the
            ' caught exception, so the same trace and MyPrintErr reporting as the other handlers
            ' can be used.
            Dim lngLocalErr As Integer = Err.Number
            Dim strLocalErr As String = Err.Description
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, lngLocalErr, strLocalErr, 0, genmTraceLineColor.mgenmTraceLineColorError, -1)
            End If
            MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, lngLocalErr, strLocalErr)
        Finally
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Handler for a resume signal. It starts RaiseResume on another thread unless the current work
    ''' item was skipped.
    ''' </summary>
    Public Sub ReceiveResume(objSender As Object, objEvent As EventArgs)
        Dim intCurrThreadID As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Try
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
            End If
            ' A skipped item is not resumed. The resume is dropped so that the service can send a
            ' new work item instead, and the state is left unchanged.
            If mvenmCurrentWorkItemState <> genmRPACentralWorkItemRunState.mgenmRPACentralWorkItemRunSkipped Then
                Dim objRunResume As New ResumeDelegate(AddressOf RaiseResume)
                ' BeginInvoke returns at once and RaiseResume runs on a thread-pool thread, so the
                ' caller is not blocked. EndInvoke is not called here, so exceptions thrown inside
                ' RaiseResume do not reach this Catch.
                objRunResume.BeginInvoke(Nothing, Nothing)
            Else
                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "The previous Workitem (" & mintCurrentWorkItemID & ") was skipped. Ignoring this resume so a new WorkItem can be sent from RPAC", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
                End If
            End If

            ' Exit Sub inside Try still runs the Finally block, so the exit trace is written on
            ' every path.
            Exit Sub

        Catch ex As Exception
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, 0, ex.Message, 0, genmTraceLineColor.mgenmTraceLineColorError, intCurrThreadID)
            End If
        Finally
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
            End If
        End Try


    End Sub


    ''' <summary>
    ''' Starts the connection by reading the client's current status tag and passing it, together
    ''' with the pre-task preparation command, to ChangeConnectionAsync.
    ''' </summary>
    Public Sub ConnectToRPAClient()
        Dim intCurrThreadID As Integer = Threading.Thread.CurrentThread.ManagedThreadId

        Dim strStatusTag As String = String.Empty
        On Error GoTo Err_Handler

        If Not mobjDiag Is Nothing Then
            If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
        End If

        ' Needs a client, and therefore a base URL set earlier. With no client, GetStatusTag logs
        ' the error and returns Nothing, and that Nothing is passed along.
        strStatusTag = GetStatusTag()

        If Not mobjBotRPACDiag Is Nothing Then
            If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> ChangeConnectionAsync strStatusTag(" & strStatusTag & ")", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
        End If

        ' The Async name suggests this call may finish its work later. This method writes its exit
        ' trace right after the call returns and does not check the resulting connection state.
        ChangeConnectionAsync(genmRPAClientCommand.mgenmRPAClientCommandPreparationAtTaskPre, strStatusTag)

        ' Errors in the exit trace are ignored instead of being routed back to Err_Handler.
        On Error Resume Next
        If Not mobjDiag Is Nothing Then
            If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.mgenmTraceLineColorNormal, intCurrThreadID)
        End If
        Exit Sub

Err_Handler:
        Dim intLocalErr As Integer = Err.Number
        Dim strLocalErr As String = Err.Description
        If Not mobjDiag Is Nothing Then
            If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, intLocalErr, strLocalErr, 0, genmTraceLineColor.mgenmTraceLineColorError, -1)
        End If
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, intLocalErr, strLocalErr)
        Resume Next
    End Sub


    ''' <summary>
    ''' Returns the client's connection state as upper-case text. It blocks the calling thread while
    ''' the client reports an attempting state, for up to five one-second sleeps.
    ''' </summary>
    Public Function GetConnectionState() As String
        Dim intCurrThreadID As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim intWaitTime As Integer = 0

        On Error GoTo Err_Handler
        ' With no client the result is the Disconnected enum name upper-cased, so callers always
        ' get text and never Nothing.
        If mobjFoxCentralClient Is Nothing Then
            GetConnectionState = ConnectionState.Disconnected.ToString().ToUpper()
            If Not mobjBotRPACDiag Is Nothing Then
                If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "mobjFoxCentralClient Is Nothing! Set connection state to Disconnected.", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
            End If
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "mobjFoxCentralClient Is Nothing! Set connection state to Disconnected.", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
            End If
        Else
            ' The loop keeps going while the state name contains ATTEMPTING in any letter case.
            ' Any other state ends the wait immediately without sleeping.
            Do Until mobjFoxCentralClient.ConnectionState.ToString().ToUpper().Contains("ATTEMPTING") = False
                Threading.Thread.Sleep(1000)
                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "mobjFoxCentralClient Is Attempting to Connect.", 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
                End If
                ' The wait is counted in milliseconds, one 1000 ms sleep per pass.
                intWaitTime += 1000
                ' For example, after the fifth sleep intWaitTime reaches 5000, and the function
                ' gives up with DISCONNECTED even though the client may still be trying. If the
                ' state changes after two sleeps, the loop ends and the live state is returned.
                If intWaitTime >= 5000 Then
                    GetConnectionState = "DISCONNECTED"
                    Exit Function
                End If
            Loop

            ' When the wait ends without timing out, the client's state is read again, so the returned text is whatever
            ' the client reports at this moment, upper-cased, e.g. CONNECTED or DISCONNECTED.
            GetConnectionState = mobjFoxCentralClient.ConnectionState.ToString().ToUpper()
            If Not mobjBotRPACDiag Is Nothing Then
                If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "mmobjFoxCentralClient.ConnectionState -> " & mobjFoxCentralClient.ConnectionState.ToString().ToUpper(), 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
            End If
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "mobjFoxCentralClient.ConnectionState = " & mobjFoxCentralClient.ConnectionState.ToString().ToUpper(), 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
            End If
        End If
        On Error Resume Next
        Exit Function

Err_Handler:
        Dim intLocalErr As Integer = Err.Number
        Dim strLocalErr As String = Err.Description
        ' Any error makes the result DISCONNECTED before logging, so a failed query reads as not
        ' connected.
        GetConnectionState = "DISCONNECTED"

        If Not mobjDiag Is Nothing Then
            If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, intLocalErr, strLocalErr, 0, genmTraceLineColor.mgenmTraceLineColorError, -1)
        End If
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, intLocalErr, strLocalErr)
        ' Resume Next continues after the statement that failed, so the result set just above can
        ' be replaced if a later assignment succeeds.
        Resume Next

    End Function

    ''' <summary>
    ''' Returns the client's status tag as the client stores it. Only the trace copy is upper-cased.
    ''' </summary>
    Public Function GetStatusTag() As String
        Dim intCurrThreadID As Integer = Threading.Thread.CurrentThread.ManagedThreadId

        On Error GoTo Err_Handler
        ' Raises when no client exists. The handler then logs the error and the function returns
        ' without its result ever being assigned, which means Nothing.
        GetStatusTag = mobjFoxCentralClient.StatusTag
        If Not mobjBotRPACDiag Is Nothing Then
            If mobjBotRPACDiag.IsTraceOn() Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "mobjFoxCentralClient.StatusTag -> " & mobjFoxCentralClient.StatusTag.ToUpper(), 0, 0, False, genmTraceLineColor.mgenmTraceLineColorNormal, True, False, intCurrThreadID)
        End If

        ' Errors in the remaining steps are ignored so the function exits normally.
        On Error Resume Next
        Exit Function

Err_Handler:
        Dim intLocalErr As Integer = Err.Number
        Dim strLocalErr As String = Err.Description
        If Not mobjDiag Is Nothing Then
            If mobjDiag.IsTraceOn() Then mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, intLocalErr, strLocalErr, 0, genmTraceLineColor.mgenmTraceLineColorError, -1)
        End If
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, intLocalErr, strLocalErr)
        Resume Next

    End Function


End Class
