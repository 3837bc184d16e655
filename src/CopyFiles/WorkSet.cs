/*
 * Runs callbacks on a CustomThreadPool and counts the items not yet finished, so Wait and Dispose
 * can block until that count returns to zero. A manual-reset event mirrors the count: it is reset
 * as the count leaves zero and set as it returns there, both under a lock on the event. Each item
 * gets a workItemTracker that records its state, its completion flag and any exception, which is
 * captured rather than rethrown. Once 500 or more items are outstanding, new items run inline on
 * the caller's thread.
 */
using System;
using System.Threading;
using DalviRix.Common.Util;

namespace CopyFiles
{
    public class WorkSet : IDisposable
    {
        private int workItems;
        /// <summary>
        /// Starts signaled because no items are outstanding.
        /// </summary>
        private ManualResetEvent workItemsSetEvent = new ManualResetEvent(true);
        private CustomThreadPool threadPool = new CustomThreadPool(4);

        public class workItemTracker
        {
            public bool complete;
            public object state;
            public Exception exception;
            public WorkSet workset;
        }

        public int queuedWorkItemsCount
        {
            get { return workItems; }
        }

        public workItemTracker AddWorkItem(WaitCallback threadWaitCallback, object state, Action<workItemTracker> onCompleteCallback)
        {
            Increment();
            workItemTracker result = new workItemTracker();
            result.workset = this;
            result.state = state;
            // Exceptions are stored on the tracker and not propagated. The completion flag and
            // count update happen in finally, and onCompleteCallback runs after Decrement, so Wait
            // can return before that callback finishes.
            WaitCallback callback = (obj) =>
            {
                try
                {
                    threadWaitCallback(state);
                }
                catch (Exception ex)
                {
                    result.exception = ex;
                }
                finally
                {
                    result.complete = true;
                    Decrement();
                }
                if (onCompleteCallback != null) onCompleteCallback(result);
            };
            // The count already includes this item, so with 499 others outstanding it reaches 500
            // and runs inline, blocking the caller until it is done.
            if (workItems < 500)
                threadPool.QueueUserWorkItem(callback, state);
            else
                callback(state);
            return result;
        }

        public workItemTracker AddWorkItem(WaitCallback threadWaitCallback, object state)
        {
            return AddWorkItem(threadWaitCallback, state, null);
        }

        public workItemTracker AddWorkItem(WaitCallback threadWaitCallback)
        {
            return AddWorkItem(threadWaitCallback, null, null);
        }

        public void Wait()
        {
            workItemsSetEvent.WaitOne();
        }

        private void Increment()
        {
            // The count and the event change under one lock, so the event is set exactly when
            // the count is zero, even when an item finishes while another is added.
            lock (workItemsSetEvent)
            {
                if (workItems == 0) workItemsSetEvent.Reset();
                Interlocked.Increment(ref workItems);
            }
        }

        private void Decrement()
        {
            lock (workItemsSetEvent)
                if (Interlocked.Decrement(ref workItems) == 0) workItemsSetEvent.Set();
        }

        /// <summary>
        /// Disposing blocks until all queued work completes, then releases the wait event.
        /// </summary>
        public void Dispose()
        {
            // Blocks until the count reaches zero, then closes the event under the same lock that
            // Increment and Decrement use.
            Wait();
            lock (workItemsSetEvent)
                workItemsSetEvent.Close();
        }
    }
}
