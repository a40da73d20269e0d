/*
 * Tests private handlers of the starter form. Each test builds the form without running its
 * constructor, sets private fields by reflection and calls private methods by name. Results are
 * checked through live named pipes or through an INI file read back with the Win32 profile API.
 */
using System;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using FOXWin32;
using RPAPipe;
using Xunit;

namespace RPAStarter.Tests
{
    /// <summary>
    /// The starter form's own handlers, on a form whose constructor is not run: the constructor
    /// reads the test host's command line and connects to RPA Central.
    /// </summary>
    public class StarterTests
    {
        private static frmRPAStarter NewStarter()
        {
            // GetUninitializedObject skips the constructor and the field initializers. Every field
            // a test needs must therefore be set by hand.
            frmRPAStarter objForm = (frmRPAStarter)FormatterServices.GetUninitializedObject(typeof(frmRPAStarter));
            // Suppressing finalization keeps the form's finalizer from running on an object that
            // was never constructed.
            GC.SuppressFinalize(objForm);
            return objForm;
        }

        private static void SetField(object objTarget, string strName, object objValue)
        {
            // Fields are looked up by name. If a field is renamed, GetField returns null and the
            // test fails with a NullReferenceException.
            typeof(frmRPAStarter).GetField(strName, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(objTarget, objValue);
        }

        private static object GetField(object objTarget, string strName)
        {
            return typeof(frmRPAStarter).GetField(strName, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(objTarget);
        }

        [Fact]
        public void BotAskingForTheProcessIdGetsTheRunningBotsId()
        {
            string strPipe = "LISTENERSTARTER" + Guid.NewGuid().ToString("N");
            frmRPAStarter objForm = NewStarter();
            CPipeServer objPipe = new CPipeServer(null);
            SetField(objForm, "mintCurrentRunningProcess", 4321);
            SetField(objForm, "mobjBotToStarterPipe", objPipe);
            // HandleBotMessage is private, so it is bound by name to this form instance as the
            // pipe's message handler.
            objPipe.PipeMessage += (DelegateMessage)Delegate.CreateDelegate(typeof(DelegateMessage), objForm, "HandleBotMessage");
            objPipe.Listen(strPipe);
            try
            {
                // The "204" request is answered with "204<|||>" followed by
                // mintCurrentRunningProcess.
                Assert.Equal("204<|||>4321", new CPipeClient(null).Send("204", strPipe, 3000, 3000));
            }
            finally
            {
                objPipe.Dispose();
            }
        }

        [Fact]
        public void BotStatusReplyIsReadIntoRunStateAndDetail()
        {
            // A random process id makes the bot pipe name "LISTENERBOT" plus that id, which
            // nothing else should be using.
            int intBotProcess = new Random().Next(100000, 999999);
            frmRPAStarter objForm = NewStarter();
            SetField(objForm, "mintCurrentRunningProcess", intBotProcess);
            string strAsked = null;
            CPipeServer objBot = new CPipeServer(null);
            // The reply has four fields. The test expects the second, Running, in mstrBotRunState
            // and the fourth, Work item 7, in mstrBotDetail.
            objBot.PipeMessage += strMsg => { strAsked = strMsg; objBot.Reply("300<|||>Running<|||>201<|||>Work item 7"); };
            objBot.Listen("LISTENERBOT" + intBotProcess);
            try
            {
                // The method runs synchronously, so the fields can be checked straight after
                // Invoke returns.
                typeof(frmRPAStarter).GetMethod("GetBotRunState", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(objForm, null);
                Assert.Equal("200", strAsked);
                Assert.Equal("Running", GetField(objForm, "mstrBotRunState"));
                Assert.Equal("Work item 7", GetField(objForm, "mstrBotDetail"));
            }
            finally
            {
                objBot.Dispose();
            }
        }

        [Fact]
        public void NoBotAnsweringLeavesTheNoStatusMark()
        {
            frmRPAStarter objForm = NewStarter();
            SetField(objForm, "mintCurrentRunningProcess", new Random().Next(100000, 999999));
            // No server listens on this pipe, so the request gets no answer and the run state is
            // set to the no-answer marker.
            typeof(frmRPAStarter).GetMethod("GetBotRunState", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(objForm, null);
            Assert.Equal("***no bot status answer***", GetField(objForm, "mstrBotRunState"));
        }

        [Fact]
        public void RestartNoticeRewritesTheUrlInTheSessionCfg()
        {
            string strCfg = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".cfg");
            // Two sections both hold a URL key, so the test can show that only the RPACentral one
            // is rewritten.
            File.WriteAllLines(strCfg, new[] { "[Other]", "URL=keep", "[RPACentral]", "URL=http://127.0.0.1:5000", "BotName=Bot1" });
            frmRPAStarter objForm = NewStarter();
            SetField(objForm, "mobjFTWin32", new CWin32Helper());
            SetField(objForm, "mstrFTSessionControlPath", strCfg);
            try
            {
                objForm.ResetRPACentralURLOnRestart("http://127.0.0.1:6000");
                CWin32Helper objIni = new CWin32Helper();
                Assert.Equal("http://127.0.0.1:6000", objIni.GetPrivateProfileString("RPACentral", "URL", "", strCfg));
                // A lowercase section and key still match, because Win32 profile lookups ignore
                // case, and the other key in the section survives.
                Assert.Equal("Bot1", objIni.GetPrivateProfileString("rpacentral", "botname", "", strCfg));
                Assert.Equal("keep", objIni.GetPrivateProfileString("Other", "URL", "", strCfg));
                // A key that is absent returns the given default.
                Assert.Equal("none", objIni.GetPrivateProfileString("RPACentral", "Missing", "none", strCfg));
            }
            finally
            {
                File.Delete(strCfg);
            }
        }
    }
}
