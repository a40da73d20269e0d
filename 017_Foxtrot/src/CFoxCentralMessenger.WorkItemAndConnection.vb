' Handles the work-item-received event and runs each item from start to finish, and also opens or
' closes the connection to Central when given a client command. ReceiveWorkItem turns the incoming
' data row into a bot record and tells Central the item has started. It then checks that a project
' is open, raises RunWorkItem so handlers execute the item, and reports the item as errored or
' completed from the shared state field and the flag the handlers hand back. ChangeConnectionAsync
' maps a command onto the Central client's connection calls and keeps the current status tag in
' line with the outcome. Both methods are Async Sub, so the caller gets control back at the first
' Await and can neither wait for them nor see their exceptions; failures are caught and traced
' inside. The record, current item ID, run state and aborted-action fields are class fields shared
' with ErrorWorkItem and CompleteWorkItem.
Imports System.Data
Imports System.Windows.Forms
Imports FoxCentral.Integration
Imports FoxCentral.Integration.Models
Imports FOXControls
Imports FoxCore.Note
Imports FOXDiag
Imports FOXEncryptionHelper
Imports FOXEnum
Imports FOXLanguage
Imports FOXLicense
Imports FOXProject
Imports RalvaLia
Imports FOXSession
Imports FOXTarget
Imports FOXTechImages
Imports FOXTechPDF
Imports FOXTechRPABot
Imports FOXTechSQL
Imports FOXThemes
Imports FOXWin32API
Imports FOXConstants

Partial Public Class CFoxCentralMessenger

