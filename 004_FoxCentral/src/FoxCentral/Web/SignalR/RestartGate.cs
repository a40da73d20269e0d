/*
 * Coordinates a restart with work in progress. Access registers a reader id in a static set and
 * returns a gate whose disposal removes that id. Block waits until the set is empty and then
 * closes the gate, and GateIsClosed is never set back to false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace FoxCentral.Web.SignalR
{
    public class RestartGate : IDisposable
    {
        private static readonly HashSet<Guid> ActiveReaders = new HashSet<Guid>();
        private static readonly object ActiveReaderLock = new object();
        private static readonly object GateLock = new object();
        private static volatile bool GateIsClosed = false;

        private readonly Guid id;

        public RestartGate()
        {
            id = Guid.NewGuid();
        }

        public static RestartGate Access()
        {
            RestartGate restartGate;

            lock (GateLock)
            {
                if (GateIsClosed)
                {
                    // A closed gate makes this caller wait forever while still holding GateLock,
                    // so every later Access stalls too.
                    Task.Delay(Timeout.Infinite).Wait();
                }

                restartGate = new RestartGate();

                lock (ActiveReaderLock)
                {
                    ActiveReaders.Add(restartGate.id);
                }
            }

            return restartGate;
        }

        public static void Block()
        {
            lock (GateLock)
            {
                lock (ActiveReaderLock)
                {
                    while (ActiveReaders.Any())
                    {
                        // Waiting frees only ActiveReaderLock while GateLock stays held, so no new
                        // reader registers while existing ones release.
                        Monitor.Wait(ActiveReaderLock);
                    }

                    GateIsClosed = true;
                }
            }

        }

        public void Dispose()
        {
            Release();
        }

        private void Release()
        {
            lock (ActiveReaderLock)
            {
                ActiveReaders.Remove(id);
                Monitor.PulseAll(ActiveReaderLock);
            }
        }
    }
}
