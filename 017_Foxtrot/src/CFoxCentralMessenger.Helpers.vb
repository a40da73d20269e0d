' Helper routines that manage the messenger's client link to the central server and translate
' records between the bot's record type and the central model. CreateRPAClient builds a
' FoxCentralClient from the base URL, bot name and product version, then wires nine server events
' to the Receive handlers. CloseRPAClient unhooks those same nine handlers, closes the connection
' when it is open, and drops the client; CreateRPAClient calls it first whenever a client already
' exists. ConvertCentralRecordToBotRecord stores the key and type of a field that fails in the
' aborted-action fields, and CreateErrorMessage later reads those fields to build its text. The
' Raise methods forward to the class's events, and RaiseResume also moves the current work item on
' to completion or error.
Imports FOXEnum
Imports FOXDiag.modDiag
Imports FoxCentral.Integration.Clients
Imports FoxCentral.Integration.Models
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Security.Authentication

Partial Public Class CFoxCentralMessenger
    Implements IDisposable

#Region " Member Variables "

    '-- Bot Member Variables
    '-- Bot bring this in from RPA Central to get the Diag object for the BOT, so just use it this way
#End Region

#Region " Private Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Closes the RPA client connection to the RPACentral server.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub CloseRPAClient()
        ' The thread id is captured once so every trace line this call writes carries the same id,
        ' even though the close it starts is asynchronous.
        Dim intCurrentThreadID As Integer = Thread.CurrentThread.ManagedThreadId
        Try
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
            If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn = True Then mobjBotRPACDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)

            ' This expects mobjFoxCentralClient to be set, and CreateRPAClient only calls it when
            ' it is. The nine removals mirror the AddHandler calls in CreateRPAClient one for one.
            ' A handler added there but not removed here would keep the old client delivering
            ' events to this instance after it is replaced.
            RemoveHandler mobjFoxCentralClient.PausedReceiver, AddressOf Me.ReceivePause
            RemoveHandler mobjFoxCentralClient.CancelReceiver, AddressOf Me.ReceiveCancel
            RemoveHandler mobjFoxCentralClient.ContinuedReceiver, AddressOf Me.ReceiveResume
            RemoveHandler mobjFoxCentralClient.StatusUpdateRequestReceiver, AddressOf Me.ReceiveStatusRequest
            RemoveHandler mobjFoxCentralClient.WorkItemReceiver, AddressOf Me.ReceiveWorkItem
            RemoveHandler mobjFoxCentralClient.JobInstancePreTaskReceiver, AddressOf Me.ReceivePreTask
            RemoveHandler mobjFoxCentralClient.JobInstancePostTaskReceiver, AddressOf Me.ReceivePostTask
            RemoveHandler mobjFoxCentralClient.ResetBotReceiver, AddressOf Me.ReceiveResetBot
            RemoveHandler mobjFoxCentralClient.RestartReceiver, AddressOf Me.ReceiveRPACentralRestart

            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Bef -> ChangeConnectionAsync(genmRPAClientCommand.CloseConnection) mblnIsBotMode -> " & mblnIsBotMode.ToString, , , , , bNewLine:=True, intThreadId:=intCurrentThreadID)
            ' The close has its own Try so that a failure while closing is only logged. Execution
            ' still reaches the line below that releases the client.
            Try
                ' A close is only requested from the Connected state. In any other state the
                ' client is simply released without a close command.
                If mobjFoxCentralClient.ConnectionState = FoxCentral.Integration.Models.ConnectionState.Connected Then
                    ChangeConnectionAsync(genmRPAClientCommand.CloseConnection, "")
                End If
            Catch ex As Exception
                If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Error = '" & ex.ToString & "'", , , True, genmTraceLineColor.tlcError, bNewLine:=True, intThreadId:=intCurrentThreadID)
            End Try
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Aft -> hangeConnectionAsync(genmRPAClientCommand.CloseConnection)", , , , , bNewLine:=True, intThreadId:=intCurrentThreadID)

            ' a - newly initialized objects, go to garbage collection so set equal to nothing
            mobjFoxCentralClient = Nothing

        Catch ex As Exception
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Error = '" & ex.ToString & "'", , , True, genmTraceLineColor.tlcError, bNewLine:=True, intThreadId:=intCurrentThreadID)
        Finally
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
        End Try
    End Sub


    ''' <summary>
    ''' Builds one central CRecord per entry in the bot record's value dictionary. The type for each
    ''' entry comes from the type dictionary under the same key. If the value dictionary is empty,
    ''' the result is an empty list. Any exception, such as a key that has a value but no type,
    ''' makes the function return Nothing, so callers must tell Nothing (failure) apart from an
    ''' empty list.
    ''' </summary>
    Private Function ConvertBotRecordToCentralRecord(ByVal objBotRecord As FOXTechRPABot.CRecord) As List(Of FoxCentral.Integration.Models.CRecord)
        Dim intCurrentThreadID As Integer = Thread.CurrentThread.ManagedThreadId
        Dim lstCRecords As List(Of FoxCentral.Integration.Models.CRecord) = Nothing

        Try
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
            If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn = True Then mobjBotRPACDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)

            lstCRecords = New List(Of CRecord)
            ' Entries come out in the dictionary's enumeration order, and each one becomes a
            ' single element of the list.
            For Each objBotfield As KeyValuePair(Of String, Object) In objBotRecord.FieldValueDictionary
                Dim objCRecord As New CRecord() With {
                            .Key = objBotfield.Key,
                            .Value = New FoxCentral.Integration.Models.CRecordValue
                            }
                objCRecord.Value.Value = objBotfield.Value
                ' The indexer throws when the key is missing from FieldTypeDictionary. The Catch
                ' below turns that into a Nothing result, not a partial list.
                objCRecord.Value.Type = objBotRecord.FieldTypeDictionary(objBotfield.Key)
                If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "-----------------Building field to send back to RPA Central-------------------", , , , , bNewLine:=True, intThreadId:=intCurrentThreadID)
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Key -> " & objCRecord.Key, , , , , bNewLine:=True, intThreadId:=intCurrentThreadID)
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Value -> " & Convert.ToString(objCRecord.Value.Value), , , , , bNewLine:=True, intThreadId:=intCurrentThreadID)
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Type -> " & objCRecord.Value.Type, , , , , bNewLine:=True, intThreadId:=intCurrentThreadID)
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "------------------------------------------------------------------------------", , , , , bNewLine:=True, intThreadId:=intCurrentThreadID)
                End If
                lstCRecords.Add(objCRecord)
            Next
        Catch ex As Exception
            ' The partly built list is dropped so that a caller never receives a record with only
            ' some of its fields.
            lstCRecords = Nothing
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Error = '" & ex.ToString & "'", , , True, genmTraceLineColor.tlcError, bNewLine:=True, intThreadId:=intCurrentThreadID)
        Finally
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
        End Try
        Return lstCRecords
    End Function

    ''' <summary>
    ''' Builds one bot record from an array of central key/value/type entries. Each key is added to
    ''' both the value and the type dictionaries. The function returns Nothing if any entry fails,
    ''' for example when a key repeats and Add throws. The failing key and type are then left for
    ''' CreateErrorMessage to report. If the array is Nothing, the loop throws before any key is
    ''' read, and the aborted fields are set to empty strings.
    ''' </summary>
    Private Function ConvertCentralRecordToBotRecord(ByVal objCentralRecord As FoxCentral.Integration.Models.CRecord()) As FOXTechRPABot.CRecord
        Dim intCurrentThreadID As Integer = Thread.CurrentThread.ManagedThreadId
        Dim objBotRecord As FOXTechRPABot.CRecord = New FOXTechRPABot.CRecord
        Dim strKey As String = String.Empty
        Dim strType As String = String.Empty
        ' intCount is only used as the index shown in the trace line.
        Dim intCount As Integer = 0

        Try
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
            If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn = True Then mobjBotRPACDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
            ' strKey and strType are set before each Add, so if a field fails they still name
            ' that field for the error message.
            For Each objCentralField As FoxCentral.Integration.Models.CRecord In objCentralRecord
                strKey = objCentralField.Key.ToString
                strType = objCentralField.Value.Type.ToString
                ' Add, unlike assigning through the indexer, throws on a duplicate key. For
                ' entries with keys "Id", "Name" and "Id", the third Add fails, and strKey still
                ' holds "Id".
                objBotRecord.FieldValueDictionary.Add(objCentralField.Key, objCentralField.Value.Value)
                objBotRecord.FieldTypeDictionary.Add(objCentralField.Key, objCentralField.Value.Type)
                If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "objCentralRecord[" & intCount & "] = Key(" & objCentralField.Key & "), Value(" & Convert.ToString(objCentralField.Value.Value) & "), Type(" & objCentralField.Value.Type.ToString & ")", , , , , bNewLine:=True, intThreadId:=intCurrentThreadID)
                intCount += 1
            Next
        Catch ex As Exception
            ' The field key goes into the action-name slot and the type into the action-number
            ' slot. CreateErrorMessage's invalid-value message reads them in exactly those roles.
            mstrAbortedActionName = strKey
            mstrAbortedActionNo = strType
            ' The record may already hold some fields, so it is disposed rather than returned half
            ' filled.
            If Not objBotRecord Is Nothing Then
                objBotRecord.Dispose()
                objBotRecord = Nothing
            End If
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Error = '" & ex.ToString & "'", , , True, genmTraceLineColor.tlcError, bNewLine:=True, intThreadId:=intCurrentThreadID)
        Finally
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
        End Try
        Return objBotRecord
    End Function

    Private Sub CreateErrorMessage(ByRef strMsg As String)
        Dim intCurrentThreadID As Integer = Thread.CurrentThread.ManagedThreadId
        Dim intErrNo As Integer
        Dim strSource As String
        Dim strErrDesc As String

        ' Any runtime error jumps to ErrorHandler, which logs it and resumes at the statement
        ' after the one that failed. Message building goes on with whatever strMsg holds by then.
        On Error GoTo ErrorHandler

        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)

        ' Error text that already ends in "." only gets two trailing spaces. Other text gets ".  "
        ' added. An empty error starts the message with "Error: ".
        If mstrAbortedActionError.Length > 0 Then
            If mstrAbortedActionError.EndsWith(".") Then
                strMsg = mstrAbortedActionError & "  "
            ElseIf mstrAbortedActionError = genmActionErrorType.aetInvalidValueInfo.ToString Then
                strMsg = "While processing this data set record, the value that was passed in for the data field '" & mstrAbortedActionName & "' did not match the data type '" & mstrAbortedActionNo & "'.  This record was NOT processed."
            Else
                strMsg = mstrAbortedActionError & ".  "
            End If
        Else
            strMsg = "Error: "
        End If
        If mstrAbortedTaskName.Length > 0 Then
            ' For an invalid value, the line number is not added, because mstrAbortedActionNo
            ' holds a type name there, not a line. Only the task is appended.
            If mstrAbortedActionError = genmActionErrorType.aetInvalidValueInfo.ToString Then
                strMsg = strMsg & "  In task '" & mstrAbortedTaskName & "'."
            ElseIf mstrAbortedActionNo.Length > 0 Then
                strMsg = strMsg & "In task '" & mstrAbortedTaskName & "' line " & mstrAbortedActionNo
                If mstrAbortedActionName.Length > 0 Then
                    strMsg = strMsg & ", action '" & mstrAbortedActionName & "'."
                Else
                    strMsg = strMsg & "."
                End If
            Else
                ' With a task but no line number, the action name follows the task directly, for
                ' example "In task 'Login' action 'Click'.". If there is no action name, the text
                ' just closes with ".".
                strMsg = strMsg & "In task '" & mstrAbortedTaskName & "'"
                If mstrAbortedActionName.Length > 0 Then
                    strMsg = strMsg & " action '" & mstrAbortedActionName & "'."
                Else
                    strMsg = strMsg & "."
                End If
            End If
        Else
            If mstrAbortedActionNo.Length > 0 Then
                ' Without a task, the invalid-value case adds no location at all, because its line
                ' slot holds a type name.
                If mstrAbortedActionError <> genmActionErrorType.aetInvalidValueInfo.ToString Then
                    strMsg = strMsg & "On line " & mstrAbortedActionNo
                    If mstrAbortedActionName.Length > 0 Then
                        strMsg = strMsg & ", action '" & mstrAbortedActionName & "'."
                    Else
                        strMsg = strMsg & "."
                    End If
                End If
            Else
                ' With neither a task nor a line number, only the action name is added. If that is
                ' empty too, the message ends with the error text alone.
                If mstrAbortedActionName.Length > 0 Then
                    strMsg = strMsg & "On action '" & mstrAbortedActionName & "'."
                End If
            End If
        End If

        ' Switching to Resume Next means a failure in the exit trace is skipped, so it does not
        ' re-enter ErrorHandler.
        On Error Resume Next
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
        Exit Sub

