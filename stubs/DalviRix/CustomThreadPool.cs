// Stand-in for DalviRix.Common.Util, which no package registry serves: only the thread pool that
// CopyFiles' WorkSet calls, written from its callers.
using System;
using System.Collections.Generic;
using System.Threading;

namespace DalviRix.Common.Util
{
    /// <summary>
    /// A fixed number of background worker threads that run the queued callbacks in order.
    /// </summary>
    public class CustomThreadPool
    {
        private readonly Queue<KeyValuePair<WaitCallback, object>> queue = new Queue<KeyValuePair<WaitCallback, object>>();
        // A Semaphore, not Monitor.Wait: Mono's Environment.Exit hangs on threads in Monitor.Wait.
        private readonly Semaphore queued = new Semaphore(0, int.MaxValue);

        public CustomThreadPool(int threadCount)
        {
            for (int i = 0; i < threadCount; i++)
            {
                Thread worker = new Thread(Work);
                worker.IsBackground = true;
                worker.Start();
            }
        }

        public void QueueUserWorkItem(WaitCallback callback, object state)
        {
            lock (queue)
                queue.Enqueue(new KeyValuePair<WaitCallback, object>(callback, state));
            queued.Release();
        }

        private void Work()
        {
            while (true)
            {
                queued.WaitOne();
                KeyValuePair<WaitCallback, object> item;
                lock (queue)
                    item = queue.Dequeue();
                item.Key(item.Value);
            }
        }
    }
}