#Region "Run WorkItem"
    ''' <summary>
    ''' RUN WORKITEM 
    ''' </summary>
    ''' <param name="objSender"></param>
    ''' <param name="objWorkItemEvent"></param>
    ''' <remarks></remarks>
    Private Async Sub ReceiveWorkItem(ByVal objSender As Object, ByVal objWorkItemEvent As WorkItemReceivedEventArgs)
        ' Captured before the first Await so that trace lines written after the method resumes,
        ' possibly on another thread, still carry the ID of the thread that started this item.
        Dim intWkrItmTraceThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
        ' Only RunWorkItem handlers can set this; if none sets it and the state is not Error, the
        ' item is neither completed nor errored by this method.
        Dim blnComplete As Boolean = False

        Try
            If Not mobjDiag Is Nothing Then
                ' The START marker goes only to mobjDiag; the BotRPAC trace gets only the enter
                ' line below.
                If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(Reflection.MethodBase.GetCurrentMethod, "=========================STARTING WORKITEM " & objWorkItemEvent.WorkItemId & "=========================", , , , genmTraceLineColor.Green)
            End If
            Dim objBotRecord As FOXTechRPABot.CRecord
            ' A new empty record for every item, so a previous item's record is never reused; it
            ' stays empty when the row is missing or fails to convert.
            mobjFOXTechRPARecord = New FOXTechRPABot.CRecord
            mintCurrentWorkItemID = objWorkItemEvent.WorkItemId
            ' Task, action and error abort fields are reset per item; mstrAbortedActionNo is not
            ' reset here and is cleared only on the closed-project path below.
            mstrAbortedTaskName = ""
            mstrAbortedActionName = ""
            mstrAbortedActionError = ""

            ' START Logging
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn Then mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intWkrItmTraceThreadID)
            End If
            If Not mobjBotRPACDiag Is Nothing Then
                If mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intWkrItmTraceThreadID)
            End If

            ' If DataRow has Value 
            If objWorkItemEvent.DataRow IsNot Nothing Then
                ' Convert the CentralRecord to Robot Record
                objBotRecord = ConvertCentralRecordToBotRecord(objWorkItemEvent.DataRow)

                ' A failed conversion raises BotFromRPACFailed but does not stop the item, which
                ' goes on with the empty record created above.
                If objBotRecord IsNot Nothing Then
                    mobjFOXTechRPARecord = objBotRecord
                Else
                    RaiseEvent BotFromRPACFailed(genmActionErrorType.SetEnumeratorFailed)
                End If

            End If

            If Not mobjDiag Is Nothing Then
                ' Central is told the item started before the project check, so even an item later
                ' aborted for a closed project is first reported as started.
                If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> Call mobjFoxCentralClient.InvokeWorkItemStarted(" & CStr(objWorkItemEvent.WorkItemId) & ")", , , , genmTraceLineColor.Black, , , intWkrItmTraceThreadID)
            End If
            If Not mobjBotRPACDiag Is Nothing Then
                If mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> Call mobjFoxCentralClient.InvokeWorkItemStarted(" & CStr(objWorkItemEvent.WorkItemId) & ")", , , , genmTraceLineColor.Black, , , intWkrItmTraceThreadID)
            End If

            ' Update Status on Central for WorkItem
            Await mobjFoxCentralClient.InvokeWorkItemStarted(objWorkItemEvent.WorkItemId)

            ' The method returned to the event raiser at the Await and continues here once
            ' InvokeWorkItemStarted completes; if that call throws, the outer Catch only traces it
            ' and no error is reported for the item.
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Call mobjFoxCentralClient.InvokeWorkItemStarted(" & CStr(objWorkItemEvent.WorkItemId) & ")", , , , genmTraceLineColor.Black, , , intWkrItmTraceThreadID)
            End If
            ' Raised once Central has accepted the start, before any botflow step runs.
            RaiseEvent HideSkipRecordButton()

            ' With no open project there are no botflow steps to run, so the item is failed before
            ' RunWorkItem is raised, with a message that asks for a reset and blank task, action
            ' and number fields.
            If Not mobjProject.IsProjectOpen Then
                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Failed to retrieve the Botflow during the PreTask. Abort this WorkItem (" & objWorkItemEvent.WorkItemId.ToString & ")", 1, , True, genmTraceLineColor.Black)
                End If
                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Failed to retrieve the Botflow during the PreTask. Abort this WorkItem (" & objWorkItemEvent.WorkItemId.ToString & ")", 1, , True, genmTraceLineColor.Black)
                End If

                mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.Error
                mstrAbortedActionError = "Failed to retrieve Botflow Steps. A reset of this bot is required."
                mstrAbortedActionName = ""
                mstrAbortedActionNo = ""
                mstrAbortedTaskName = ""
                ' Return still passes through Finally, so the END WORKITEM line and trace exit are
                ' written on this path too.
                ErrorWorkItem()
                Return
            End If

            If mvenmCurrentWorkItemState <> genmRPACentralWorkItemRunState.Error OrElse mvenmCurrentWorkItemState <> genmRPACentralWorkItemRunState.Stopped OrElse mvenmCurrentWorkItemState <> genmRPACentralWorkItemRunState.Completed Then
                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") Changes to " & genmRPACentralWorkItemRunState.Executing.ToString, 1, , , genmTraceLineColor.Black)
                End If
                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") Changes to " & genmRPACentralWorkItemRunState.Executing.ToString, 1, , , genmTraceLineColor.Black)
                End If

                ' Executing is set before the event so handlers see the item as running; they may
                ' move it, for example to Error, and the Select below reads whatever they leave.
                mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.Executing
                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn Then
                        mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ")", 1, , , genmTraceLineColor.Black)
                        mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> RaiseEvent RunWorkItem", , , , genmTraceLineColor.Black, , , intWkrItmTraceThreadID)
                    End If
                End If
                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn Then
                        mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ")", 1, , , genmTraceLineColor.Black)
                        mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> RaiseEvent RunWorkItem mvenmCurrentWorkItemState -> " & mvenmCurrentWorkItemState.ToString, , , , genmTraceLineColor.Black, , , intWkrItmTraceThreadID)
                    End If
                End If
                Try
                    ' blnComplete is passed to the handlers along with the record and the item
                    ' ID. Its value after they return decides completion below.
                    RaiseEvent RunWorkItem(mobjFOXTechRPARecord, objWorkItemEvent.WorkItemId, blnComplete)
                Catch ex As Exception
                    If Not mobjDiag Is Nothing Then
                        If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", , , True, genmTraceLineColor.Red, , , intWkrItmTraceThreadID)
                    End If
                    ' A handler exception ends processing here. The item is put in Error and
                    ' reported through ErrorWorkItem, and the error is traced only to mobjDiag.
                    mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.Error
                    ErrorWorkItem()
                    Return
                End Try

                If Not mobjDiag Is Nothing Then
                    ' RaiseEvent calls the handlers synchronously, so the state traced here is the
                    ' one they left on return.
                    If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> RaiseEvent RunWorkItem : mvenmCurrentWorkItemState -> " & mvenmCurrentWorkItemState.ToString, , , , genmTraceLineColor.Black, , , intWkrItmTraceThreadID)
                End If
                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> RaiseEvent RunWorkItem : mvenmCurrentWorkItemState -> " & mvenmCurrentWorkItemState.ToString, , , , genmTraceLineColor.Black, , , intWkrItmTraceThreadID)
                End If

                ' BFCE-828 
                Select Case mvenmCurrentWorkItemState
                    ' The state is read after the handlers return, since the run may have moved it
                    ' to Error. Any other state completes the item only when blnComplete came
                    ' back True; otherwise nothing is reported for the item here.
                    Case genmRPACentralWorkItemRunState.Error
                        ErrorWorkItem()
                    Case Else
                        If blnComplete = True Then
                            ' For example, a state still Executing with blnComplete True completes
                            ' the item, while Executing with False reports nothing and leaves the
                            ' item to be closed elsewhere.
                            CompleteWorkItem()
                        End If
                End Select

            End If

        Catch ex As Exception
            ' Exceptions outside the handler call, such as from the conversion or
            ' InvokeWorkItemStarted, are only traced here; the state is not set to Error and
            ' ErrorWorkItem is not called.
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", , , True, genmTraceLineColor.Red, , , intWkrItmTraceThreadID)
            End If

            ' End Logging
        Finally
            ' Runs on every exit, including the early Returns, so each item's trace has a matching
            ' END line; the exit goes only to mobjDiag.
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "=========================END WORKITEM " & objWorkItemEvent.WorkItemId & "=========================", , , , genmTraceLineColor.Green)
            End If
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod, , , intWkrItmTraceThreadID)
            End If
        End Try
    End Sub
