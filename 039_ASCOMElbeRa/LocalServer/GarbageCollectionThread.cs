using System.Threading;

namespace ASCOM.LocalServer
{
    /// <summary>
    /// The thread form of the collection loop, as Server runs it: GCWatch as the thread's start, StopThread to end
    /// the loop and WaitForThreadToStop to wait for its last collection.
    /// </summary>
    partial class GarbageCollection
    {
        private readonly CancellationTokenSource _stop = new CancellationTokenSource();
        private readonly ManualResetEvent _stopped = new ManualResetEvent(false);

        public void GCWatch()
        {
            GCWatch(_stop.Token);
            _stopped.Set();
        }

        public void StopThread() => _stop.Cancel();

        public void WaitForThreadToStop() => _stopped.WaitOne();
    }
}
