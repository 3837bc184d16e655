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
            {
                queue.Enqueue(new KeyValuePair<WaitCallback, object>(callback, state));
                Monitor.Pulse(queue);
            }
        }

        private void Work()
        {
            while (true)
            {
                KeyValuePair<WaitCallback, object> item;
                lock (queue)
                {
                    while (queue.Count == 0)
                        Monitor.Wait(queue);
                    item = queue.Dequeue();
                }
                item.Key(item.Value);
            }
        }
    }
}
