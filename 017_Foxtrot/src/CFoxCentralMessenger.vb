' Holds the messenger's shared state and exposes it as properties: the FoxCentral client
' connection, the current work-item run state, details of an aborted task and action, the bot
' name, and two diagnostic sinks. Setting the work-item state writes a before-and-after trace
' pair, or a single no-change line, to each diagnostic sink that is present and tracing. The
' events declared here let a host react to botflow loading, work-item pause, cancel, resume, run
' and skip, session termination, and skip-button visibility.
Imports FoxCentral.Integration
Imports FoxCentral.Integration.Clients
Imports FoxCentral.Integration.Frames.FromBot.CollectionManagement
Imports FoxCentral.Integration.Framework.Extensions
Imports FoxCentral.Integration.Models
Imports FOXCollection
Imports FOXConstants
Imports FOXCore
Imports FOXDiag
Imports FOXEncryptionHelper
Imports FOXEnum
Imports FOXProject
Imports FOXSession
Imports FOXTarget
Imports FOXWin32
Imports FOXWin32API
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.CompilerServices
Imports Newtonsoft.Json
Imports RPACentralHelper
Imports RPAPipe
Imports System.Security.Cryptography

Partial Public Class CFoxCentralMessenger

  Implements IDisposable

  ' ***
  ' *** Allow Diag to be passed in from FoxTrot process.
  ' ***
  Private mobjDiag As CDiag

  ''' <summary>
  ''' When this is Nothing, ConnectionState reports Closed instead of failing.
  ''' </summary>
  Private mobjFoxCentralClient As FoxCentralClient

  ' ***
  ' *** Created when Folder Driven Bot initialized.
  ' ***
  Private mobjProject As CProject

  ' ***
  ' *** Set when ProcessFolderDriven wiht a new Run object.
  ' ***
  Private WithEvents mobjRun As CRun

  Private mobjFOXTechRPARecord As FOXTechRPABot.CRecord

  Private mobjRPACentralHelper As RPACentralHelper.CRPACentralHelper

  ''' <summary>
  ''' Second trace sink, set through BotRPACDiag, that the work-item state setter writes to
  ''' alongside mobjDiag, so one line can land in both, either or neither.
  ''' </summary>
  Private mobjBotRPACDiag As CDiag

  Public Property CurrentWorkItemState() As genmRPACentralWorkItemRunState
    Get
      Return mvenmCurrentWorkItemState
    End Get
    Set(ByVal Value As genmRPACentralWorkItemRunState)

      ' Any exception raised while tracing is caught here and logged in red to mobjDiag only, so
      ' assigning the property never throws to the caller.
      Try

        ' Equal values skip the assignment entirely, and only the no-change line is traced; for
        ' example, assigning the current state again logs no Bef or Aft lines.
        If mvenmCurrentWorkItemState <> Value Then

          If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn = True Then
            ' The Bef line captures the old value and the requested one before the field changes,
            ' so paired with the Aft line it shows the transition.
            mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") Changes to " & Value.ToString)
          End If

          If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn = True Then
            mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Bef -> mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ") Changes to " & Value.ToString)
          End If

          ' The assignment sits between the two tracing passes, so the Aft lines read the new
          ' stored value rather than echoing Value.
          mvenmCurrentWorkItemState = Value

          If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn = True Then
            mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ")")
          End If

          If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn = True Then
            mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Aft -> Change mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString & ")")
          End If

        Else

          If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn = True Then
            mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "No change in mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString)
          End If

          If mobjBotRPACDiag IsNot Nothing AndAlso mobjBotRPACDiag.IsTraceOn = True Then
            mobjBotRPACDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "No change in mvenmCurrentWorkItemState(" & mvenmCurrentWorkItemState.ToString)
          End If

        End If

      Catch ex As Exception

        If mobjDiag IsNot Nothing AndAlso mobjDiag.IsTraceOn = True Then
          mobjDiag.AddTraceItem(System.Reflection.MethodBase.GetCurrentMethod, "Error = '" & ex.ToString & "'", 1, 0, True, genmTraceLineColor.Red, True, False, -1)
        End If

      End Try

    End Set
  End Property

  ''' <summary>
  ''' The Aborted properties are plain pass-throughs with no validation, and each returns whatever
  ''' was last assigned.
  ''' </summary>
  Public Property AbortedTaskName() As String
    Get
      Return mstrAbortedTaskName
    End Get
    Set(ByVal Value As String)
      mstrAbortedTaskName = Value
    End Set
  End Property

  Public Property AbortedActionName() As String
    Get
      Return mstrAbortedActionName
    End Get
    Set(ByVal Value As String)
      mstrAbortedActionName = Value
    End Set
  End Property

  Public Property AbortedActionError() As String
    Get
      Return mstrAbortedActionError
    End Get
    Set(ByVal value As String)
      mstrAbortedActionError = value
    End Set
  End Property

  ''' <summary>
  ''' The action number is kept as a String, so callers receive the text as assigned and must parse
  ''' it themselves if they need a number.
  ''' </summary>
  Public Property AbortedActionNo() As String
    Get
      Return mstrAbortedActionNo
    End Get
    Set(ByVal Value As String)
      mstrAbortedActionNo = Value
    End Set
  End Property

#Region "Custom Events"

#Region "Declarations"
#Region "Events"
  ''' <summary>
  ''' Handlers attach to these events through the class's public surface; each delegate type fixes
  ''' the arguments that handlers receive.
  ''' </summary>
  Public Event LoadBotflow As LoadBotflowEventHandler
  Public Event PauseWorkItemEvent As PauseWorkItemEventEventHandler
  Public Event CancelWorkItem As CancelWorkItemEventHandler
  Public Event ResumeWorkItemEvent As ResumeWorkItemEventEventHandler
  Public Event PostTaskWorkItem As PostTaskWorkItemEventHandler
  Public Event RunWorkItem As RunWorkItemEventHandler
  Public Event ResetErroredBot As ResetErroredBotEventHandler
  Public Event UpdateFoxCentralBaseUrl As UpdateFoxCentralBaseUrlEventHandler
  Public Event SessionTerminate As SessionTerminateEventHandler
  Public Event ClosedByCloseMe As ClosedByCloseMeEventHandler
  Public Event BotFromRPACFailed As BotFromRPACFailedEventHandler
  Public Event SkipWorkItemEvent As SkipWorkItemEventEventHandler
  Public Event ShowSkipRecordButton As ShowSkipRecordButtonEventHandler
  Public Event HideSkipRecordButton As HideSkipRecordButtonEventHandler
#End Region
#End Region

#End Region

  Private mblnDisposedValue As Boolean ' To detect redundant calls

#Region "Properties"

  ''' <summary>
  ''' Reading this is always possible, even before the client object exists, because a missing
  ''' client maps to Closed.
  ''' </summary>
  Public ReadOnly Property ConnectionState() As ConnectionState
    Get
      If mobjFoxCentralClient IsNot Nothing Then
        Return mobjFoxCentralClient.ConnectionState
      Else
        Return ConnectionState.Closed
      End If
    End Get
  End Property

  Public Property BotName() As String
    Get
      ' Assigning to the property name returns the value, just as Return would.
      BotName = mstrRPACentralBotName
    End Get
    Set(ByVal Value As String)
      mstrRPACentralBotName = Value
    End Set
  End Property


	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Allow a CDiag to be past in from CFoxy process that can be used by CFoxCentralMessenger
	''' and its children.
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property Diag() As CDiag
    Get
      ' Hands back the diagnostic object that the work-item state setter and the other members of
      ' this class trace into.
      Return mobjDiag
    End Get
    Set(ByVal Value As CDiag)
      ' Assigning Nothing turns off tracing through this sink, because every trace call first
      ' checks that the object exists and IsTraceOn is True.
      mobjDiag = Value
    End Set
  End Property


	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Support set CDiag by RPAcentralBot form
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property BotRPACDiag() As CDiag
    Get
      Return mobjBotRPACDiag
    End Get
    Set(ByVal Value As CDiag)
      ' Replaces the second sink independently of Diag, so the two may hold the same CDiag or
      ' different ones.
      mobjBotRPACDiag = Value
    End Set
  End Property

#End Region

End Class