#End Region

#Region "Change Connection Async"
    ''' <summary>
    ''' ChangeConnectionAsync - Push the current Connection Async status 
    ''' </summary>
    ''' <remarks></remarks>
    Public Async Sub ChangeConnectionAsync(ByVal venmCommand As genmRPAClientCommand, Optional ByVal strStatusTag As String = "")
        ' Captured before any Await so every trace line for this command carries the thread that
        ' issued it, even after a continuation.
        Dim intCCATraceThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId

        Try
            ' Each branch has its own Try, so a failed connection call is traced and the
            ' after-call trace still runs; the outer Catch sees only errors outside those blocks.
            ' strStatusTag is sent to Central only by ConnectWithCustomStatus and is just traced
            ' by the other commands.
            Select Case venmCommand
                Case genmRPAClientCommand.Connect
                    Try
                        If Not mobjBotRPACDiag Is Nothing Then
                            If mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mobjFoxCentralClient.StartConnection()(" & strStatusTag & ")", , , , genmTraceLineColor.Black, , , intCCATraceThreadID)
                        End If
                        Await mobjFoxCentralClient.StartConnection()
                        ' A plain Connect carries no status, so any custom tag is dropped whether
                        ' the start succeeds or throws.
                        mstrCurrentStausTag = ""
                    Catch ex As Exception
                        mstrCurrentStausTag = ""
                        If Not mobjDiag Is Nothing Then
                            If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", , , True, genmTraceLineColor.Red, , , intCCATraceThreadID)
                        End If
                    End Try
                    If Not mobjDiag Is Nothing Then
                        If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft call to  mobjFoxCentralClient.StartConnection()", 0, 0, False, genmTraceLineColor.Black, True, False, intCCATraceThreadID)
                    End If
                Case genmRPAClientCommand.Disconnect
                    Try
                        If Not mobjBotRPACDiag Is Nothing Then
                            If mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mobjFoxCentralClient.CloseConnection()(" & strStatusTag & ")", , , , genmTraceLineColor.Black, , , intCCATraceThreadID)
                        End If
                        Await mobjFoxCentralClient.CloseConnection()
                        ' The tag is cleared only after CloseConnection succeeds; if closing
                        ' throws, mstrCurrentStausTag keeps its previous value.
                        mstrCurrentStausTag = ""
                    Catch ex As Exception
                        If Not mobjDiag Is Nothing Then
                            If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", , , True, genmTraceLineColor.Red, , , intCCATraceThreadID)
                        End If
                    End Try
                    If Not mobjDiag Is Nothing Then
                        If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft call to  mobjFoxCentralClient.CloseConnection()", 0, 0, False, genmTraceLineColor.Black, True, False, intCCATraceThreadID)
                    End If
                Case genmRPAClientCommand.ConnectWithCustomStatus
                    Try
                        If Not mobjBotRPACDiag Is Nothing Then
                            If mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mobjFoxCentralClient.StartConnectionWithState(" & strStatusTag & ")", , , , genmTraceLineColor.Black, , , intCCATraceThreadID)
                        End If
                        ' The tag is passed through unchanged as the state Central should show for
                        ' this connection.
                        Await mobjFoxCentralClient.StartConnectionWithState(strStatusTag)
                        If Not mobjDiag Is Nothing Then
                            If mobjDiag.IsTraceOn Then
                                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft call to  mobjFoxCentralClient.StartConnectionWithState()", 0, 0, False, genmTraceLineColor.Black, True, False, intCCATraceThreadID)
                                ' GetConnectionState is called only when tracing is on, purely to
                                ' record the state reached after the start.
                                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "ConnectionState = " & GetConnectionState(), 0, 0, False, genmTraceLineColor.Black, True, False, intCCATraceThreadID)
                            End If
                        End If
                        ' Stored only after the call returns, so a failure leaves the tag cleared
                        ' instead of naming a status that was never sent. For example, a
                        ' successful ConnectWithCustomStatus with "Paused" leaves "Paused", and a
                        ' later Connect resets it to "".
                        mstrCurrentStausTag = strStatusTag
                    Catch ex As Exception
                        mstrCurrentStausTag = ""
                        If Not mobjDiag Is Nothing Then
                            If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", , , True, genmTraceLineColor.Red, , , intCCATraceThreadID)
                        End If
                    End Try
                    If Not mobjDiag Is Nothing Then
                        If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft call to  mobjFoxCentralClient.StartConnectionWithState(" & strStatusTag & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intCCATraceThreadID)
                    End If
                ' Any other command makes no connection call and leaves the status tag untouched;
                ' it is only traced to both logs.
                Case Else
                    If Not mobjDiag Is Nothing Then
                        If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Invalid Enum -> " & venmCommand.ToString, , , , genmTraceLineColor.Black, , , intCCATraceThreadID)
                    End If
                    If Not mobjBotRPACDiag Is Nothing Then
                        If mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Invalid Enum -> " & venmCommand.ToString, , , , genmTraceLineColor.Black, , , intCCATraceThreadID)
                    End If
            End Select
        Catch ex As Exception
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", , , True, genmTraceLineColor.Red, , , intCCATraceThreadID)
            End If
        Finally
            ' The exit line goes only to mobjDiag, whatever branch ran and whether or not it
            ' failed.
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod, , , intCCATraceThreadID)
            End If
        End Try
    End Sub
#End Region

End Class
