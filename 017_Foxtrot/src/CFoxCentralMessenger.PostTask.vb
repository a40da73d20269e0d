' Handles the post-task stage of a job instance. It marks the current work item as in post-task
' and reports the start to the central client. It then copies the project's output variables,
' starts the local post-task work, reports completion with those variables, and finally settles
' the work item state and any close request. Each failure in a remote call or event raise is
' caught and traced, so the later steps still run. The handler shares mvenmCurrentWorkItemState
' and mintCurrentJobInstanceID with the rest of the class, and it moves the state back to Waiting
' only when nothing changed it away from PostTask meanwhile.
Imports System.Security.Cryptography.X509Certificates
Imports System.String
Imports System.Threading
Imports NorroVex
Imports FOXConstants
Imports FOXControls
Imports FOXCore
Imports FOXDiag
Imports FOXEnum
Imports FOXProject
Imports FOXSession
Imports FoxCentral.Integration
Imports FoxCentral.Integration.Models
Imports Newtonsoft.Json

Partial Public Class CFoxCentralMessenger
    Implements IDisposable

#Region " Events "    

#Region " Receive Task Events "

    ''' <summary>
    ''' Because this is an Async Sub, the code raising the event gets control back at the first
    ''' Await and cannot observe when the handler finishes or any exception it throws, so every
    ''' exception is caught inside.
    ''' </summary>
    Private Async Sub ReceivePostTask(objSender As Object, objPostTaskEvent As PrePostTaskEventArgs)

        ' Captured once before any Await so every trace line carries the thread that entered the
        ' handler, even when code after an Await resumes on another thread.
        Dim intThreadID As Integer = Thread.CurrentThread.ManagedThreadId
        Dim objOutputVars As List(Of CVar) = Nothing
        Dim objVar As CVar = Nothing
        ' No statement in this method assigns it after this line; it is passed to ClosedByCloseMe
        ' and read in the Finally block to decide whether SessionTerminate is raised.
        Dim blnCloseMe As Boolean = False

        Try

            If mobjDiag IsNot Nothing Then

                ' Every trace call is guarded by a null check and IsTraceOn, so with a diagnostic
                ' object missing or tracing off the handler's work is unchanged.
                If mobjDiag.IsTraceOn Then _
                    mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod(), threadId:=intThreadID)

            End If

            '-- PostTask: Change State
            If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Bef -> mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString}) Changes to {genmRPACentralWorkItemRunState.PostTask.ToString}")

            ' mobjBotRPACDiag is a second trace target; each state change is written to both
            ' objects when they are present.
            If mobjBotRPACDiag IsNot Nothing Then If mobjBotRPACDiag.IsTraceOn Then _
                mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Bef -> mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString}) Changes to {genmRPACentralWorkItemRunState.PostTask.ToString}")

            ' Set before any remote call so code reading the shared state sees PostTask for the
            ' whole stage; the Finally block compares against this value to tell whether something
            ' changed it meanwhile.
            Me.mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.PostTask

            If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Aft -> Change mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString})")

            If mobjBotRPACDiag IsNot Nothing Then If mobjBotRPACDiag.IsTraceOn Then _
                mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Aft -> Change mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString})")

            ' This branch only chooses which trace line is written; neither side skips any of the
            ' later steps.
            If objPostTaskEvent IsNot Nothing Then

                If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"objPostTaskEvent.JobInstanceId({objPostTaskEvent.JobInstanceId})", 0, threadId:=intThreadID)

                If mobjBotRPACDiag IsNot Nothing Then If mobjBotRPACDiag.IsTraceOn Then _
                    mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"objPostTaskEvent.JobInstanceId({objPostTaskEvent.JobInstanceId})", 0, threadId:=intThreadID)

            Else

                If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "objPostTaskEvent is NOTHING!", 0, threadId:=intThreadID)

                If mobjBotRPACDiag IsNot Nothing Then If mobjBotRPACDiag.IsTraceOn Then _
                    mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), "objPostTaskEvent is NOTHING!", 0, threadId:=intThreadID)

            End If

            If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Bef -> mobjFoxCentralClient.InvokeJobInstancePostTaskStarted({objPostTaskEvent.JobInstanceId})", 0,
                                      threadId:=intThreadID)

            ' A failure to report the start is traced and swallowed, so the output variables are
            ' still collected and completion is still reported.
            Try

                Await Me.mobjFoxCentralClient.InvokeJobInstancePostTaskStarted(objPostTaskEvent.JobInstanceId)

            Catch excp As Exception
                If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Error = '{excp.ToString}'", 0, 0, True, FOXEnum.genmTraceLineColor.Red, threadId:=intThreadID)

                If mobjBotRPACDiag IsNot Nothing Then If mobjBotRPACDiag.IsTraceOn Then _
                    mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Error = '{excp.ToString}'", 0, 0, True, FOXEnum.genmTraceLineColor.Red, threadId:=intThreadID)

            End Try


            ' These two trace lines go to mobjDiag only; mobjBotRPACDiag gets no matching pair.
            If mobjDiag IsNot Nothing Then
                If mobjDiag.IsTraceOn Then
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Aft -> mobjFoxCentralClient.InvokeJobInstancePostTaskStarted({objPostTaskEvent.JobInstanceId})", 0, threadId:=intThreadID)
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Bef -> Returning Output Vars for JobInstanceId({objPostTaskEvent.JobInstanceId})", 0, threadId:=intThreadID)
                End If
            End If


            ' Created fresh on every call; if the project has no output variables, the completion
            ' report receives an empty list rather than Nothing.
            objOutputVars = New List(Of CVar)

            ' Only variables flagged as output are copied. For example, a project with three
            ' variables of which one has OutputVariable True yields a one-item list.
            For Each objPVar As CVariable In Me.mobjProject.Variables

                If objPVar.OutputVariable = True Then

                    ' Each output variable gets its own new CVar, so the list holds separate
                    ' objects rather than the project's CVariable instances; the value is read
                    ' with bEncoded:=False and stored through SetValue.
                    objVar = New CVar()
                    objVar.Name = objPVar.Name
                    objVar.DataType = objPVar.DataType
                    objVar.Culture = objPVar.Culture
                    objVar.Description = objPVar.Description
                    objVar.InputVariable = objPVar.InputVariable
                    objVar.InputVarRequired = objPVar.InputVarRequired
                    objVar.OutputVariable = objPVar.OutputVariable
                    objVar.OutputVarRequired = objPVar.OutputVarRequired
                    objVar.SetValue(objPVar.Value(bEncoded:=False))

                    If mobjDiag IsNot Nothing Then
                        If mobjDiag.IsTraceOn Then
                            With objVar
                                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Output Var: Name({ .Name}), Value({ .Value(False).ToString}), DataType({ .DataType.ToString}), Input({ .InputVariable.ToString}), InputRequired({ .InputVarRequired.ToString}), Output({ .OutputVariable.ToString}), OutputRequired({ .OutputVarRequired.ToString})", 0, threadId:=intThreadID)
                            End With
                        End If
                    End If

                    If mobjBotRPACDiag IsNot Nothing Then
                        If mobjBotRPACDiag.IsTraceOn Then
                            With objVar
                                mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Output Var: Name({ .Name}), Value({ .Value(False).ToString}), DataType({ .DataType.ToString}), Input({ .InputVariable.ToString}), InputRequired({ .InputVarRequired.ToString}), Output({ .OutputVariable.ToString}), OutputRequired({ .OutputVarRequired.ToString})", 0, threadId:=intThreadID)
                            End With
                        End If
                    End If

                    objOutputVars.Add(objVar)

                End If

            Next

            ' RaisePostTask is started through BeginInvoke without waiting for it, so the
            ' completion report below can be sent while RaisePostTask is still running; the output
            ' variables were gathered before it starts.
            Dim objRunPostTask As New PostTaskEventDelegate(AddressOf RaisePostTask)
            objRunPostTask.BeginInvoke(Nothing, Nothing)


            If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Bef -> mobjFoxCentralClient.InvokeJobInstancePostTaskCompleted({objPostTaskEvent.JobInstanceId})", 0,
                                      threadId:=intThreadID)

            ' Sends the gathered output variables with the completion; a failure is traced and
            ' swallowed, and the job instance ID is still cleared below.
            Try

                Await Me.mobjFoxCentralClient.InvokeJobInstancePostTaskCompleted(objPostTaskEvent.JobInstanceId, objOutputVars)

            Catch excp As Exception
                If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Error = '{excp.ToString}'", 0, 0, True, FOXEnum.genmTraceLineColor.Red, threadId:=intThreadID)

                If mobjBotRPACDiag IsNot Nothing Then If mobjBotRPACDiag.IsTraceOn Then _
                    mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Error = '{excp.ToString}'", 0, 0, True, FOXEnum.genmTraceLineColor.Red, threadId:=intThreadID)

            End Try

            ' This after-trace goes to mobjBotRPACDiag only, while the matching before-trace went
            ' to mobjDiag only.
            If mobjBotRPACDiag IsNot Nothing Then If mobjBotRPACDiag.IsTraceOn Then _
                mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Aft -> mobjFoxCentralClient.InvokeJobInstancePostTaskCompleted({objPostTaskEvent.JobInstanceId})", 0,
                                  threadId:=intThreadID)


            ' Cleared after the completion report whether or not that report succeeded, so the
            ' messenger no longer holds this job instance as current.
            mintCurrentJobInstanceID = 0

            ' The raise has its own Try so an exception from a handler is traced here instead of
            ' skipping to the outer Catch; either way the Finally block still runs.
            Try

                '-- If the PostTask Completed was triggered by a EndOfDay or Logout and was not in a Running or paused state
                '-- then CLOSE ME!
                RaiseEvent ClosedByCloseMe(blnCloseMe)

            Catch excp As Exception
                If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Error = '{excp.ToString}'", 0, 0, True, FOXEnum.genmTraceLineColor.Red, threadId:=intThreadID)

            End Try

        Catch excp As Exception
            ' Catches anything the inner Try blocks do not handle, such as a failure while copying
            ' output variables; the remaining steps are skipped but the Finally block still
            ' settles the state.
            If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Error = '{excp.ToString}'", 0, 0, True, FOXEnum.genmTraceLineColor.Red, threadId:=intThreadID)

        Finally

            ' Clears only the last copied variable reference; the list itself was already handed
            ' to the completion call.
            objVar = Nothing

            If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Bef -> mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString}) Changes to {genmRPACentralWorkItemRunState.Waiting.ToString}")

            If mobjBotRPACDiag IsNot Nothing Then If mobjBotRPACDiag.IsTraceOn Then _
                mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Bef -> mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString}) Changes to {genmRPACentralWorkItemRunState.Waiting.ToString}")

            ' Example: if the state is still PostTask it becomes Waiting; if something set it to
            ' another value during the awaits above, it is left as found and a red trace line
            ' records that.
            If mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.PostTask Then
                '-- Should be in 'Waiting' state
                mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.Waiting

            Else

                '-- Do not Change the Current Work Item State, since this could have a working item pull in another JobInstance that
                '-- can be placed into motion.
                If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                    mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $" mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString}) is not 'PostTask' DO NOT ALTER THE CURRENT WORK ITEM STATE!!!",
                              1, 0, False, FOXEnum.genmTraceLineColor.Red)

                If mobjBotRPACDiag IsNot Nothing Then If mobjBotRPACDiag.IsTraceOn Then _
                    mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $" mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString}) is not 'PostTask' DO NOT ALTER THE CURRENT WORK ITEM STATE!!!",
                          1, 0, False, FOXEnum.genmTraceLineColor.Red)

            End If


            If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Aft -> Change mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString})")

            If mobjBotRPACDiag IsNot Nothing Then If mobjBotRPACDiag.IsTraceOn Then _
                mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Aft -> Change mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString})")


            ' Checked after the state has been settled, so SessionTerminate is raised only once
            ' the work item state from this handler is final.
            If blnCloseMe Then

                ' Exceptions from SessionTerminate handlers are traced and swallowed so the exit
                ' trace below is still written.
                Try

                    RaiseEvent SessionTerminate(False, False)

                Catch excp As Exception
                    If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                        mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod(), $"Error = '{excp.ToString}'", 0, 0, True, FOXEnum.genmTraceLineColor.Red, threadId:=intThreadID)

                End Try

            End If


            ' The exit trace is the last step and is reached on every path through the Finally
            ' block, including after caught errors.
            If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then _
                mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod(), threadId:=intThreadID)

        End Try

    End Sub

#End Region


#End Region


End Class
