namespace RPAPipe
{
	using System;
	using System.IO;
	using System.IO.Pipes;
	using System.Reflection;
	using System.Text;
	using System.Threading;
	using System.Threading.Tasks;
	using FOXDiag;
	using FOXEnum;

	/// <summary>
	/// Raised for each message a pipe server receives.
	/// </summary>
	public delegate void DelegateMessage(string strMessage);

	/// <summary>
	/// The messages the starter and the bot exchange; each goes over the pipe as its numeric code,
	/// with any extra fields after "&lt;|||&gt;".
	/// </summary>
	public enum genmRPACPipeCommands
	{
		Unknown = 0,
		CloseStarter,
		AskBotForRunStatus,
		AskBotIfConnectedToRPAC,
		BotIsConnectedToRPAC,
		sendCurrentProcessId,
		SendCurrentProcessId,
		StarterTaskCompleted,
		StarterTaskInProgress,
		StarterTaskFail,
		ReplyToBotStatusRequest,
		ReplyToAskIsBotConnected,
		ReplyToBotWasToldToConnect,
		StarterDisconnected,
		StarterConnected,
		ReplyWorkItemStatusRequest,
		ReplyToStarterTaskInProgress,
		ReplyToStarterTaskFail
	}

	/// <summary>
	/// One message on the pipe: its length as 4 bytes, then its text in UTF-8.
	/// </summary>
	internal static class CPipeMessage
	{
		public static void Write(Stream objStream, string strMessage)
		{
			byte[] aryText = Encoding.UTF8.GetBytes(strMessage ?? string.Empty);
			byte[] aryLength = BitConverter.GetBytes(aryText.Length);
			objStream.Write(aryLength, 0, 4);
			objStream.Write(aryText, 0, aryText.Length);
			objStream.Flush();
		}

		public static string Read(Stream objStream)
		{
			byte[] aryLength = ReadBytes(objStream, 4);
			return Encoding.UTF8.GetString(ReadBytes(objStream, BitConverter.ToInt32(aryLength, 0)));
		}

		private static byte[] ReadBytes(Stream objStream, int intCount)
		{
			byte[] aryBytes = new byte[intCount];
			int intRead = 0;
			while (intRead < intCount)
			{
				int intBytes = objStream.Read(aryBytes, intRead, intCount - intRead);
				if (intBytes <= 0)
				{
					throw new EndOfStreamException("The pipe closed before the whole message came.");
				}
				intRead += intBytes;
			}
			return aryBytes;
		}
	}

	/// <summary>
	/// Listens on a named pipe on a background thread. Each client sends one message and waits for
	/// the answer: PipeMessage is raised with the message on the listening thread, and what the
	/// handler gives to Reply goes back to that client (an empty answer when it gives none).
	/// </summary>
	public class CPipeServer : IDisposable
	{
		public event DelegateMessage PipeMessage;

		private readonly CDiag mobjDiag;
		private Thread mobjThread;
		private volatile bool mblnStop;
		private NamedPipeServerStream mobjConnection;
		private bool mblnReplied;

		public CPipeServer(CDiag objDiag)
		{
			mobjDiag = objDiag;
		}

		/// <summary>
		/// Starts listening on the pipe and returns at once.
		/// </summary>
		public void Listen(string strPipeName)
		{
			mblnStop = false;
			mobjThread = new Thread(() => ListenLoop(strPipeName));
			mobjThread.IsBackground = true;
			mobjThread.Start();
		}

		/// <summary>
		/// Answers the client whose message is being handled.
		/// </summary>
		public void Reply(string strMessage)
		{
			NamedPipeServerStream objConnection = mobjConnection;
			if (objConnection == null || !objConnection.IsConnected)
			{
				throw new InvalidOperationException("No pipe client waits for an answer.");
			}
			CPipeMessage.Write(objConnection, strMessage);
			mblnReplied = true;
		}

		private void ListenLoop(string strPipeName)
		{
			while (!mblnStop)
			{
				try
				{
					using (NamedPipeServerStream objServer = new NamedPipeServerStream(strPipeName, PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances, PipeTransmissionMode.Byte, PipeOptions.Asynchronous))
					{
						Task objWait = objServer.WaitForConnectionAsync();
						while (!mblnStop && !objWait.Wait(200))
						{
						}
						if (mblnStop)
						{
							break;
						}
						string strMessage = CPipeMessage.Read(objServer);
						mblnReplied = false;
						mobjConnection = objServer;
						try
						{
							PipeMessage?.Invoke(strMessage);
							if (!mblnReplied && objServer.IsConnected)
							{
								CPipeMessage.Write(objServer, string.Empty);
							}
						}
						finally
						{
							mobjConnection = null;
						}
					}
				}
				catch (Exception ex)
				{
					if (mobjDiag != null && mobjDiag.IsTraceOn)
					{
						mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Pipe " + strPipeName + " -> Error: [" + ex.ToString() + "]", 0, 0, true, genmTraceLineColor.Red, true, false, -1);
					}
					if (!mblnStop)
					{
						Thread.Sleep(100);
					}
				}
			}
		}

		/// <summary>
		/// Stops listening; the listening thread ends within a fraction of a second.
		/// </summary>
		public void Dispose()
		{
			mblnStop = true;
		}
	}

	/// <summary>
	/// Sends one message to a pipe server and returns its answer.
	/// </summary>
	public class CPipeClient
	{
		private readonly CDiag mobjDiag;

		public CPipeClient(CDiag objDiag)
		{
			mobjDiag = objDiag;
		}

		/// <summary>
		/// Connects to the pipe within intConnectTimeoutMs, sends strMessage and waits up to
		/// intReadTimeoutMs for the answer. Throws TimeoutException when no server answers in time.
		/// </summary>
		public string Send(string strMessage, string strPipeName, int intConnectTimeoutMs, int intReadTimeoutMs)
		{
			using (NamedPipeClientStream objClient = new NamedPipeClientStream(".", strPipeName, PipeDirection.InOut, PipeOptions.Asynchronous))
			{
				objClient.Connect(intConnectTimeoutMs);
				CPipeMessage.Write(objClient, strMessage);
				Task<string> objRead = Task.Run(() => CPipeMessage.Read(objClient));
				if (!objRead.Wait(intReadTimeoutMs))
				{
					throw new TimeoutException("No answer on pipe " + strPipeName + " within " + intReadTimeoutMs + " ms.");
				}
				if (mobjDiag != null && mobjDiag.IsTraceOn)
				{
					mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Pipe " + strPipeName + " sent [" + strMessage + "] answer [" + objRead.Result + "]", 0, 0, false, genmTraceLineColor.Black, true, false, -1);
				}
				return objRead.Result;
			}
		}
	}
}
