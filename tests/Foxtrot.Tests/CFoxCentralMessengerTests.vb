Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Threading
Imports FOXProject
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' The messenger connected to a stand-in hub, with the engine handling its events as Sub Main sets
''' them up.
''' </summary>
Public Class CFoxCentralMessengerTests

  ''' <summary>
  ''' Opens a project from a compressed botflow with no variables, wires the engine events on it,
  ''' connects to the hub and returns only once connected, so a test can send straight away.
  ''' </summary>
  Private Shared Function StartBot(ByVal objHub As CTestFoxHub) As CFoxCentralMessenger
    Dim objMessenger As New CFoxCentralMessenger(Nothing, Nothing)
    Dim objProject As New CProject
    objProject.OpenBotflow(Compress("{""Variables"":[]}"))
    modFoxtrotMain.HandleEngineEvents(objMessenger, objProject)
    modFoxtrotMain.Connect(objHub.Url)
    WaitConnected(objMessenger, objHub)
    Return objMessenger
  End Function

  ''' <summary>
  ''' Polls up to 150 times at 100 ms, about 15 seconds. The URL check makes it wait for this hub's
  ''' connection, so after a restart an existing connection to the old hub does not count.
  ''' </summary>
  Private Shared Sub WaitConnected(ByVal objMessenger As CFoxCentralMessenger, ByVal objHub As CTestFoxHub)
    For intWait As Integer = 1 To 150
      If objMessenger.FoxCentralBaseUrl = objHub.Url AndAlso objMessenger.IsConnected Then Exit Sub
      Thread.Sleep(100)
    Next
    Throw New TimeoutException("The bot did not connect to " & objHub.Url)
  End Sub

  ''' <summary>
  ''' The JSON is gzipped and then Base64 encoded, the form that OpenBotflow and the botflows REST
  ''' reply use. The inner Using closes the GZipStream before ToArray, so its final bytes are in the
  ''' stream; reading inside it would give truncated data.
  ''' </summary>
  Private Shared Function Compress(ByVal strJson As String) As String
    Using objStream As New MemoryStream
      Using objGzip As New GZipStream(objStream, CompressionMode.Compress)
        Dim abyt As Byte() = Encoding.UTF8.GetBytes(strJson)
        objGzip.Write(abyt, 0, abyt.Length)
      End Using
      Return Convert.ToBase64String(objStream.ToArray())
    End Using
  End Function

  ''' <summary>
  ''' One work item with an empty project file and a data row holding a single Name field with the
  ''' value Ann, which the completion test finds again among the records.
  ''' </summary>
  Private Shared Function WorkItem(ByVal intId As Integer) As JObject
    Return JObject.Parse("{""WorkItemId"":" & intId & ",""ProjectFileJson"":"""",""DataRow"":[{""Key"":""Name"",""Value"":{""Type"":0,""Value"":""Ann""}}]}")
  End Function

  ''' <summary>
  ''' A run that has not finished when the engine returns: the item stays running.
  ''' </summary>
  Private Sub KeepRunning(ByRef objRecord As FOXTechRPABot.CRecord, ByVal intInstanceID As Integer, ByRef blnComplete As Boolean)
    ' Leaving blnComplete False keeps the item running, and setting the event tells the waiting
    ' test that the run handler was reached.
    blnComplete = False
    mobjRunning.Set()
  End Sub

  ''' <summary>
  ''' xUnit creates a new instance of the class for each test, so this event is not shared between
  ''' tests.
  ''' </summary>
  Private ReadOnly mobjRunning As New ManualResetEventSlim

  ''' <summary>
  ''' A handler that throws, so the messenger must report WorkItemErrored with the item's id.
  ''' </summary>
  Private Sub FailRun(ByRef objRecord As FOXTechRPABot.CRecord, ByVal intInstanceID As Integer, ByRef blnComplete As Boolean)
    Throw New InvalidOperationException("The run failed")
  End Sub

  <Fact>
  Public Sub ReceivedWorkItemIsReportedStartedAndCompleted()
    Using objHub As New CTestFoxHub, objMessenger As CFoxCentralMessenger = StartBot(objHub)
      ' The third argument is a start tag. WorkItemStarted echoes it with the id, and
      ' WorkItemCompleted adds a matching tag ending in -C.
      objHub.Send("ReceiveWorkItem", WorkItem(5), "5WI-S")

      Assert.Equal("[5,""5WI-S""]", objHub.NextCall("WorkItemStarted").ToString(Newtonsoft.Json.Formatting.None))
      Dim objCompleted As JArray = objHub.NextCall("WorkItemCompleted")
      Assert.Equal({"5", "5WI-S", "5WI-C"}, {objCompleted(0).ToString(), objCompleted(1).ToString(), objCompleted(2).ToString()})
      Dim objRecords As JArray = CType(objCompleted(3), JArray)
      ' The records use lowercase key and value names. Name must still carry Ann from the data
      ' row, and a PROCESSED record must be true.
      Assert.Equal("Ann", objRecords.Where(Function(r) r.Value(Of String)("key") = "Name").First()("value").Value(Of String)("value"))
      Assert.True(objRecords.Where(Function(r) r.Value(Of String)("key") = "PROCESSED").First()("value").Value(Of Boolean)("value"))
    End Using
  End Sub

  <Fact>
  Public Sub ARunThatThrowsIsReportedErrored()
    Using objHub As New CTestFoxHub, objMessenger As CFoxCentralMessenger = StartBot(objHub)
      AddHandler objMessenger.RunWorkItem, AddressOf FailRun
      objHub.Send("ReceiveWorkItem", WorkItem(6), "6WI-S")

      Assert.Equal(6, objHub.NextCall("WorkItemErrored")(0).Value(Of Integer)())
    End Using
  End Sub

  <Fact>
  Public Sub PauseWhileRunningIsReportedAndContinueCompletesTheItem()
    Using objHub As New CTestFoxHub, objMessenger As CFoxCentralMessenger = StartBot(objHub)
      AddHandler objMessenger.RunWorkItem, AddressOf KeepRunning
      objHub.Send("ReceiveWorkItem", WorkItem(7), "7WI-S")
      ' Waits up to 15 seconds for KeepRunning, so that Pause arrives while item 7 is running.
      Assert.True(mobjRunning.Wait(15000))

      objHub.Send("Pause")
      Assert.Equal(7, objHub.NextCall("WorkItemPaused")(0).Value(Of Integer)())
      ' Continue must lead to WorkItemCompleted, even though the handler left the run incomplete.
      objHub.Send("Continue")
      Assert.Equal(7, objHub.NextCall("WorkItemCompleted")(0).Value(Of Integer)())
    End Using
  End Sub

  <Fact>
  Public Sub StatusRequestWhileRunningAnswersBusyWithTheWorkItem()
    Using objHub As New CTestFoxHub, objMessenger As CFoxCentralMessenger = StartBot(objHub)
      AddHandler objMessenger.RunWorkItem, AddressOf KeepRunning
      objHub.Send("ReceiveWorkItem", WorkItem(9), "9WI-S")
      Assert.True(mobjRunning.Wait(15000))

      ' The status reply must carry Busy, the running item's id and the request time echoed back
      ' in updateRequest.
      objHub.Send("StatusUpdateRequest", New JObject From {{"RequestTime", "2026-01-02T03:04:05+00:00"}})
      Dim objUpdate As JToken = objHub.NextCall("StatusUpdateEmitted")(0)
      Assert.Equal(CInt(FoxCentral.Integration.Models.Constants.BotProcessingStatus.Busy), objUpdate.Value(Of Integer)("status"))
      Assert.Equal(9, objUpdate.Value(Of Integer)("workItemId"))
      Assert.Equal(DateTimeOffset.Parse("2026-01-02T03:04:05+00:00"), objUpdate("updateRequest")("requestTime").ToObject(Of DateTimeOffset)())
    End Using
  End Sub

  <Fact>
  Public Sub RestartWithNewUrlMovesTheBotThere()
    Using objHub As New CTestFoxHub, objNewHub As New CTestFoxHub, objMessenger As CFoxCentralMessenger = StartBot(objHub)
      ' After the restart, WaitConnected waits until the messenger's base URL is the new hub. A
      ' status request answered by that hub then shows that messages flow there; NextCall throws
      ' after 15 seconds if none arrives.
      objHub.Send("RestartRpaCentral", New JObject From {{"NewRpaHostingUrl", objNewHub.Url}})
      WaitConnected(objMessenger, objNewHub)

      objNewHub.Send("StatusUpdateRequest", New JObject From {{"RequestTime", "2026-01-02T03:04:05+00:00"}})
      objNewHub.NextCall("StatusUpdateEmitted")
    End Using
  End Sub

  <Fact>
  Public Sub PreTaskLoadsTheJobsBotflowAndPostTaskReturnsItsOutputVariable()
    Using objHub As New CTestFoxHub, objMessenger As CFoxCentralMessenger = StartBot(objHub)
      Dim strVariables As String = "{""Variables"":[{""RPA_mstrVariableName"":""Total"",""RPA_mvenmVariableDataType"":2,""RPA_mobjVariableValue"":42,""RPA_mblnOutputVariable"":true}]}"
      ' Job 3 points to botflow content 11, whose compressed variables hold Total with the value
      ' 42, marked as an output variable.
      objHub.Rest("/api/jobbotflows/3") = "{""id"":3,""name"":""Flow"",""isPublished"":true,""botflowContentId"":11}"
      objHub.Rest("/api/botflows/11") = New JObject From {{"Botflow", Compress(strVariables)}}.ToString()
      Dim objTask As New JObject From {{"JobId", 3}, {"JobInstanceId", 20}, {"BotflowId", 11}, {"ProjectFileJson", ""}, {"InputVariables", New JArray}}

      objHub.Send("ReceiveWorkItemPreTask", objTask, "20PreT-S")
      Assert.Equal("[20,""20PreT-S"",""20PreT-C""]", objHub.NextCall("JobInstancePreTaskCompleted").ToString(Newtonsoft.Json.Formatting.None))
      objHub.Send("ReceiveWorkItemPostTask", objTask, "20Post-S")
      Dim objCompleted As JArray = objHub.NextCall("JobInstancePostTaskCompleted")
      Assert.Equal("20Post-C", objCompleted(2).ToString())
      ' Total and 42 can only come from the botflow loaded for the job, since the botflow opened
      ' in StartBot has no variables.
      Assert.Contains("Total", objCompleted(3).ToString())
      Assert.Contains("42", objCompleted(3).ToString())
    End Using
  End Sub

End Class
