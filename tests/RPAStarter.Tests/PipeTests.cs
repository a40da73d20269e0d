/*
 * A round-trip test across named pipes. The service listener raises BotReplied. A fake bot
 * listening on "LISTENERBOT" plus the session forwards each message it gets, prefixed with
 * "300<|||>", to "LISTENERSTARTER" plus the session. The service client then sends "200" to the
 * bot, so "300<|||>200" is expected back.
 */
using System;
using System.Threading;
using RalvaLia;
using RPAPipe;
using Xunit;

namespace RPAStarter.Tests
{
    public class PipeTests
    {
        [Fact]
        public void ServiceClientMessageReachesBotAndItsAnswerComesBackToTheListener()
        {
            // A random session suffix keeps pipe names unique between runs.
            string strSession = "T" + Guid.NewGuid().ToString("N").Substring(0, 8);
            string strReceived = null;
            ManualResetEventSlim objDone = new ManualResetEventSlim();
            CBotToService_ServiceListener objListener = new CBotToService_ServiceListener(strSession);
            objListener.BotReplied += strMsg => { strReceived = strMsg; objDone.Set(); };
            objListener.StartThread(null);
            // The bot's side: answers each message from the service on the starter's pipe.
            CPipeServer objBot = new CPipeServer(null);
            objBot.PipeMessage += strMsg => new CPipeClient(null).Send("300<|||>" + strMsg, "LISTENERSTARTER" + strSession, 2000, 2000);
            objBot.Listen("LISTENERBOT" + strSession);
            CServiceToBot_ServiceClient objClient = new CServiceToBot_ServiceClient(strSession, false);
            try
            {
                objClient.StartThread(null, "200");
                // The wait is bounded at 10 seconds, so a lost message fails the test and does not
                // hang it.
                Assert.True(objDone.Wait(10000));
                Assert.Equal("300<|||>200", strReceived);
            }
            finally
            {
                objBot.Dispose();
                objListener.Dispose();
            }
        }
    }
}