ErrorHandler:
        intErrNo = Err.Number
        strErrDesc = Err.Description
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod(), intErrNo, strErrDesc)
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod(), intErrNo, strErrDesc)
        ' Resume Next continues with the statement after the one that raised the error. The rest
        ' of the message is still built, and the method still reaches its exit.
        Resume Next
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initializes the RPA client and connects to the RPACentral server.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Private Sub CreateRPAClient()
        ' Creates the client and registers its events. The method itself makes no connect call.
        ' Any failure is only traced, so callers cannot tell from this method whether
        ' mobjFoxCentralClient was built.
        Dim intCurrentThreadID As Integer = Thread.CurrentThread.ManagedThreadId
        Dim strUserName As String = String.Empty
        Dim uriBuilder As UriBuilder
        Dim strBotName As String
        Dim strSoftwareVersion As String

        Try
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
            If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn = True Then mobjBotRPACDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
            ' An existing client is closed first, so its handlers are removed before the field is
            ' overwritten. Without this, events from the old client would still reach this
            ' instance.
            If Not mobjFoxCentralClient Is Nothing Then CloseRPAClient()

            ' Round-tripping through UriBuilder rewrites the stored base URL into UriBuilder's
            ' canonical form; a string without a scheme is given http. A string that cannot be
            ' parsed throws here, which leaves the old client already closed and no new one
            ' created.
            uriBuilder = New UriBuilder(mstrFoxCentralBaseUrl)
            mstrFoxCentralBaseUrl = uriBuilder.ToString()

            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "mstrFoxCentralBaseUrl = [" & mstrFoxCentralBaseUrl & "]", , , , , bNewLine:=True, intThreadId:=intCurrentThreadID)
            ' IIf evaluates both arguments, so GetDefaultBotName runs even when a configured bot
            ' name exists. A name that is empty or only whitespace falls back to the default.
            strBotName = IIf(Not String.IsNullOrWhiteSpace(mstrRPACentralBotName), mstrRPACentralBotName, mobjWin32Helper.GetDefaultBotName())
            strSoftwareVersion = mobjWin32Helper.ProductVersion
            'RPAClient will be used to communicate with RPA Central server
            mobjFoxCentralClient = New FoxCentralClient(mstrFoxCentralBaseUrl, Environment.MachineName, strSoftwareVersion, strBotName)

            'Register events
            AddHandler mobjFoxCentralClient.PausedReceiver, AddressOf Me.ReceivePause
            ' These nine handlers must stay in step with the RemoveHandler list in CloseRPAClient.
            AddHandler mobjFoxCentralClient.CancelReceiver, AddressOf Me.ReceiveCancel
            AddHandler mobjFoxCentralClient.ContinuedReceiver, AddressOf Me.ReceiveResume
            AddHandler mobjFoxCentralClient.StatusUpdateRequestReceiver, AddressOf Me.ReceiveStatusRequest
            AddHandler mobjFoxCentralClient.WorkItemReceiver, AddressOf Me.ReceiveWorkItem
            AddHandler mobjFoxCentralClient.JobInstancePreTaskReceiver, AddressOf Me.ReceivePreTask
            AddHandler mobjFoxCentralClient.JobInstancePostTaskReceiver, AddressOf Me.ReceivePostTask
            AddHandler mobjFoxCentralClient.ResetBotReceiver, AddressOf Me.ReceiveResetBot
            AddHandler mobjFoxCentralClient.RestartReceiver, AddressOf Me.ReceiveRPACentralRestart

        Catch ex As Exception
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Error = '" & ex.ToString & "'", , , True, genmTraceLineColor.tlcError, bNewLine:=True, intThreadId:=intCurrentThreadID)
        Finally
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
        End Try
    End Sub


    ''' <summary>
    ''' Raises PauseWorkItemEvent synchronously on the calling thread. An error raised by a handler
    ''' is logged by ErrorHandler, and execution then resumes after the RaiseEvent.
    ''' </summary>
    Private Function RaisePauseEvent() As Task
        Dim intCurrentThreadID As Integer = Thread.CurrentThread.ManagedThreadId
        Dim intErrNo As Integer
        Dim strErrDesc As String

        On Error GoTo ErrorHandler

        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
        If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn = True Then mobjBotRPACDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)

        RaiseEvent PauseWorkItemEvent()

        ' Resume Next here keeps a failure in the exit trace from looping back into ErrorHandler.
        On Error Resume Next
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
        Exit Function

