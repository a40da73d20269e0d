Imports System.Net
Imports Newtonsoft.Json.Linq

Namespace Global.RPACentralHelper

  ''' <summary>
  ''' The botflow of a job as RPA Central's REST API describes it.
  ''' </summary>
  Public Class CBotflowViewModel
    Public Property BotflowId As Integer
    Public Property BotflowName As String
    Public Property IsPublished As Boolean
  End Class

  ''' <summary>
  ''' Reads what the bot needs from RPA Central's REST API, signed in as the bot's account.
  ''' </summary>
  Public Class CRPACentralHelper

    Private ReadOnly mstrFoxCentralBaseUrl As String

    Public Sub New(ByVal strFoxCentralBaseUrl As String)
      mstrFoxCentralBaseUrl = New UriBuilder(strFoxCentralBaseUrl).ToString()
      If Not mstrFoxCentralBaseUrl.EndsWith("/") Then mstrFoxCentralBaseUrl &= "/"
    End Sub

    ''' <summary>
    ''' Fetches the botflow of job intJobId (api/jobbotflows/{id}, then api/botflows/{content id}):
    ''' its compressed "Botflow" text and its "DataSetSchema". False when either call fails or the
    ''' content has no botflow; the ByRef values are then left as they were.
    ''' </summary>
    Public Function GetBotflow(ByVal intJobId As Integer, ByRef objBotflowInfo As CBotflowViewModel, ByRef strBotflowCompress As String, ByRef strDataSetJSON As String) As Boolean
      Try
        Using objClient As New WebClient()
          If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            objClient.UseDefaultCredentials = True
          Else
            ' No Windows credentials here: answer the Basic challenge as DOMAIN\user, the session's
            ' domain where Windows keeps it (USERDOMAIN; Mono gives the host name).
            objClient.Credentials = New NetworkCredential(If(Environment.GetEnvironmentVariable("USERDOMAIN"), Environment.UserDomainName) & "\" & Environment.UserName, "")
          End If
          Dim objJob As JObject = JObject.Parse(objClient.DownloadString(mstrFoxCentralBaseUrl & "api/jobbotflows/" & intJobId))
          Dim intBotflowId As Integer = objJob.Value(Of Integer)("botflowContentId")
          Dim objContent As JToken = JToken.Parse(objClient.DownloadString(mstrFoxCentralBaseUrl & "api/botflows/" & intBotflowId))
          ' The file content may come as a JSON string that holds the file's JSON.
          If objContent.Type = JTokenType.String Then objContent = JToken.Parse(objContent.Value(Of String)())
          If objContent("Botflow") Is Nothing Then Return False
          strBotflowCompress = objContent("Botflow").ToString()
          strDataSetJSON = If(objContent("DataSetSchema")?.ToString(), "")
          objBotflowInfo = New CBotflowViewModel With {
            .BotflowId = intBotflowId,
            .BotflowName = objJob.Value(Of String)("name"),
            .IsPublished = objJob.Value(Of Boolean)("isPublished")
          }
          Return True
        End Using
      Catch ex As Exception
        Return False
      End Try
    End Function

  End Class

End Namespace
