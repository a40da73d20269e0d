Imports System.Reflection
Imports System.Threading.Tasks
Imports FOXDiag.CDiag
Imports FOXEnum.genmRPACentralWorkItemRunState
Imports FoxCentral.Integration
Imports FoxCentral.Integration.Models
Imports RPACentralHelper
Imports FOXTechRPABot
Imports RPAPipe.genmRPAMessage
Imports FOXEnum.genmServiceRequestType
Imports FOXEnum.genmFoxTechEvent

Partial Public Class CFoxCentralMessenger
	Implements System.IDisposable

#Region " Events "

	''' <summary>
	''' Each delegate below is a Sub signature for handlers of this class's events. A ByRef
	''' parameter is how a handler reports back, because a value it assigns is seen by the raiser
	''' once the handler returns. ByVal parameters carry data one way only.
	''' </summary>
	Public Delegate Sub CancelWorkItemEventHandler()
	Public Delegate Sub PostTaskWorkItemEventHandler()
	Public Delegate Sub ResetErroredBotEventHandler()
	''' <summary>
	''' Both parameters are ByRef, so a handler may replace the record or set blnComplete, and the
	''' raiser sees the change.
	''' </summary>
	Public Delegate Sub ResumeWorkItemEventEventHandler(ByRef lstFieldInfo As FOXTechRPABot.CRecord, ByRef blnComplete As Boolean)
	''' <summary>
	''' objRecord and blnComplete are ByRef, so a handler may swap the record or set the flag.
	''' intWorkItemID is ByVal, so a handler that changes it does not change the raiser's value.
	''' </summary>
	Public Delegate Sub RunWorkItemEventHandler(ByRef objRecord As FOXTechRPABot.CRecord, ByVal intWorkItemID As Integer, ByRef blnComplete As Boolean)
	''' <summary>
	''' Both flags are ByVal, so a handler receives them but cannot pass a changed value back.
	''' </summary>
	Public Delegate Sub SessionTerminateEventHandler(ByVal blnPromptForDirtySave As Boolean, ByVal blnAutoSave As Boolean)
	Public Delegate Sub SkipWorkItemEventEventHandler()
	Public Delegate Sub BotFromRPACFailedEventHandler(ByVal venmActionErrorType As FOXEnum.genmActionErrorType)
	Public Delegate Sub PauseWorkItemEventEventHandler()
	''' <summary>
	''' The flag is ByRef so that a value set by a handler reaches the code that raised the event.
	''' </summary>
	Public Delegate Sub ClosedByCloseMeEventHandler(ByRef blnClosedByCloseMe As Boolean)
	Public Delegate Sub HideSkipRecordButtonEventHandler()
	Public Delegate Sub ShowSkipRecordButtonEventHandler()
	''' <summary>
	''' Only strBotflow is ByRef. strDatasetSchema and objBotflowInfo have no modifier and so are
	''' ByVal in VB. A handler can change the members of objBotflowInfo but cannot replace the
	''' object the raiser holds.
	''' </summary>
	Public Delegate Sub LoadBotflowEventHandler(ByRef strBotflow As String, strDatasetSchema As String, objBotflowInfo As CBotflowViewModel)
	Public Delegate Sub UpdateFoxCentralBaseUrlEventHandler(ByVal strNewFoxCentralBaseUrl As String)

#End Region

