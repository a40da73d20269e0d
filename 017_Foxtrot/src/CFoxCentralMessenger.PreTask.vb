#Region "Imports"

Imports System.Threading
Imports System.Reflection
Imports FoxCentral.Integration
Imports FoxCentral.Integration.Enums
Imports FoxCentral.Integration.Models
Imports System.Net.WebSockets
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports FOXDiag.CDiag
Imports FOXEnum.TR008_Diag
Imports RPACentralHelper.CRPACentralHelper
Imports FOXTechRPABot
Imports FOXTarget.CTarget
Imports System.Runtime.InteropServices
Imports FOXSession.CSession
Imports FOXWin32.CWin32
Imports FOXEnum.TR021_TechFoxCentralIntegration
Imports FOXEnum
Imports FOXLicenseControls
Imports FOXLicenseControls.CSecurityBadge

#End Region

Partial Public Class CFoxCentralMessenger
#Region "Region: Receive Message Pre Task"
    ''' <summary>
    ''' Runs when the job service sends a prepare notice for a job instance. Being Async Sub,
    ''' nothing can await it, so every failure is caught and traced here rather than passed back to
    ''' the caller.
    ''' </summary>
    Private Async Sub ReceivePreTask(ByVal objSender As Object, ByVal objPreTaskEvent As PrePostTaskEventArgs)
        'Start of the Function

        Dim intCurrentManagedID = Thread.CurrentThread.ManagedThreadId
        ' objBotflowInfo starts as Nothing and is passed to LoadBotflow as it stands. A handler
        ' therefore gets Nothing for it unless GetBotflow set it first.
        Dim objBotflowInfo As RPACentralHelper.CBotflowViewModel = Nothing
        ' The outer Try has only a Finally block, so the exit trace is written both when the inner
        ' Catch handles an error and when the method returns normally.
        Try
            ' The inner Try catches anything that no nested handler took. An error here skips
            ' every later step, but the state change, if already made, stays in place.
            Try


                ' Each tracer is checked on its own because either may be Nothing or have tracing
                ' off. Only mobjDiag records enter and exit.
                If Not mobjDiag Is Nothing Then
                    ' IsTraceOn is checked before each call, so the interpolated message strings,
                    ' and the property reads inside them, are only built while tracing is on.
                    If mobjDiag.IsTraceOn Then
                        ' The managed thread ID is captured once before the first Await. After an
                        ' Await the rest of the method may resume on another thread, but every
                        ' trace line still reports the starting thread's ID.
                        mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod, 0, genmTraceLineColor.LIGHTGRAY, intCurrentManagedID)
                        ' The interpolation reads mvenmCurrentWorkItemState before the assignment
                        ' below. The line therefore shows the previous state next to the target
                        ' Tasked, for example Idle then Tasked if that was the prior value.
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Bef -> mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString}) Changes to {genmRPACentralWorkItemRunState.Tasked.ToString}", 1, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, -1)
                    End If
                End If

                ' The second tracer repeats the mobjDiag messages so both trace outputs show the
                ' same before-and-after steps.
                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn Then
                        mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Bef -> mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString}) Changes to {genmRPACentralWorkItemRunState.Tasked.ToString}", 1, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, -1)
                    End If
                End If

                ' The state becomes Tasked before the start notice is sent, so it is already
                ' Tasked even if that call fails.
                Me.mvenmCurrentWorkItemState = genmRPACentralWorkItemRunState.Tasked

                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn Then
                        ' The state is read again after the assignment, so this line confirms
                        ' Tasked as it stands.
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Aft -> Change mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString})", 1, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, -1)
                        ' JobInstanceId is only read here while tracing is on. The notice call
                        ' below reads it on every path.
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Bef -> mobjFoxCentralClient.InvokeJobInstancePreTaskStarted({objPreTaskEvent.JobInstanceId.ToString})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                    End If
                End If

                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn Then
                        mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Aft -> Change mvenmCurrentWorkItemState({Me.mvenmCurrentWorkItemState.ToString})", 1, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, -1)
                        mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Bef -> mobjFoxCentralClient.InvokeJobInstancePreTaskStarted({objPreTaskEvent.JobInstanceId.ToString})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                    End If
                End If

                ' A failed start notice is only traced. Preparation still goes on to load the
                ' botflow and report completion.
                Try
                    ' At the first Await that does not complete at once, control goes back to
                    ' whoever raised the event. The rest of preparation then runs as a
                    ' continuation, and the raiser never waits for it to finish.
                    Await Me.mobjFoxCentralClient.InvokeJobInstancePreTaskStarted(objPreTaskEvent.JobInstanceId)
                Catch objException As Exception
                    If Not mobjDiag Is Nothing Then
                        If mobjDiag.IsTraceOn Then
                            ' Exception.ToString includes the type, message and stack trace, so
                            ' the trace holds the full failure detail. The True argument goes with
                            ' the RED colour on every error line.
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & objException.ToString & "'", 0, 0, True, genmTraceLineColor.RED, True, False, intCurrentManagedID)
                        End If
                    End If

                    If Not mobjBotRPACDiag Is Nothing Then
                        If mobjBotRPACDiag.IsTraceOn Then
                            mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & objException.ToString & "'", 0, 0, True, genmTraceLineColor.RED, True, False, intCurrentManagedID)
                        End If
                    End If

                End Try


                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn Then
                        ' The "Aft" line is written whether the notice succeeded or failed. An
                        ' Error line between the "Bef" and "Aft" lines marks a failed notice.
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Aft -> mobjFoxCentralClient.InvokeJobInstancePreTaskStarted({objPreTaskEvent.JobInstanceId.ToString})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                    End If
                End If

                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn Then
                        mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Aft -> mobjFoxCentralClient.InvokeJobInstancePreTaskStarted({objPreTaskEvent.JobInstanceId.ToString})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                    End If
                End If

                ' The current job instance is recorded only after the start notice has been
                ' attempted.
                mintCurrentJobInstanceID = objPreTaskEvent.JobInstanceId


                ' These two strings are what LoadBotflow receives. Nothing may fill them: with
                ' tracing off and a failed fetch, both arrive as empty strings.
                Dim strBotflow As String = String.Empty
                Dim strDataSetSchema As String = String.Empty

                ' The payload is parsed only while mobjDiag tracing is on. With tracing off,
                ' strBotflow and strDataSetSchema stay empty until GetBotflow fills them.
                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn Then
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Checking the Botflow Payload from the pretask", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, -1)
                        ' If() short-circuits, so Length is read only when the payload is not
                        ' blank. A payload of only spaces reports "is empty!".
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Botflow payload " & If(String.IsNullOrWhiteSpace(objPreTaskEvent.ProjectFileJson), "is empty!", "has a length of: " & objPreTaskEvent.ProjectFileJson.Length), 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, -1)
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Parsing the Botflow Payload as a JSON", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, -1)
                        ' An empty or malformed ProjectFileJson makes Parse throw. That error is
                        ' only traced, and the botflow is still fetched, loaded and completion
                        ' reported below.
                        Try
                        ' JObject.Parse also throws when the top-level JSON is an array or a bare
                        ' value rather than an object. That error lands in the Catch below like
                        ' any other parse error.
                        Dim objJson = JObject.Parse(objPreTaskEvent.ProjectFileJson)
                        'Does it have a botflow?
                        If objJson.ContainsKey("Botflow") Then
                            ' JToken.ToString returns the text of a string value without quotes
                            ' and an object value as formatted JSON. A "Botflow" key with a JSON
                            ' null gives an empty string, even though ContainsKey is True.
                            strBotflow = objJson("Botflow").ToString
                            ' Only the first 100 characters go to the trace. A 40-character
                            ' botflow is shown whole, and a 250-character one is cut to its first
                            ' 100.
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, $"The Botflow Payload has a botflow -> ""{strBotflow.Substring(0, Math.Min(100, strBotflow.Length))}...""", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, -1)
                        Else
                            ' A missing key leaves strBotflow empty, and that empty value is what
                            ' LoadBotflow receives if the fetch below fails.
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "The Botflow Payload DOES NOT have a botflow value", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, -1)
                        End If
                        'Does it have a dataset schema?
                        If objJson.ContainsKey("DataSetSchema") Then
                            ' Same rules as the botflow key: a string value comes through
                            ' unquoted, and an object comes through as JSON text.
                            strDataSetSchema = objJson("DataSetSchema").ToString
                            ' The trailing "..." is added even when nothing was cut, so a
                            ' 10-character schema is shown whole followed by "...".
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, $"The Botflow Payload has a dataset schema -> ""{strDataSetSchema.Substring(0, Math.Min(100, strDataSetSchema.Length))}...""", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, -1)
                        Else
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "The Botflow Payload DOES NOT have a dataset schema value", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, -1)
                        End If
                        Catch objException As Exception
                            ' This Catch covers only the parse and key reads. It writes only to
                            ' mobjDiag, since this block runs only while that tracer is on.
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & objException.ToString & "'", 0, 0, True, genmTraceLineColor.RED, True, False, intCurrentManagedID)
                        End Try
                    End If
                End If

                ' The fetch writes into these separate strings rather than into strBotflow and
                ' strDataSetSchema. That way a failed fetch cannot overwrite what the payload
                ' supplied.
                Dim strBotflowCompress As String = ""
                Dim strDataSetJSON As String = ""
                ' GetBotflow fills objBotflowInfo, strBotflowCompress and strDataSetJSON for this
                ' JobId. On failure the values stay as they were, which are the payload values
                ' when tracing parsed them and otherwise empty strings.
                If Not Me.mobjRPACentralHelper.GetBotflow(objPreTaskEvent.JobId, objBotflowInfo, strBotflowCompress, strDataSetJSON) Then
                    ' The botflow is fetched by JobId, not JobInstanceId, which the start and
                    ' completion notices use. The trace therefore shows the job ID.
                    If Not mobjDiag Is Nothing Then
                        If mobjDiag.IsTraceOn Then
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, $"FAILED to get the botflow ({objPreTaskEvent.JobId})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                        End If
                    End If

                    If Not mobjBotRPACDiag Is Nothing Then
                        If mobjBotRPACDiag.IsTraceOn Then
                            mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"FAILED to get the botflow ({objPreTaskEvent.JobId})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                        End If
                    End If

                Else
                    ' A successful fetch replaces anything taken from the payload.
                    strBotflow = strBotflowCompress
                    ' Both strings are replaced together on success, even when a fetched value is
                    ' empty. An empty fetched schema thus wins over a non-empty one from the
                    ' payload.
                    strDataSetSchema = strDataSetJSON

                    If Not mobjDiag Is Nothing Then
                        If mobjDiag.IsTraceOn Then
                            ' Written only on the success branch, so the trace shows which source
                            ' supplied the strings LoadBotflow gets.
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, $"RETRIEVED botflow from the endpoint ({objPreTaskEvent.JobId})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                        End If
                    End If

                    If Not mobjBotRPACDiag Is Nothing Then
                        If mobjBotRPACDiag.IsTraceOn Then
                            mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"RETRIEVED botflow from the endpoint ({objPreTaskEvent.JobId})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                        End If
                    End If

                End If

                'call the botflow loaded event
                Try
                    ' LoadBotflow is raised even when both strings are empty. If no handler is
                    ' attached, RaiseEvent does nothing. A handler's exception is only traced, so
                    ' the input variables are still copied and completion is still reported.
                    RaiseEvent LoadBotflow(strBotflow, strDataSetSchema, objBotflowInfo)
                Catch objException As Exception
                    ' RaiseEvent calls the handlers one after another on the current thread. If
                    ' one throws, the handlers after it are not run for this event, and the
                    ' exception arrives here.
                    If Not mobjDiag Is Nothing Then
                        If mobjDiag.IsTraceOn Then
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & objException.ToString & "'", 0, 0, True, genmTraceLineColor.RED, True, False, intCurrentManagedID)
                        End If
                    End If

                    If Not mobjBotRPACDiag Is Nothing Then
                        If mobjBotRPACDiag.IsTraceOn Then
                            mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & objException.ToString & "'", 0, 0, True, genmTraceLineColor.RED, True, False, intCurrentManagedID)
                        End If
                    End If
                End Try
                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn Then
                        ' Written after the event whether or not a handler threw, so an Error line
                        ' just above it marks a failed load.
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, $"Aft -> RaiseEvent LoadBotflowstrBotflowCompressedJson, strDataSetSchema, objBotflowInfo)", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                    End If
                End If

                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn Then
                        mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Aft -> RaiseEvent LoadBotflowstrBotflowCompressedJson, strDataSetSchema, objBotflowInfo)", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                    End If
                End If

                ' Input variables are applied only when an event object is present.
                If Not objPreTaskEvent Is Nothing Then
                    'variables are passed in the project variables
                    If Not mobjDiag Is Nothing Then
                        If mobjDiag.IsTraceOn Then
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, $"objPreTaskEvent.JobInstanceId({objPreTaskEvent.JobInstanceId})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                        End If

                    End If

                    ' intCounter is only the zero-based index shown in the trace, so the third
                    ' variable appears as [2]. An exception thrown inside this loop has no local
                    ' handler. It goes to the outer Catch, and the completion notice and button
                    ' hiding are then skipped.
                    Dim intCounter As Integer = 0
                    ' Each input variable is traced even when mobjProject is Nothing. In that case
                    ' no value is applied.
                    For Each objVar In objPreTaskEvent.InputVariables
                        If Not mobjDiag Is Nothing Then
                            If mobjDiag.IsTraceOn Then
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, $"objPreTaskEvent.InputVariables[{intCounter}] = Name({objVar.Name}), Value({objVar.Value().ToString}), DataType({objVar.DataType.ToString}), Input({objVar.InputVariable.ToString}), InputRequired({objVar.InputVarRequired.ToString}), Output({objVar.OutputVariable.ToString}), OutputRequired({objVar.OutputVarRequired.ToString})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                            End If
                        End If
                        ' The counter advances for every variable, whether or not tracing is on
                        ' and whether or not the project has the name.
                        intCounter += 1
                        'load variable to the project
                        If Not mobjProject Is Nothing Then
                            'the variable exists
                            'set the vaule
                            If mobjProject.Variables.VariableExists(objVar.Name) Then
                                ' Only names that VariableExists accepts reach SetVariableValue.
                                ' Any other name is traced and skipped, never added to the
                                ' project.
                                If Not mobjDiag Is Nothing Then
                                    If mobjDiag.IsTraceOn Then
                                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, $"objVar.Name({objVar.Name}) -> EXISTS in -> mobjProject.Variables", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                                        ' The variable is read back only for the trace, so its
                                        ' state before and after SetVariableValue can be compared.
                                        ' The local is released straight after each read.
                                        Dim objCVariable = mobjProject.Variables.Variable(objVar.Name)
                                        ' This snapshot is taken before the value is set, so it
                                        ' shows the project's own value for comparison with the
                                        ' "Aft" line.
                                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, $"Bef setting value -> CVariable({objVar.Name}): Value({objCVariable.Value().ToString}), DataType({objCVariable.DataType.ToString}), Input({objCVariable.InputVariable.ToString}), InputRequired({objCVariable.InputVarRequired.ToString}), Output({objCVariable.OutputVariable.ToString}), OutputRequired({objCVariable.OutputVarRequired.ToString})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                                        objCVariable = Nothing
                                    End If
                                End If
                                ' Variables are applied in list order. If InputVariables names the
                                ' same variable twice, the later entry's value is the one left in
                                ' the project.
                                mobjProject.Variables.SetVariableValue(objVar.Name, objVar.Value(), True)
                                If Not mobjDiag Is Nothing Then
                                    If mobjDiag.IsTraceOn Then
                                        ' Read back after the set, so the trace shows what the
                                        ' project holds now, not just what was sent.
                                        Dim objCVariable = mobjProject.Variables.Variable(objVar.Name)
                                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, $"Aft setting value -> CVariable({objVar.Name}): Value({objCVariable.Value().ToString}), DataType({objCVariable.DataType.ToString}), Input({objCVariable.InputVariable.ToString}), InputRequired({objCVariable.InputVarRequired.ToString}), Output({objCVariable.OutputVariable.ToString}), OutputRequired({objCVariable.OutputVarRequired.ToString})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                                        objCVariable = Nothing
                                    End If
                                End If
                            Else
                                If Not mobjDiag Is Nothing Then
                                    If mobjDiag.IsTraceOn Then
                                        ' An input variable unknown to the project is only traced
                                        ' here. No error is raised and the loop goes on to the
                                        ' next entry.
                                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, $"objVar.Name({objVar.Name}) -> does NOT exist in -> mobjProject.Variables", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                                    End If
                                End If
                                ' variable does not exist
                            End If
                        End If
                    Next
                End If


                ' Only the second tracer records a line before the completion notice. Both tracers
                ' record the line after it.
                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn Then
                        mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Bef -> mobjFoxCentralClient.InvokeJobInstancePreTaskCompleted({objPreTaskEvent.JobInstanceId})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                    End If
                End If


                ' Completion is reported for the same JobInstanceId whose start was reported, even
                ' if the botflow fetch or the load failed.
                Try
                    ' Completion is reported after the botflow load and the variable copy. A
                    ' failed report is traced and does not stop the skip-record button from being
                    ' hidden.
                    Await Me.mobjFoxCentralClient.InvokeJobInstancePreTaskCompleted(objPreTaskEvent.JobInstanceId)
                Catch objException As Exception
                    ' As with the start notice, a failed completion notice is only traced. The
                    ' state is not changed back from Tasked.
                    If Not mobjDiag Is Nothing Then
                        If mobjDiag.IsTraceOn Then
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & objException.ToString & "'", 0, 0, True, genmTraceLineColor.RED, True, False, intCurrentManagedID)
                        End If
                    End If

                    If Not mobjBotRPACDiag Is Nothing Then
                        If mobjBotRPACDiag.IsTraceOn Then
                            mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & objException.ToString & "'", 0, 0, True, genmTraceLineColor.RED, True, False, intCurrentManagedID)
                        End If
                    End If
                End Try


                ' Written on both outcomes, so the order of "Aft" and Error lines shows whether
                ' the completion notice failed.
                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn Then
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Aft -> mobjFoxCentralClient.InvokeJobInstancePreTaskCompleted({objPreTaskEvent.JobInstanceId.ToString})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                    End If
                End If

                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn Then
                        mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Aft -> mobjFoxCentralClient.InvokeJobInstancePreTaskCompleted({objPreTaskEvent.JobInstanceId.ToString})", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                    End If
                End If
                'call the preskip event
                Try
                    ' The button is hidden only after the completion notice has been attempted. An
                    ' error from a handler is traced and not raised again.
                    RaiseEvent HideSkipRecordButton()
                Catch objException As Exception
                    ' An exception from a button handler ends up here, and the final trace lines
                    ' below still run.
                    If Not mobjDiag Is Nothing Then
                        If mobjDiag.IsTraceOn Then
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & objException.ToString & "'", 0, 0, True, genmTraceLineColor.RED, True, False, intCurrentManagedID)
                        End If
                    End If

                    If Not mobjBotRPACDiag Is Nothing Then
                        If mobjBotRPACDiag.IsTraceOn Then
                            mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & objException.ToString & "'", 0, 0, True, genmTraceLineColor.RED, True, False, intCurrentManagedID)
                        End If
                    End If
                End Try

                ' This is the last step. Reaching this line means the start notice, fetch, load,
                ' variable copy and completion notice were all at least attempted.
                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn Then
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, $"Aft -> RaiseEvent HideSkipRecordButton", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                    End If
                End If
                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn Then
                        mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), $"Aft -> RaiseEvent HideSkipRecordButton", 0, 0, False, genmTraceLineColor.LIGHTGRAY, True, False, intCurrentManagedID)
                    End If
                End If
            Catch objException As Exception
                ' An error that reaches this point, such as one from GetBotflow or the variable
                ' loop, skips every step after it. The state stays Tasked, and
                ' mintCurrentJobInstanceID keeps whatever value it had been given.
                If Not mobjDiag Is Nothing Then
                    If mobjDiag.IsTraceOn Then
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod, "Error = '" & objException.ToString & "'", 0, 0, True, genmTraceLineColor.RED, True, False, intCurrentManagedID)
                    End If
                End If

                If Not mobjBotRPACDiag Is Nothing Then
                    If mobjBotRPACDiag.IsTraceOn Then
                        mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & objException.ToString & "'", 0, 0, True, genmTraceLineColor.RED, True, False, intCurrentManagedID)
                    End If
                End If

            End Try
        Finally
            ' The exit trace runs on every path, including after a caught error, so it always
            ' pairs with the enter trace.
            If Not mobjDiag Is Nothing Then
                If mobjDiag.IsTraceOn Then
                    ' The exit entry uses the thread ID captured at the start, matching the enter
                    ' entry even if the method finished on another thread.
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod, 0, genmTraceLineColor.LIGHTGRAY, intCurrentManagedID)
                End If
            End If

        End Try

        'End of the Fucntion
    End Sub
#End Region

End Class
