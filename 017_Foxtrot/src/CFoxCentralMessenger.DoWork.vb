' Sends one client command to the matching awaited call on mobjFoxCentralClient, chosen by the
' enum value, with the item ID and whichever optional payload that command reads. Each branch
' follows the same sequence: a pre-call trace to mobjBotRPACDiag, the awaited call, then a
' success, error or exit trace to mobjDiag, each written only when that tracer exists and has
' tracing on. A failed call is caught and logged inside its own branch and is not passed back, so
' failures show up only in trace output. Because the method is an Async Sub, callers get no Task
' and cannot await it or observe its outcome.
#Region "Imports"

Imports System.Net.WebSockets
Imports System.Threading
Imports FOXAPI
Imports FOXEnum
Imports FOXTech.Slack
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json.Linq
Imports Renci.SshNet.Common
Imports System.Reflection
Imports Foxtrot.CFoxCentralMessenger
Imports FOXTechRPABot
Imports System.Drawing.Imaging
Imports FoxCentral.Integration.Client
Imports FoxCentral.Integration.Models
Imports System.Web.UI.WebControls

#End Region

Partial Public Class CFoxCentralMessenger

    Implements IDisposable

#Region "BotRPAC Methods"

    ''' <summary>
    ''' intItemID goes to the call in every handled branch. strWorkValue is read only by
    ''' ACTION_COMPLETE and TASK_COMPLETE, lstOutputVars only by JOB_INSTANCE_POST_TASK_COMPLETE,
    ''' and recRecord only by WORKITEM_COMPLETE. The other commands ignore the optional arguments.
    ''' </summary>
    Public Async Sub DoWorkAsync(
                                 ByVal venmCommand As FOXEnum.genmRPAClientCommand,
                                 ByVal intItemID As Integer,
                                 Optional ByVal strWorkValue As String = "",
                                 Optional ByVal lstOutputVars As List(Of NorroVex.CVar) = Nothing,
                                 Optional ByVal recRecord As IEnumerable(Of FoxCentral.Integration.Models.CRecord) = Nothing
                                 )

        ' Captured before the first Await because the code after an Await may resume on a
        ' different thread. Every trace line is therefore tagged with the caller's thread ID, not
        ' the thread the method resumes on.
        Dim intThreadID As Integer = Thread.CurrentThread.ManagedThreadId

        ' The outer handler wraps the whole Select, including the Case Else tracing, which has no
        ' handler of its own.
        Try

            ' Every handled case uses the same try/trace/await/catch shape. A new enum value needs
            ' its own case here, or it falls through to Case Else and no call is made.
            Select Case venmCommand
                ' Forwards the item ID together with strWorkValue.
                Case genmRPAClientCommand.ACTION_COMPLETE
                    Try
                        ' AndAlso short-circuits, so the message string is built only when tracing
                        ' is on. For example, item 7 with work value "Done" produces "Await
                        ' mobjFoxCentralClient.InvokeActionCompleted(7, Done)".
                        If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Await mobjFoxCentralClient.InvokeActionCompleted(" & intItemID.ToString & ", " & strWorkValue & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                        ' The method suspends here until the call finishes. The success trace on
                        ' the next line runs only if the awaited call did not throw.
                        Await mobjFoxCentralClient.InvokeActionCompleted(intItemID, strWorkValue)
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft call to  mobjFoxCentralClient.InvokeActionCompleted()", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                    Catch e As Exception
                        ' The exception is logged and then dropped. The branch ends normally, the
                        ' outer Catch never sees it, and the caller receives no signal.
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & e.ToString & "'", 0, 0, True, genmTraceLineColor.Red, True, False, intThreadID)
                    Finally
                        ' Runs whether the call succeeded or failed. The outer Finally runs
                        ' afterwards as well, so a traced branch writes two exit entries for this
                        ' method.
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadID)
                    End Try

                ' Sends the item ID and the output variable list.
                Case genmRPAClientCommand.JOB_INSTANCE_POST_TASK_COMPLETE
                    Try
                        ' The list size appears in brackets in the trace text. For example, item
                        ' 12 with three variables gives "InvokeJobInstancePostTaskCompleted(12,
                        ' [3] lstOutputVars )". The after-call trace repeats that count.
                        If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Await mobjFoxCentralClient.InvokeJobInstancePostTaskCompleted(" & intItemID.ToString & ", [" & lstOutputVars.Count.ToString & "] lstOutputVars )", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                        Await mobjFoxCentralClient.InvokeJobInstancePostTaskCompleted(intItemID, lstOutputVars)
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft call to  mobjFoxCentralClient.InvokeJobInstancePostTaskCompleted(" & intItemID.ToString & ", [" & lstOutputVars.Count.ToString & "] lstOutputVars )", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                    Catch e As Exception
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & e.ToString & "'", 0, 0, True, genmTraceLineColor.Red, True, False, intThreadID)
                    Finally
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadID)
                    End Try

                ' This case and the two pre-task cases below send only the item ID and ignore
                ' every optional argument.
                Case genmRPAClientCommand.JOB_INSTANCE_POST_TASK_STARTED
                    Try
                        If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Await mobjFoxCentralClient.InvokeJobInstancePostTaskStarted(" & intItemID.ToString & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                        Await mobjFoxCentralClient.InvokeJobInstancePostTaskStarted(intItemID)
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft call to  mobjFoxCentralClient.InvokeJobInstancePostTaskStarted(" & intItemID.ToString & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                    Catch e As Exception
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & e.ToString & "'", 0, 0, True, genmTraceLineColor.Red, True, False, intThreadID)
                    Finally
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadID)
                    End Try

                ' Same pattern as the post-task start case, using the pre-task completion call.
                Case genmRPAClientCommand.JOB_INSTANCE_PRE_TASK_COMPLETE
                    Try
                        If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Await mobjFoxCentralClient.InvokeJobInstancePreTaskCompleted(" & intItemID.ToString & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                        Await mobjFoxCentralClient.InvokeJobInstancePreTaskCompleted(intItemID)
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft call to  mobjFoxCentralClient.InvokeJobInstancePreTaskCompleted(" & intItemID.ToString & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                    Catch e As Exception
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & e.ToString & "'", 0, 0, True, genmTraceLineColor.Red, True, False, intThreadID)
                    Finally
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadID)
                    End Try

                ' Same pattern again, using the pre-task start call.
                Case genmRPAClientCommand.JOB_INSTANCE_PRE_TASK_STARTED
                    Try
                        If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Await mobjFoxCentralClient.InvokeJobInstancePreTaskStarted(" & intItemID.ToString & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                        Await mobjFoxCentralClient.InvokeJobInstancePreTaskStarted(intItemID)
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft call to  mobjFoxCentralClient.InvokeJobInstancePreTaskStarted(" & intItemID.ToString & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                    Catch e As Exception
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & e.ToString & "'", 0, 0, True, genmTraceLineColor.Red, True, False, intThreadID)
                    Finally
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadID)
                    End Try


                ' Like ACTION_COMPLETE, this forwards strWorkValue. Unlike ACTION_COMPLETE, its
                ' after-call trace also includes the value. For example, item 42 with "OK" gives
                ' "InvokeTaskCompleted(42, OK)" in both lines.
                Case genmRPAClientCommand.TASK_COMPLETE
                    Try
                        If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Await mobjFoxCentralClient.InvokeTaskCompleted(" & intItemID.ToString & ", " & strWorkValue & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                        Await mobjFoxCentralClient.InvokeTaskCompleted(intItemID, strWorkValue)
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft call to  mobjFoxCentralClient.InvokeTaskCompleted(" & intItemID.ToString & ", " & strWorkValue & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                    Catch e As Exception
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & e.ToString & "'", 0, 0, True, genmTraceLineColor.Red, True, False, intThreadID)
                    Finally
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadID)
                    End Try

                ' The only branch that sends the record sequence.
                Case genmRPAClientCommand.WORKITEM_COMPLETE
                    Try
                        ' Count() is the LINQ extension on IEnumerable, so it may walk the whole
                        ' sequence just to produce the number shown. When tracing is on, the same
                        ' sequence is then enumerated again by the call on the next line.
                        If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Await mobjFoxCentralClient.InvokeTaskCompleted(" & intItemID.ToString & ", Record count" & recRecord.Count().ToString & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                        Await mobjFoxCentralClient.InvokeWorkItemCompleted(intItemID, recRecord)
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft call to  mobjFoxCentralClient.InvokeWorkItemCompleted(" & intItemID.ToString & ", recRecord)", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                    Catch e As Exception
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & e.ToString & "'", 0, 0, True, genmTraceLineColor.Red, True, False, intThreadID)
                    Finally
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadID)
                    End Try

                ' Sends only the item ID.
                Case genmRPAClientCommand.WORKITEM_START
                    Try
                        If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Await mobjFoxCentralClient.InvokeWorkItemStarted(" & intItemID.ToString & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                        Await mobjFoxCentralClient.InvokeWorkItemStarted(intItemID)
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft call to  mobjFoxCentralClient.InvokeWorkItemStarted(" & intItemID.ToString & ")", 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                    Catch e As Exception
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & e.ToString & "'", 0, 0, True, genmTraceLineColor.Red, True, False, intThreadID)
                    Finally
                        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadID)
                    End Try
                ' Reached by any enum value without a case above. The value's name is written to
                ' both tracers, no client call is made, and the method then runs the outer Finally
                ' and returns.
                Case Else
                    If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Invalid Enum -> " & venmCommand.ToString, 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)
                    If Not mobjBotRPACDiag Is Nothing AndAlso mobjBotRPACDiag.IsTraceOn Then mobjBotRPACDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Invalid Enum -> " & venmCommand.ToString, 0, 0, False, genmTraceLineColor.Black, True, False, intThreadID)

            End Select
        Catch e As Exception
            ' Catches exceptions raised outside the per-case handlers. The method is an Async Sub,
            ' so anything that escapes here would not reach a caller's Try block.
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error = '" & e.ToString & "'", 0, 0, True, genmTraceLineColor.Red, True, False, intThreadID)
        Finally
            ' Runs last for every command, including Case Else, so each invocation ends with an
            ' exit trace whenever mobjDiag tracing is on.
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.Black, intThreadID)
        End Try

    End Sub

#End Region


End Class
