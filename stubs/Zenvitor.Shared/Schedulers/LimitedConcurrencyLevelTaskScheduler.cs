// Stand-in for System.Threading.Tasks.Schedulers.LimitedConcurrencyLevelTaskScheduler (the parallel
// extras sample library): a TaskScheduler that runs its queued tasks on thread-pool threads, at
// most maxDegreeOfParallelism of them at once, in the order they were queued.
using System.Collections.Generic;
using System.Linq;

namespace System.Threading.Tasks.Schedulers
{
    public class LimitedConcurrencyLevelTaskScheduler : TaskScheduler
    {
        [ThreadStatic]
        private static bool inWorker;
        private readonly LinkedList<Task> queue = new LinkedList<Task>();
        private readonly int maxDegree;
        private int workers;

        public LimitedConcurrencyLevelTaskScheduler(int maxDegreeOfParallelism)
        {
            if (maxDegreeOfParallelism < 1)
                throw new ArgumentOutOfRangeException(nameof(maxDegreeOfParallelism));
            maxDegree = maxDegreeOfParallelism;
        }

        public sealed override int MaximumConcurrencyLevel
        {
            get { return maxDegree; }
        }

        protected sealed override void QueueTask(Task task)
        {
            lock (queue)
            {
                queue.AddLast(task);
                if (workers >= maxDegree)
                    return;
                workers++;
            }
            ThreadPool.UnsafeQueueUserWorkItem(_ => Work(), null);
        }

        /// <summary>One worker: runs queued tasks until the queue is empty.</summary>
        private void Work()
        {
            inWorker = true;
            try
            {
                while (true)
                {
                    Task task;
                    lock (queue)
                    {
                        if (queue.Count == 0)
                        {
                            workers--;
                            return;
                        }
                        task = queue.First.Value;
                        queue.RemoveFirst();
                    }
                    TryExecuteTask(task);
                }
            }
            finally
            {
                inWorker = false;
            }
        }

        /// <summary>Inline only on one of this scheduler's own workers, so the limit holds.</summary>
        protected sealed override bool TryExecuteTaskInline(Task task, bool taskWasPreviouslyQueued)
        {
            if (!inWorker)
                return false;
            if (taskWasPreviouslyQueued && !TryDequeue(task))
                return false;
            return TryExecuteTask(task);
        }

        protected sealed override bool TryDequeue(Task task)
        {
            lock (queue)
                return queue.Remove(task);
        }

        protected sealed override IEnumerable<Task> GetScheduledTasks()
        {
            lock (queue)
                return queue.ToArray();
        }
    }
}