ErrorHandler:
        intErrNo = Err.Number
        strErrDesc = Err.Description
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod(), intErrNo, strErrDesc)
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod(), intErrNo, strErrDesc)
        Resume Next
    End Function

    ''' <summary>
    ''' Raises PostTaskWorkItem between before and after trace lines. If an error occurs, the
    ''' handler logs it and the Sub ends there, so the after and exit traces are not written.
    ''' </summary>
    Private Sub RaisePostTask()
        Dim intCurrentThreadID As Integer = Thread.CurrentThread.ManagedThreadId
        Dim intErrNo As Integer
        Dim strErrDesc As String

        On Error GoTo ErrorHandler

        If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn = True Then mobjBotRPACDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Bef -> RaiseEvent PostTask", , , True, , bNewLine:=True, intThreadId:=intCurrentThreadID)

        RaiseEvent PostTaskWorkItem()
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Aft -> RaiseEvent PostTask", , , True, , bNewLine:=True, intThreadId:=intCurrentThreadID)

        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
        Exit Sub

ErrorHandler:
        intErrNo = Err.Number
        strErrDesc = Err.Description

        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod(), intErrNo, strErrDesc)
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod(), intErrNo, strErrDesc)
    End Sub

    ''' <summary>
    ''' Marks the current work item as being processed, hides the skip-record button, and raises
    ''' ResumeWorkItemEvent with the current record. It then decides the outcome from the state and
    ''' flag as they stand after the event.
    ''' </summary>
    Private Sub RaiseResume()
        Dim intCurrentThreadID As Integer = Thread.CurrentThread.ManagedThreadId
        Dim intErrNo As Integer
        Dim strErrDesc As String
        ' The flag starts False. CompleteWorkItem runs only if it is True once the event returns.
        Dim blnStartNewWorkItem As Boolean = False

        On Error GoTo ErrorHandler

        If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID) : mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") Changes to " & genmRPACentralWorkItemRunState.wirsBeingProcessed.ToString, 1, , , , bNewLine:=True)
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "=========================RESUMING WORKITEM " & mintCurrentWorkItemID & "=========================", , , , genmTraceLineColor.tlcQuestion, bNewLine:=True) : mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") Changes to " & genmRPACentralWorkItemRunState.wirsBeingProcessed.ToString, 1, , , , bNewLine:=True)
        ' The state is set before the event is raised, so handlers see the item as being processed
        ' while they run.
        mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.wirsBeingProcessed
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ")", 1, , , , bNewLine:=True)
        If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn = True Then mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ")", 1, , , , bNewLine:=True)

        RaiseEvent HideSkipRecordButton()

        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Bef -> RaiseEvent ResumeWorkItem", , , True, , bNewLine:=True, intThreadId:=intCurrentThreadID)
        RaiseEvent ResumeWorkItemEvent(mobjFOXTechRPARecord, blnStartNewWorkItem)

        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Aft -> RaiseEvent ResumeWorkItem", , , True, , bNewLine:=True, intThreadId:=intCurrentThreadID)

        ' The state is read after the event, so a handler that set wirsCompleteWithErrors sends
        ' the item to ErrorWorkItem. In that case CompleteWorkItem is not called, even when the
        ' flag is True.
        Select Case mvenmCurrentWorkItemState
            Case genmRPACentralWorkItemRunState.wirsCompleteWithErrors
                ErrorWorkItem()
            Case Else
                If blnStartNewWorkItem Then CompleteWorkItem()
        End Select

        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "=========================RESUME ENDED WORKITEM " & mintCurrentWorkItemID & "=========================", , , , genmTraceLineColor.tlcQuestion, bNewLine:=True)

        Exit Sub

ErrorHandler:
        intErrNo = Err.Number
        strErrDesc = Err.Description
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod(), intErrNo, strErrDesc)
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod(), intErrNo, strErrDesc)
        ' On error, the method logs and exits without restoring the previous state, which stays at
        ' wirsBeingProcessed.
        Exit Sub
    End Sub

    ''' <summary>
    ''' Passes on the updated base URL
    ''' </summary>
    ''' <param name="StrUrl">The new URL</param>
    ''' <remarks></remarks>
    Private Sub UpdateURL(StrUrl As String)

        ' Only raises UpdateFoxCentralBaseUrl with the given URL. mstrFoxCentralBaseUrl and the
        ' current client are left unchanged here, so any change depends on the event's handlers.
        Dim intCurrentThreadID As Integer = Thread.CurrentThread.ManagedThreadId

        Try
            If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn = True Then mobjBotRPACDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then
                mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Bef -> RaiseEvent UpdateFoxCentralBaseUrl(" & StrUrl & ")", , , , , bNewLine:=True, intThreadId:=intCurrentThreadID)
            End If
            RaiseEvent UpdateFoxCentralBaseUrl(StrUrl)

            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Aft -> RaiseEvent UpdateFoxCentralBaseUrl(" & StrUrl & ")", , , , , bNewLine:=True, intThreadId:=intCurrentThreadID)
        Catch ex As Exception
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "Error = '" & ex.ToString & "'", , , True, genmTraceLineColor.tlcError, bNewLine:=True, intThreadId:=intCurrentThreadID)
        Finally
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn = True Then mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod(), , , intCurrentThreadID)
        End Try
    End Sub


#End Region

#Region " Public Properties "
#End Region

End Class
