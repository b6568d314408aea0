// Stand-in of the SAP Business One client's session as the person who started the add-on sees it: there is no
// client window, so the session is closed from the terminal. Started when the add-on connects from a Windows Forms
// thread (its Sub Main); a test's thread starts nothing. Ctrl+C or SIGTERM closes the session as the client does on
// exit (AppEvent aet_ShutDown, raised on the add-on's thread); SIGHUP makes the client stop answering without a word
// (its forms can no longer be reached). The status bar, the message boxes and the windows opened are written to the
// terminal.
using System;
using System.Threading;
using Mono.Unix;
using Mono.Unix.Native;

namespace SAPbouiCOM
{
    internal static class Session
    {
        internal static bool Started;

        internal static void Start()
        {
            SynchronizationContext ui = SynchronizationContext.Current;
            if (Started || ui == null || ui.GetType().Name != "WindowsFormsSynchronizationContext") return;
            Started = true;
            var signals = new[] { new UnixSignal(Signum.SIGINT), new UnixSignal(Signum.SIGTERM), new UnixSignal(Signum.SIGHUP) };
            var t = new Thread(() =>
            {
                int i = UnixSignal.WaitAny(signals);
                if (signals[i].Signum == Signum.SIGHUP) { Write("SAP Business One ne répond plus."); Host.Ended = true; return; }
                Write("Fermeture de la session SAP Business One.");
                ui.Post(_ => Host.EndSession(BoAppEventTypes.aet_ShutDown), null);
            }) { IsBackground = true, Name = "SBO session" };
            t.Start();
            Write("Session SAP Business One ouverte (processus " + System.Diagnostics.Process.GetCurrentProcess().Id
                  + ") : Ctrl+C ou kill -TERM la ferme ; kill -HUP fait que le client ne répond plus.");
        }

        internal static void Write(string text)
        {
            if (Started) Console.Error.WriteLine("[SBO] " + text);
        }
    }
}
