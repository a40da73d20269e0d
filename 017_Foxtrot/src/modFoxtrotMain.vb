Imports System.Threading
Imports FOXProject
Imports FOXSession

''' <summary>
''' The bot's start as RPAStarter runs it: Foxtrot.exe /BOT /SERVER machine /SESSIONID sid. It
''' connects the messenger to RPA Central (URL and bot name from FTSessionControl.cfg) and lets the
''' engine handle its work until RPA Central closes the session.
''' </summary>
Public Module modFoxtrotMain

  Private ReadOnly mobjSessionClosed As New ManualResetEvent(False)
  Private mobjMessenger As CFoxCentralMessenger
  Private mobjProject As CProject
  Private mobjRun As CRun
  Private mobjRecord As FOXTechRPABot.CRecord
  Private mblnWasConnected As Boolean

  Public Function Main(ByVal astrArgs() As String) As Integer
    Dim lstArgs As New List(Of String)(astrArgs)
    Dim intServer As Integer = lstArgs.FindIndex(Function(s) s.Equals("/SERVER", StringComparison.OrdinalIgnoreCase))
    Dim intSession As Integer = lstArgs.FindIndex(Function(s) s.Equals("/SESSIONID", StringComparison.OrdinalIgnoreCase))
    If Not lstArgs.Exists(Function(s) s.Equals("/BOT", StringComparison.OrdinalIgnoreCase)) OrElse intServer < 0 OrElse intSession < 0 OrElse intSession + 1 >= lstArgs.Count Then
      Console.Error.WriteLine("Usage: Foxtrot.exe /BOT /SERVER <machine> /SESSIONID <session id>")
      Return 1
    End If

    Dim objWin32 As New FOXWin32.CWin32Helper
    Dim strReg As String = String.Empty
    Dim strSessionControl As String = objWin32.FinishPath(objWin32.GetDefaultPrefsPath(strReg, False), "FTSessionControl.cfg")
    Dim strUrl As String = objWin32.GetPrivateProfileString("RPACentral", "URL", "", strSessionControl)
    If String.IsNullOrWhiteSpace(strUrl) Then
      Console.Error.WriteLine("No [RPACentral] URL in " & strSessionControl)
      Return 1
    End If

    Dim objMessenger As New CFoxCentralMessenger(Nothing, Nothing)
    objMessenger.IsBotMode = True
    objMessenger.BotName = objWin32.GetPrivateProfileString("RPACentral", "BotName", "", strSessionControl)
    HandleEngineEvents(objMessenger, New CProject)
    Connect(strUrl)
    Console.WriteLine("Foxtrot bot of session " & lstArgs(intSession + 1) & " on " & lstArgs(intServer + 1) & ": RPA Central at " & strUrl)

    ' The session ends when RPA Central closes it: a session terminate, or its connection closed
    ' for good (automatic reconnects given up).
    Do Until mobjSessionClosed.WaitOne(1000)
      If mblnWasConnected AndAlso objMessenger.ConnectionState = FoxCentral.Integration.Models.ConnectionState.Disconnected Then Exit Do
      mblnWasConnected = mblnWasConnected OrElse objMessenger.IsConnected
    Loop
    Return 0
  End Function

  ''' <summary>
  ''' Lets the engine stand-in answer the messenger's events, with objProject as the open botflow.
  ''' </summary>
  Public Sub HandleEngineEvents(ByVal objMessenger As CFoxCentralMessenger, ByVal objProject As CProject)
    mobjMessenger = objMessenger
    mobjProject = objProject
    mobjRun = New CRun(objProject)
    objMessenger.Project = objProject
    AddHandler objMessenger.LoadBotflow, AddressOf LoadBotflow
    AddHandler objMessenger.RunWorkItem, AddressOf RunWorkItem
    AddHandler objMessenger.ResumeWorkItemEvent, AddressOf ResumeWorkItem
    AddHandler objMessenger.PauseWorkItemEvent, AddressOf PauseWorkItem
    AddHandler objMessenger.UpdateFoxCentralBaseUrl, AddressOf Connect
    AddHandler objMessenger.SessionTerminate, Sub(blnPromptForDirtySave As Boolean, blnAutoSave As Boolean) mobjSessionClosed.Set()
  End Sub

  ''' <summary>
  ''' Points the messenger (and the REST helper) at RPA Central's URL and connects.
  ''' </summary>
  Public Sub Connect(ByVal strUrl As String)
    mblnWasConnected = False
    mobjMessenger.RPACentralHelper = New RPACentralHelper.CRPACentralHelper(strUrl)
    mobjMessenger.FoxCentralBaseUrl = strUrl
    mobjMessenger.ConnectToRPAClient()
  End Sub

  Private Sub LoadBotflow(ByRef strBotflow As String, ByVal strDatasetSchema As String, ByVal objBotflowInfo As RPACentralHelper.CBotflowViewModel)
    mobjProject.OpenBotflow(strBotflow)
  End Sub

  Private Sub RunWorkItem(ByRef objRecord As FOXTechRPABot.CRecord, ByVal intWorkItemID As Integer, ByRef blnComplete As Boolean)
    mobjRecord = objRecord
    blnComplete = mobjRun.RunRecord(objRecord.FieldValueDictionary)
  End Sub

  Private Function IsFinished(ByVal objRecord As FOXTechRPABot.CRecord) As Boolean
    Return objRecord.FieldValueDictionary.ContainsKey(FOXTechRPABot.CRecord.mstrPROCESSED)
  End Function

  ''' <summary>
  ''' Finishes the record a pause held; one already reported completed (PROCESSED set) is not
  ''' completed again.
  ''' </summary>
  Private Sub ResumeWorkItem(ByRef objRecord As FOXTechRPABot.CRecord, ByRef blnComplete As Boolean)
    blnComplete = Not IsFinished(objRecord) AndAlso mobjRun.RunRecord(objRecord.FieldValueDictionary)
  End Sub

  ''' <summary>
  ''' The run stops where it is and reports the pause of the record it is on; a pause that comes
  ''' after that record was reported completed (between two work items) is not reported.
  ''' </summary>
  Private Sub PauseWorkItem()
    If mobjRecord Is Nothing OrElse Not IsFinished(mobjRecord) Then mobjMessenger.PauseWorkItem()
  End Sub

End Module