#Region " Base Message "

	''' <summary>
	''' This is an Async Sub, so the caller gets no task to await and regains control at the first
	''' Await. The state change, both events and the field conversion all happen before the call
	''' returns. The server notice and the move to LoadingOptions finish later. The order is:
	''' Skipping, events, record marked not processed, fields converted, server notified,
	''' LoadingOptions.
	''' </summary>
	Public Async Sub SkipWorkItem()
		Dim objWorkItemFields As List(Of FoxCentral.Integration.Models.CRecord)
		Dim intThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId

		Try
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") Changes to " & Skipping.ToString, 1, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, -1)
			If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") Changes to " & Skipping.ToString, 1, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, -1)
			' The state is set before the events are raised, so their handlers already see
			' Skipping.
			mvenmCurrentWorkItemState = Skipping
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ")", 1, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, -1)
			If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ")", 1, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, -1)
			RaiseEvent SkipWorkItemEvent()
			RaiseEvent HideSkipRecordButton()

			' A missing or invalid record is not marked. ConvertBotRecordToCentralRecord returns
			' Nothing when it fails, including for a Nothing record. In that case
			' objWorkItemFields is Nothing and the trace shows an empty count.
			If mobjFOXTechRPARecord IsNot Nothing AndAlso mobjFOXTechRPARecord.IsValid = True Then
				mobjFOXTechRPARecord.SetProcessedField(False)
			End If

			objWorkItemFields = ConvertBotRecordToCentralRecord(mobjFOXTechRPARecord)
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> mobjFoxCentralClient.InvokeWorkItemSkipped(" & mintCurrentWorkItemID & ")", 0, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, intThreadID)
			Try
				If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Sending " & objWorkItemFields?.Count & " fields back to RPA Central", 0, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, intThreadID)
				' The skip notice carries whatever fields the conversion produced, Nothing
				' included.
				Await mobjFoxCentralClient.InvokeWorkItemSkipped(mintCurrentWorkItemID, objWorkItemFields)
				If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft -> mobjFoxCentralClient.InvokeWorkItemSkipped(" & mintCurrentWorkItemID & ")", 0, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, intThreadID)
			Catch exError As Exception
				If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & exError.ToString & "'", 0, 0, True, FOXEnum.genmTraceLineColor.Red, True, False, intThreadID)
				' After a failed send the method stops here, the state stays Skipping and is never
				' moved to LoadingOptions. The send is not retried.
				Exit Sub
			End Try

			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") Changes to " & LoadingOptions.ToString, 1, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, -1)
			If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") Changes to " & LoadingOptions.ToString, 1, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, -1)
			' The state is moved on only if it is still Skipping. Other code can change this
			' shared state while the send is awaited, and a newer value set that way is kept
			' rather than overwritten.
			If mvenmCurrentWorkItemState = Skipping Then
				mvenmCurrentWorkItemState = LoadingOptions
			Else
				If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, " mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") is not 'Skipping' DO NOT ALTER THE CURRENT WORK ITEM STATE!!!", 1, 0, False, FOXEnum.genmTraceLineColor.Red, True, False, -1)
				If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, " mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") is not 'Skipping' DO NOT ALTER THE CURRENT WORK ITEM STATE!!!", 1, 0, False, FOXEnum.genmTraceLineColor.Red, True, False, -1)
			End If
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ")", 1, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, -1)
			If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ")", 1, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, -1)
		Catch exMethod As Exception
			' Any other exception ends here without being rethrown. The only record is an exit
			' line in mobjDiag, written only when that log exists and its tracing is on.
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod, 0, FOXEnum.genmTraceLineColor.Black, intThreadID)
		End Try

	End Sub

	''' <summary>
	''' This is an Async Sub with no task to await, and RaiseResume calls it when a handler asks to
	''' start a new work item. It marks the record processed, then reports three steps in a fixed
	''' order: the task, the action, then the work item with its fields. It never changes
	''' mvenmCurrentWorkItemState.
	''' </summary>
	Private Async Sub CompleteWorkItem()
		Dim objWorkItemFields As List(Of FoxCentral.Integration.Models.CRecord)
		Dim intThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId

		Try
			If mobjFOXTechRPARecord IsNot Nothing AndAlso mobjFOXTechRPARecord.IsValid = True Then
				mobjFOXTechRPARecord.SetProcessedField(True)
			End If

			' The conversion runs after SetProcessedField(True), so the converted fields reflect
			' that change. It is done once, before the first send, and its result is used only by
			' the final send.
			objWorkItemFields = ConvertBotRecordToCentralRecord(mobjFOXTechRPARecord)
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Aft -> RaiseEvent RunWorkItem", 0, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, intThreadID)

			' Complete Task 1
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> mobjFoxCentralClient.InvokeTaskCompleted(" & mintCurrentWorkItemID & ", 'Task 1')", 0, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, intThreadID)
			' Only this first step also writes its start line to mobjBotRPACDiag. The action and
			' work-item steps trace to mobjDiag alone.
			If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> mobjFoxCentralClient.InvokeTaskCompleted(" & mintCurrentWorkItemID & ", 'Task 1')", 0, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, intThreadID)
			Try
				Await mobjFoxCentralClient.InvokeTaskCompleted(mintCurrentWorkItemID, "Task 1")
			Catch exError As Exception
				If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & exError.ToString & "'", 0, 0, True, FOXEnum.genmTraceLineColor.Red, True, False, intThreadID)
				' Each step exits on failure. A failed task notice means neither the action nor
				' the work item is reported, and none of the steps is retried.
				Exit Sub
			End Try

			' Complete the Action
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> mobjFoxCentralClient.InvokeActionCompleted(" & mintCurrentWorkItemID & ", 'Action 1')", 0, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, intThreadID)
			Try
				Await mobjFoxCentralClient.InvokeActionCompleted(mintCurrentWorkItemID, "Action 1")
			Catch exError As Exception
				If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & exError.ToString & "'", 0, 0, True, FOXEnum.genmTraceLineColor.Red, True, False, intThreadID)
				' A failed action notice stops the method before the work item is reported
				' complete, even though the task notice already went through.
				Exit Sub
			End Try

			' Complete the work item
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Bef -> mobjFoxCentralClient.InvokeWorkItemCompleted(" & mintCurrentWorkItemID & ")", 0, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, intThreadID)
			Try
				If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Sending " & objWorkItemFields?.Count & " fields back to RPA Central", 0, 0, False, FOXEnum.genmTraceLineColor.Black, True, False, intThreadID)
				' objWorkItemFields may be Nothing if the conversion failed, and the completion is
				' still sent with it.
				Await mobjFoxCentralClient.InvokeWorkItemCompleted(mintCurrentWorkItemID, objWorkItemFields)
			Catch exError As Exception
				If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & exError.ToString & "'", 0, 0, True, FOXEnum.genmTraceLineColor.Red, True, False, intThreadID)
				Exit Sub
			End Try
		Catch exMethod As Exception
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod, 0, FOXEnum.genmTraceLineColor.Black, intThreadID)
		End Try
	End Sub

	Private Delegate Sub ResumeDelegate()


	Private Delegate Sub PostTaskEventDelegate()

#End Region

End Class
