using System;
using System.Collections.Generic;
using System.Threading;

namespace FoxCentral.Web.BackgroundServices
{
    /// <summary>
    /// Process-wide mutual exclusion per job instance id. Disposing the guard releases the id, so
    /// use it in a using block.
    /// </summary>
    public class JobInstanceGuard : IDisposable
    {
        private readonly int Id;
        /// <summary>
        /// Static, so every guard in the process shares the same set of held ids.
        /// </summary>
        private static readonly HashSet<int> checkedOutItems = new HashSet<int>();
        private static readonly object CheckoutLock = new object();

        public JobInstanceGuard(int id)
        {
            Id = id;
        }

        /// <summary>
        /// Blocks until no other guard holds the id, then takes it. The wait has no timeout.
        /// </summary>
        public static JobInstanceGuard AcquireLock(int id)
        {
            JobInstanceGuard guard = new JobInstanceGuard(id);
            lock (CheckoutLock)
            {
                // Perform a loop to ensure that we displace any spurious wakes we might get from the Monitor.
                // I don't really trust Monitor.
                while (checkedOutItems.Contains(id))
                    System.Threading.Monitor.Wait(CheckoutLock);
                // The Contains loop runs under the lock, so Add should never find the id already
                // present.
                bool wasAdded = checkedOutItems.Add(id);

                // Nobody should ever be able to put a store/manifest owner back in
                // until we remove it, so we should never encounter this condition.
                // This differs from the core logic of ConcurrentBag, which
                // supports duplicate items -- we enforce no duplicates here.
                if (!wasAdded)
                {
                    throw new InvalidOperationException(
                        $"An illegal concurrent operation has occurred: " +
                        $"Id {id} pending checkout was already present in the hashset.");
                }
            }

            return guard;
        }

        /// <summary>
        /// Removes the id and wakes every waiting thread, since waiters for different ids share one
        /// monitor.
        /// </summary>
        private static void Release(JobInstanceGuard jobGuard)
        {
            lock (CheckoutLock)
            {
                bool wasRemoved = checkedOutItems.Remove(jobGuard.Id);
                if (!wasRemoved)
                {
                    throw new InvalidOperationException(
                        $"An illegal concurrent operation has occurred: " +
                        $"Id {jobGuard.Id} pending removal was not found in the hashset.");
                }

                // Wake everybody up.
                // All threads could currently be sleeping in AcquireLock due to
                // us servicing another thread, so we need to wake *something* up
                // to ensure that we don't leave any items in the queue unserviced.
                System.Threading.Monitor.PulseAll(CheckoutLock);
            }
        }

        protected virtual void Dispose(Boolean disposing)
        {
            if(disposing)
            {
                Release(this);
            }
        }

        /// <summary>
        /// A second Dispose on the same guard throws, because the id is no longer in the set.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
