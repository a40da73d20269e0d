Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Stands in for RPA Central's hub (/foxhub) in the tests: a SignalR endpoint over long polling on
''' 127.0.0.1 that records what the bot invokes, answers each invocation, and sends the bot what a
''' test asks for.
''' </summary>
Public Class CTestFoxHub
  Implements IDisposable

  Private Const RecordSeparator As Char = ChrW(&H1E)
  Private ReadOnly mobjListener As New HttpListener
  Private ReadOnly mobjToBot As New BlockingCollection(Of String)
  Private ReadOnly mobjCalls As New BlockingCollection(Of JObject)
  Private mblnPolled As Boolean

  Public ReadOnly Property Url As String

  ''' <summary>
  ''' Replies of RPA Central's REST API by path.
  ''' </summary>
  Public ReadOnly Property Rest As New ConcurrentDictionary(Of String, String)

  Public Sub New()
    Dim objPort As New TcpListener(IPAddress.Loopback, 0)
    objPort.Start()
    Url = "http://127.0.0.1:" & CType(objPort.LocalEndpoint, IPEndPoint).Port & "/"
    objPort.Stop()
    mobjListener.Prefixes.Add(Url)
    mobjListener.Start()
    Task.Run(AddressOf Listen)
  End Sub

  ''' <summary>
  ''' Sends the bot a hub message.
  ''' </summary>
  Public Sub Send(ByVal strTarget As String, ParamArray aobjArguments() As Object)
    mobjToBot.Add(New JObject From {{"type", 1}, {"target", strTarget}, {"arguments", JArray.FromObject(aobjArguments)}}.ToString(Formatting.None))
  End Sub

  ''' <summary>
  ''' The arguments of the bot's next invocation of strTarget (others before it are passed over).
  ''' </summary>
  Public Function NextCall(ByVal strTarget As String) As JArray
    Dim objCall As JObject = Nothing
    Do
      If Not mobjCalls.TryTake(objCall, 15000) Then Throw New TimeoutException("No " & strTarget & " from the bot")
    Loop Until objCall.Value(Of String)("target") = strTarget
    Return CType(objCall("arguments"), JArray)
  End Function

  Private Sub Listen()
    Do
      Dim objContext As HttpListenerContext
      Try
        objContext = mobjListener.GetContext()
      Catch ex As Exception
        Exit Sub
      End Try
      Task.Run(Sub() Answer(objContext))
    Loop
  End Sub

  Private Sub Answer(ByVal objContext As HttpListenerContext)
    Dim objRequest As HttpListenerRequest = objContext.Request
    Dim strReply As String = ""
    If Rest.ContainsKey(objRequest.Url.AbsolutePath) Then
      strReply = Rest(objRequest.Url.AbsolutePath)
    ElseIf objRequest.Url.AbsolutePath.EndsWith("/negotiate") Then
      strReply = "{""negotiateVersion"":1,""connectionId"":""c1"",""connectionToken"":""t1"",""availableTransports"":[{""transport"":""LongPolling"",""transferFormats"":[""Text""]}]}"
    ElseIf objRequest.HttpMethod = "POST" Then
      For Each strMessage As String In New StreamReader(objRequest.InputStream).ReadToEnd().Split({RecordSeparator}, StringSplitOptions.RemoveEmptyEntries)
        Dim objMessage As JObject = JObject.Parse(strMessage)
        If objMessage("protocol") IsNot Nothing Then
          mobjToBot.Add("{}")
        ElseIf objMessage.Value(Of Integer)("type") = 1 Then
          mobjCalls.Add(objMessage)
          mobjToBot.Add("{""type"":3,""invocationId"":""" & objMessage.Value(Of String)("invocationId") & """}")
        End If
      Next
    ElseIf objRequest.HttpMethod = "GET" AndAlso mblnPolled Then
      Dim strMessage As String = Nothing
      While mobjToBot.TryTake(strMessage, If(strReply = "", 1000, 0))
        strReply &= strMessage & RecordSeparator
      End While
    Else
      ' The first poll only opens the connection.
      mblnPolled = True
    End If
    Dim abytReply As Byte() = Encoding.UTF8.GetBytes(strReply)
    objContext.Response.ContentLength64 = abytReply.Length
    objContext.Response.OutputStream.Write(abytReply, 0, abytReply.Length)
    objContext.Response.Close()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    mobjListener.Close()
  End Sub

End Class
