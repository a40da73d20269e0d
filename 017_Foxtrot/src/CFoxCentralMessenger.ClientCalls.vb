' Sends the bot's work-item and job-instance lifecycle notifications (disconnect, error, pause,
' resume, pre-task start and completion) to the central server through mobjFoxCentralClient. Each
' method records the managed thread ID and wraps the awaited client call in Try/Catch, so
' exceptions from the server call are written to mobjDiag instead of being rethrown. All methods
' except PreTaskCompleted are Async Sub, so callers cannot await them or observe when they finish.
' The work-item calls depend on mintCurrentWorkItemID already holding the current item, and the
' error, pause and resume paths raise the skip-button events before contacting the server.
Option Explicit On

Imports System.Threading
Imports FOXEnum
Imports Foxtrot.Collections
Imports Foxtrot.RPA.Server
Imports Foxtrot.Server
Imports RPACentralHelper
Imports FoxCentral.Integration
Imports FoxCentral.Integration.Models

Partial Public Class CFoxCentralMessenger : Implements IDisposable

	''' <summary>
	''' Use for Console App
	''' </summary>
	Public Async Sub DisconnectFromRPAClientAsync()
		' The thread ID is read before the first Await because the code after an Await may run on
		' a different thread, and every trace line should name the thread that entered.
		Dim intThreadID As Integer = Thread.CurrentThread.ManagedThreadId
		' Terminate the connection to the RPA Client
		Try
			' Tracing goes to two separate diagnostic objects; each call is guarded by its own
			' null and IsTraceOn check, so either one can be absent or switched off.
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceEnter(Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.Client_Elapseds, intThreadID)
			If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Bef -> await mobjFoxCentralClient.CloseConnection()", 0, 0, False, genmTraceLineColor.Client_Elapseds, True, False, intThreadID)
			Await mobjFoxCentralClient.CloseConnection()
		Catch ex As Exception
			' A failed close is only logged; the caller gets no error and no signal of completion.
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", 0, 0, True, genmTraceLineColor.Client_Normal_Errors, True, False, intThreadID)
		Finally
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.Client_Elapseds, intThreadID)
		End Try

	End Sub

	''' <summary>
	''' Use for Console App
	''' </summary>
	Public Async Sub ErrorWorkItem()
		Dim intThreadID As Integer = Thread.CurrentThread.ManagedThreadId

		'-- Do error
		Dim strErrorDescription As String = String.Empty
		' This stays Nothing when the bot record is missing or invalid, and the server then
		' receives the error description with a Nothing record list.
		Dim lstFoxCentralRecords As List(Of CRecord) = Nothing
		'''' Automatically take R1 and C1
		'''	Automatically call to the 2nd method
		'''	Automatically call to CreateErrorMessage to get the error msg
		CreateErrorMessage(strErrorDescription)
		' The error text is stored on the bot record before conversion, so the records built from
		' it carry the message.
		If mobjFOXTechRPARecord IsNot Nothing AndAlso mobjFOXTechRPARecord.IsValid Then
			mobjFOXTechRPARecord.SetBotErrorMsgField(strErrorDescription)
			lstFoxCentralRecords = ConvertBotRecordToCentralRecord(mobjFOXTechRPARecord)
		End If

		'-- Update Skip button
		RaiseEvent ShowSkipRecordButton()

		' The skip button event has already been raised before this Try, so the button is shown
		' even if the server call below fails.
		Try
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceEnter(Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.Client_Elapseds, intThreadID)
			' Do RPA Error
			Await mobjFoxCentralClient.InvokeWorkItemErrored(mintCurrentWorkItemID, strErrorDescription, lstFoxCentralRecords)

		Catch ex As Exception
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", 0, 0, True, genmTraceLineColor.Client_Normal_Errors, True, False, intThreadID)
		Finally
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.Client_Elapseds, intThreadID)
		End Try
	End Sub

	''' <summary>
	''' Use for Console App
	''' </summary>
	Public Async Sub PauseWorkItem()
		Dim intThreadID As Integer = Thread.CurrentThread.ManagedThreadId
		' The skip button is shown before the local state changes, matching the error path.
		RaiseEvent ShowSkipRecordButton()

		'-- Change the state to Paused
		If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") Changes to " & genmRPACentralWorkItemRunState.Paused.ToString, 1, 0, False, genmTraceLineColor.Client_Elapseds, True, False)
		If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") Changes to " & genmRPACentralWorkItemRunState.Paused.ToString, 1, 0, False, genmTraceLineColor.Client_Elapseds, True, False)
		' The local state becomes Paused before the server is notified and is not restored if
		' InvokeWorkItemPaused fails, so local and server state can disagree after an error.
		mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.Paused
		If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ")", 1, 0, False, genmTraceLineColor.Client_Elapseds, True, False)
		If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ")", 1, 0, False, genmTraceLineColor.Client_Elapseds, True, False)

		' Only the server call is inside the Try; the event and the state change above it run
		' unprotected.
		Try
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Bef -> mobjFoxCentralClient.InvokeWorkItemPaused(" & mintCurrentWorkItemID & ")", 0, 0, False, genmTraceLineColor.Client_Elapseds, True, False, intThreadID)
			Await mobjFoxCentralClient.InvokeWorkItemPaused(mintCurrentWorkItemID)
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Aft -> mobjFoxCentralClient.InvokeWorkItemPaused(" & mintCurrentWorkItemID & ")", 0, 0, False, genmTraceLineColor.Client_Elapseds, True, False, intThreadID)
		Catch ex As Exception
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", 0, 0, True, genmTraceLineColor.Client_Normal_Errors, True, False, intThreadID)
		Finally
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.Client_Elapseds, intThreadID)
		End Try
	End Sub

	''' <summary>
	''' Usage for both Foxtrot and Console App
	''' </summary>
	''' <param name="intInstanceID"></param>
	Public Async Function PreTaskCompleted(intInstanceID As Integer) As Task
		' This is the only method here that returns a Task, so callers can await it. Because the
		' Catch swallows exceptions, the returned Task still completes normally when the server
		' call fails.
		Dim intThreadID As Integer = Thread.CurrentThread.ManagedThreadId
		Try
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceEnter(Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.Client_Elapseds, intThreadID)
			If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Bef -> Await mobjFoxCentralClient.InvokeJobInstancePreTaskCompleted(" & intInstanceID.ToString & ")", 0, 0, False, genmTraceLineColor.Client_Elapseds, True, False, intThreadID)
			'----- Run
			Await mobjFoxCentralClient.InvokeJobInstancePreTaskCompleted(intInstanceID)
			' The after-call trace is written only when InvokeJobInstancePreTaskCompleted returns
			' without an exception.
			If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Aft -> Await mobjFoxCentralClient.InvokeJobInstancePreTaskCompleted(" & intInstanceID.ToString & ")", 0, 0, False, genmTraceLineColor.Client_Elapseds, True, False, intThreadID)

		Catch ex As Exception
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", 0, 0, True, genmTraceLineColor.Client_Normal_Errors, True, False, intThreadID)
		Finally
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.Client_Elapseds, intThreadID)
		End Try
	End Function

	''' <summary>
	''' Usage for both Foxtrot and Console App
	''' </summary>
	''' <param name="intInstanceID"></param>
	Public Async Sub PreTaskStarted(intInstanceID As Integer)
		' This is an Async Sub, so a caller that fires PreTaskStarted and then PreTaskCompleted
		' cannot be sure the started notification has finished first.
		Dim intThreadID As Integer = Thread.CurrentThread.ManagedThreadId
		Try
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceEnter(Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.Client_Elapseds, intThreadID)
			If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Bef -> Await mobjFoxCentralClient.InvokeJobInstancePreTaskStarted(" & intInstanceID.ToString & ")", 0, 0, False, genmTraceLineColor.Client_Elapseds, True, False, intThreadID)
			'----- Run
			Await mobjFoxCentralClient.InvokeJobInstancePreTaskStarted(intInstanceID)

		Catch ex As Exception
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", 0, 0, True, genmTraceLineColor.Client_Normal_Errors, True, False, intThreadID)
		Finally
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.Client_Elapseds, intThreadID)
		End Try
	End Sub

	''' <summary>
	''' Use for Console App
	''' </summary>
	Public Async Sub ResumeWorkItem()
		Dim intThreadID As Integer = Thread.CurrentThread.ManagedThreadId
		Try
			' This hides the skip button, reversing what PauseWorkItem and ErrorWorkItem show.
			RaiseEvent HideSkipRecordButton()

			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Bef -> mobjFoxCentralClient.InvokeWorkItemResumed(" & mintCurrentWorkItemID & ")", 0, 0, False, genmTraceLineColor.Client_Elapseds, True, False, intThreadID)
			' The inner Try keeps a failed server resume from reaching ReceiveResume. The error is
			' logged and Exit Sub leaves the method, so local resume handling happens only after
			' the server call succeeds.
			Try
				Await mobjFoxCentralClient.InvokeWorkItemResumed(mintCurrentWorkItemID)
				If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Aft -> mobjFoxCentralClient.InvokeWorkItemResumed(" & mintCurrentWorkItemID & ")", 0, 0, False, genmTraceLineColor.Client_Elapseds, True, False, intThreadID)
			Catch ex As Exception
				If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", 0, 0, True, genmTraceLineColor.Client_Normal_Errors, True, False, intThreadID)
				Exit Sub
			End Try
			' ReceiveResume is called directly with this instance as sender and empty EventArgs,
			' in the same shape as an event handler call.
			ReceiveResume(Me, New EventArgs())
		Catch ex As Exception
			' The outer Catch writes only the exit trace, with no error text, so failures from the
			' event or from ReceiveResume leave no error entry.
			If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.Client_Elapseds, intThreadID)
		End Try
	End Sub
End Class
