' These handlers respond to messages from the central service client for this partial class. A
' reset raises ResetErroredBot, clears the stored aborted-action details if the work item is then
' in cleanup, and reports completion. A restart notice raises UpdateFoxCentralBaseUrl only when
' the new hosting URL differs from the current base URL, ignoring a trailing-slash difference. A
' status request turns mvenmCurrentWorkItemState and the current job instance and work item IDs
' into a BotStatusUpdate and emits it. Every handler is an Async Sub, so each catches and traces
' its own exceptions instead of letting them escape.
Imports FOXCore
Imports FOXEnum
Imports FOXEnum.genm
Imports FOXSession
Imports FOXTechFTP
Imports FOXTechSQL
Imports RPACentralHelper
Imports System.Management.Instrumentation
Imports System.Reflection
Imports System.Threading
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Imports FoxCentral.Integration
Imports FoxCentral.Integration.Models

Partial Public Class CFoxCentralMessenger
    Implements IDisposable

#Region "Module Events"



    ''' <summary>
    ''' Order matters here: RaiseEvent runs its subscribers synchronously, so any change they make
    ''' to mvenmCurrentWorkItemState is visible to the cleanup check below. The reset is then
    ''' reported back whatever the subscribers did.
    ''' </summary>
    Private Async Sub ReceiveResetBot(objSender As Object, objTaskEvent As EventArgs)
        Try
            ' Tracing is skipped when no diagnostics object exists, because a null-conditional
            ' IsTraceOn yields Nothing and If treats that as False. The same guard is used for
            ' every trace call in this file.
            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod())
            If mobjBotRPACDiag?.IsTraceOn Then mobjBotRPACDiag.AddTraceEnter(MethodBase.GetCurrentMethod())
            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> Call Await ResetBot()", iLoop:=0, iTimeOut:=0, bError:=False, iLineColor:=genmTraceLineColor.genTLC_BLACK, bExpanded:=True, bShowAll:=False)
            If mobjBotRPACDiag?.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> Call Await ResetBot()", iLoop:=0, iTimeOut:=0, bError:=False, iLineColor:=genmTraceLineColor.genTLC_BLACK, bExpanded:=True, bShowAll:=False)

            ' A subscriber that throws is traced here, and the completion report below still goes
            ' out.
            Try
                RaiseEvent ResetErroredBot()
            Catch ex As Exception
                If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", iTimeOut:=0, bError:=True, iLineColor:=genmTraceLineColor.genTLC_RED, bExpanded:=True, bShowAll:=False)
                If mobjBotRPACDiag?.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", iTimeOut:=0, bError:=True, iLineColor:=genmTraceLineColor.genTLC_RED, bExpanded:=True, bShowAll:=False)
            End Try

            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft ->  RaiseEvent ResetErroredBot() mvenmCurrentWorkItemState -> " & mvenmCurrentWorkItemState.ToString, iLoop:=0, iTimeOut:=0, bError:=False, iLineColor:=genmTraceLineColor.genTLC_BLACK, bExpanded:=True, bShowAll:=False)
            If mobjBotRPACDiag?.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft ->  RaiseEvent ResetErroredBot() mvenmCurrentWorkItemState -> " & mvenmCurrentWorkItemState.ToString, iLoop:=0, iTimeOut:=0, bError:=False, iLineColor:=genmTraceLineColor.genTLC_BLACK, bExpanded:=True, bShowAll:=False)
            ' The aborted action, task and error text are cleared only when the reset left the
            ' work item in cleanup. In any other state they are kept as they were.
            If mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.genRWS_CLEANUP Then
                mstrAbortedActionError = ""
                mstrAbortedActionName = ""
                mstrAbortedTaskName = ""
            End If
            ' This completion report is sent whether the reset event failed or not and whatever
            ' the state is. A failure here is traced and does not reach the outer Catch.
            Try
                Await mobjFoxCentralClient.InvokeResetCompleted()
            Catch ex As Exception
                If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", iTimeOut:=0, bError:=True, iLineColor:=genmTraceLineColor.genTLC_RED, bExpanded:=True, bShowAll:=False)
                If mobjBotRPACDiag?.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", iTimeOut:=0, bError:=True, iLineColor:=genmTraceLineColor.genTLC_RED, bExpanded:=True, bShowAll:=False)
            End Try
            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft ->  Await mobjFoxCentralClient.InvokeResetCompleted()", iLoop:=0, iTimeOut:=0, bError:=False, iLineColor:=genmTraceLineColor.genTLC_BLACK, bExpanded:=True, bShowAll:=False)
            If mobjBotRPACDiag?.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft -> Await mobjFoxCentralClient.InvokeResetCompleted()", iLoop:=0, iTimeOut:=0, bError:=False, iLineColor:=genmTraceLineColor.genTLC_BLACK, bExpanded:=True, bShowAll:=False)
        Catch ex As Exception
            ' The outer Catch and the Finally write to mobjDiag only, so mobjBotRPACDiag records
            ' the entry but never this method's exit.
            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", iTimeOut:=0, bError:=True, iLineColor:=genmTraceLineColor.genTLC_RED, bExpanded:=True, bShowAll:=False)
        Finally
            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Only a real change of the hosting URL is passed on to subscribers. The managed thread ID
    ''' goes into every trace line so entries from concurrent calls can be told apart.
    ''' </summary>
    Private Async Sub ReceiveRPACentralRestart(objSender As Object, objRestartEvent As RestartEventArgs)
        Dim iThreadID As Integer = Thread.CurrentThread.ManagedThreadId
        Dim stCentralRPACWebServiceUrl As String = String.Empty
        Try
            'raise an event only if the values on new url is different from existed state variable.            
            If mobjDiag?.IsTraceOn Then
                mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.genTLC_BLACK, iThreadID)
                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> " & "CompareOrdinal(" & mstrFoxCentralBaseUrl & ". " & objRestartEvent.NewRpaHostingUrl & ")", 0, 0, False, genmTraceLineColor.genTLC_BLACK, True, False, iThreadID)
            End If
            If mobjBotRPACDiag?.IsTraceOn Then
                mobjBotRPACDiag.AddTraceEnter(MethodBase.GetCurrentMethod, 0, genmTraceLineColor.genTLC_BLACK, iThreadID)
                mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> " & "CompareOrdinal(" & mstrFoxCentralBaseUrl & ". " & objRestartEvent.NewRpaHostingUrl & ")", 0, 0, False, genmTraceLineColor.genTLC_BLACK, True, False, iThreadID)
            End If
            ' The current base URL is given the same trailing-slash form as the new URL before
            ' comparing. For example, a base of "abc" and a new URL of "abc/" give "abc/", which
            ' compares equal, so no event is raised. If either URL is Nothing, EndsWith throws,
            ' the Catch traces it, and no event is raised.
            If objRestartEvent.NewRpaHostingUrl.EndsWith("/") Then
                If mstrFoxCentralBaseUrl.EndsWith("/") Then
                    stCentralRPACWebServiceUrl = mstrFoxCentralBaseUrl
                Else
                    stCentralRPACWebServiceUrl = mstrFoxCentralBaseUrl & "/"
                End If
            Else
                If mstrFoxCentralBaseUrl.EndsWith("/") Then
                    ' Remove drops a single character, so a base of "abc//" becomes "abc/".
                    ' Compared with a new URL of "abc", that differs and raises the event.
                    stCentralRPACWebServiceUrl = mstrFoxCentralBaseUrl.Remove(mstrFoxCentralBaseUrl.Length - 1, 1)
                Else
                    stCentralRPACWebServiceUrl = mstrFoxCentralBaseUrl
                End If
            End If
            ' CompareOrdinal is case-sensitive, so URLs that differ only in letter case still
            ' count as a change. Subscribers run on a thread-pool thread through Task.Run. Await
            ' waits for them to finish before the trace line, and any exception they throw comes
            ' back into the Catch below.
            If String.CompareOrdinal(stCentralRPACWebServiceUrl, objRestartEvent.NewRpaHostingUrl) <> 0 Then
                Await Task.Run(Sub()
                                   RaiseEvent UpdateFoxCentralBaseUrl(objRestartEvent.NewRpaHostingUrl)
                               End Sub)
                If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft -> " & "RaiseEvent UpdateFoxCentralBaseUrl(" & objRestartEvent.NewRpaHostingUrl & ")", 0, 0, False, genmTraceLineColor.genTLC_BLACK, True, False, iThreadID)
            Else
                ' Both the no-change trace and the after-event trace are written to mobjDiag only.
                If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft -> " & "CompareOrdinal(" & mstrFoxCentralBaseUrl & ". " & objRestartEvent.NewRpaHostingUrl & ")" & " No Event Raised", 0, 0, False, genmTraceLineColor.genTLC_BLACK, True, False, iThreadID)
            End If

        Catch ex As Exception
            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", 0, 0, True, genmTraceLineColor.genTLC_RED, True, False, iThreadID)
        Finally
            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod, 0, genmTraceLineColor.genTLC_BLACK, iThreadID)
        End Try
    End Sub

    ''' <summary>
    ''' The original request is attached to the reply, and status and IDs are filled in from the
    ''' current work-item run state. The reply is emitted in every case, including states that set
    ''' nothing.
    ''' </summary>
    Private Async Sub ReceiveStatusRequest(objSender As Object, objStatusUpdateRequest As StatusUpdateRequest)
        Try
            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod)
            If mobjBotRPACDiag?.IsTraceOn Then mobjBotRPACDiag.AddTraceEnter(MethodBase.GetCurrentMethod)
            ' The BotStatusUpdate starts with its own default Status and IDs. Any branch below
            ' that assigns nothing leaves those defaults in the reply.
            Dim objBotStatusUpdate As New BotStatusUpdate
            objBotStatusUpdate.UpdateRequest = objStatusUpdateRequest
            If mobjBotRPACDiag?.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef setting return status for RPAC: mvenmCurrentWorkItemState -> " & mvenmCurrentWorkItemState.ToString, iLoop:=0, iTimeOut:=0, bError:=False, iLineColor:=genmTraceLineColor.genTLC_BLACK, bExpanded:=True, bShowAll:=False)
            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef setting return status for RPAC: mvenmCurrentWorkItemState -> " & mvenmCurrentWorkItemState.ToString, iLoop:=0, iTimeOut:=0, bError:=False, iLineColor:=genmTraceLineColor.genTLC_BLACK, bExpanded:=True, bShowAll:=False)
            ' The mapping is as follows. Stopped-by-user gives Stopped with the current IDs.
            ' No-work and cleanup give Available with zero IDs. Processing and
            ' exception-processing give Busy with the current IDs. Paused gives Busy with zero
            ' IDs. Not-ready gives Available with the current IDs. Errored gives Error and
            ' finished gives Finished, both with the current IDs.
            Select Case mvenmCurrentWorkItemState
                Case genmRPACentralWorkItemRunState.genRWS_STOPPED_BY_USER
                    objBotStatusUpdate.Status = Constants.BotProcessingStatus.Stopped
                    objBotStatusUpdate.JobInstanceId = mintCurrentJobInstanceID
                    objBotStatusUpdate.WorkItemId = mintCurrentWorkItemID
                Case genmRPACentralWorkItemRunState.genRWS_NO_WORK
                    objBotStatusUpdate.Status = Constants.BotProcessingStatus.Available
                    objBotStatusUpdate.JobInstanceId = 0
                    objBotStatusUpdate.WorkItemId = 0
                ' Not-responding assigns nothing, so the reply carries the defaults of the new
                ' BotStatusUpdate.
                Case genmRPACentralWorkItemRunState.genRWS_NOT_RESPONDING
                Case genmRPACentralWorkItemRunState.genRWS_CLEANUP
                    objBotStatusUpdate.Status = Constants.BotProcessingStatus.Available
                    objBotStatusUpdate.JobInstanceId = 0
                    objBotStatusUpdate.WorkItemId = 0
                Case genmRPACentralWorkItemRunState.genRWS_EXCEPTION_PROCESSING
                    objBotStatusUpdate.Status = Constants.BotProcessingStatus.Busy
                    objBotStatusUpdate.JobInstanceId = mintCurrentJobInstanceID
                    objBotStatusUpdate.WorkItemId = mintCurrentWorkItemID
                Case genmRPACentralWorkItemRunState.genRWS_PROCESSING
                    objBotStatusUpdate.Status = Constants.BotProcessingStatus.Busy
                    objBotStatusUpdate.JobInstanceId = mintCurrentJobInstanceID
                    objBotStatusUpdate.WorkItemId = mintCurrentWorkItemID
                ' Paused reports Busy but sends zero IDs, so the receiver gets no job instance or
                ' work item reference even though the bot is not available.
                Case genmRPACentralWorkItemRunState.genRWS_PAUSED
                    objBotStatusUpdate.Status = Constants.BotProcessingStatus.Busy
                    objBotStatusUpdate.JobInstanceId = 0
                    objBotStatusUpdate.WorkItemId = 0
                ' Not-ready reports Available while still sending the current job instance and
                ' work item IDs.
                Case genmRPACentralWorkItemRunState.genRWS_NOT_READY
                    objBotStatusUpdate.Status = Constants.BotProcessingStatus.Available
                    objBotStatusUpdate.JobInstanceId = mintCurrentJobInstanceID
                    objBotStatusUpdate.WorkItemId = mintCurrentWorkItemID
                Case genmRPACentralWorkItemRunState.genRWS_ERRORED
                    objBotStatusUpdate.Status = Constants.BotProcessingStatus.Error
                    objBotStatusUpdate.JobInstanceId = mintCurrentJobInstanceID
                    objBotStatusUpdate.WorkItemId = mintCurrentWorkItemID
                Case genmRPACentralWorkItemRunState.genRWS_FINISHED
                    objBotStatusUpdate.Status = Constants.BotProcessingStatus.Finished
                    objBotStatusUpdate.JobInstanceId = mintCurrentJobInstanceID
                    objBotStatusUpdate.WorkItemId = mintCurrentWorkItemID
                ' A state not listed above is traced as an error in red. The reply is still
                ' emitted afterwards, carrying the default values.
                Case Else
                    If mobjBotRPACDiag?.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "ERROR In Case mvenmCurrentWorkItemState -> " & mvenmCurrentWorkItemState.ToString, iLoop:=0, iTimeOut:=0, bError:=True, iLineColor:=genmTraceLineColor.genTLC_RED, bExpanded:=True, bShowAll:=False)
                    If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "ERROR In Case mvenmCurrentWorkItemState -> " & mvenmCurrentWorkItemState.ToString, iLoop:=0, iTimeOut:=0, bError:=True, iLineColor:=genmTraceLineColor.genTLC_RED, bExpanded:=True, bShowAll:=False)
            End Select
            ' This trace shows the state together with the chosen status and IDs, which makes it
            ' easy to check the mapping against what the receiver got.
            If mobjBotRPACDiag?.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft setting return status for RPAC: mvenmCurrentWorkItemState (" & mvenmCurrentWorkItemState.ToString & ") -> objBotStatusUpdate.Status (" & objBotStatusUpdate.Status.ToString & ") -> JobInstanceId (" & objBotStatusUpdate.JobInstanceId.ToString & ") -> WorkItemId (" & objBotStatusUpdate.WorkItemId.ToString & ")", iLoop:=0, iTimeOut:=0, bError:=False, iLineColor:=genmTraceLineColor.genTLC_BLACK, bExpanded:=True, bShowAll:=False)
            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft setting return status for RPAC: mvenmCurrentWorkItemState (" & mvenmCurrentWorkItemState.ToString & ") -> objBotStatusUpdate.Status (" & objBotStatusUpdate.Status.ToString & ") -> JobInstanceId (" & objBotStatusUpdate.JobInstanceId.ToString & ") -> WorkItemId (" & objBotStatusUpdate.WorkItemId.ToString & ")", iLoop:=0, iTimeOut:=0, bError:=False, iLineColor:=genmTraceLineColor.genTLC_BLACK, bExpanded:=True, bShowAll:=False)
            ' A failed emit is traced only to mobjDiag and then ends the method normally, with no
            ' retry.
            Try
                Await mobjFoxCentralClient.InvokeStatusUpdateEmitted(objBotStatusUpdate)
            Catch ex As Exception
                If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", iTimeOut:=0, bError:=True, iLineColor:=genmTraceLineColor.genTLC_RED, bExpanded:=True, bShowAll:=False)
            End Try


        Catch ex As Exception
            ' Errors raised before the emit, such as a failure while building the reply, land
            ' here. When that happens nothing is sent.
            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", iTimeOut:=0, bError:=True, iLineColor:=genmTraceLineColor.genTLC_RED, bExpanded:=True, bShowAll:=False)
        Finally
            If mobjDiag?.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod)
        End Try
    End Sub

#End Region


End Class
