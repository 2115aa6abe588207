using System;
using System.Linq;
using System.Threading;
using Aras.IOM;
using Aras.ConversionFramework.Models;
using Aras.ConversionFramework.Models.DAL;


namespace Aras.ConversionFramework.Processing
{
    /// <summary>
    /// The ConversionTaskProcessingCycle instance controls conversion task processing cycle.
    /// It creates processing thread instance and runs infinitive loop that searches conversion tasks and puts them
    /// into the processing queue.
    /// </summary>
    public class ConversionTaskProcessingCycle
    {
        /// <summary>
        /// Thread instance to process conversion tasks
        /// </summary>
        private Thread _mainThread;

        /// <summary>
        /// Initializes a new conversion processing cycle instance.
        /// </summary>
        /// <param name="serverConnection">Server connection instance with established connection with Aras DMS server</param>
        /// <param name="interval">Amount of milliseconds between continuous conversion task processing operation.</param>
        /// <param name="maxBatch">Maximum number of conversion tasks that have to be processed during continious processing operation.</param>
        public ConversionTaskProcessingCycle(IServerConnection serverConnection, int interval, int maxBatch)
        {
            this.ServerConnection = serverConnection;
            this.Interval = interval;
            this.MaxBatch = maxBatch;
        }

        /// <summary>
        /// Server connection instance to work with DMS server.
        /// </summary>
        internal IServerConnection ServerConnection {
            get;
            set;
        }

        /// <summary>
        /// Amount of milliseconds between continuous conversion task processing operation.
        /// </summary>
        private int Interval
        {
            get;
            set;
        }

        /// <summary>
        /// Maximum number of conversion tasks that have to be processed 
        /// during continious processing operation.
        /// </summary>
        private int MaxBatch 
        {
            get; 
            set; 
        }

        /// <summary>
        /// Returns TRUE if processing process should be finished.
        /// </summary>
        private bool IsStopped {
            get;
            set; 
        } 

        /// <summary>
        /// Starts conversion task processing process in another thread.
        /// </summary>
        public void Start()
        {
            // Start can only be called again after Stop has reset the thread field.
            if (this._mainThread != null)
            {
                throw new InvalidOperationException("Only one processing thread can executed simultaneously");
            }

            this.IsStopped = false;
            // A foreground thread keeps the process alive until Stop has been called and the loop
            // has finished.
            var mainThread = new Thread(this.ThreadMain) { IsBackground = false };
            this._mainThread = mainThread;
            mainThread.Start();
        }

        /// <summary>
        /// Stops conversion task processing thread by setting up a corresponded flag and waiting its finished.
        /// </summary>
        public void Stop()
        {
            // The loop reads this flag only between cycles, so Stop can block for up to one batch
            // plus a full Interval, for example 10000 ms.
            this.IsStopped = true;
            // Calling Stop before Start throws, because _mainThread is still null.
            this._mainThread.Join();
            this._mainThread = null;
        }

        /// <summary>
        /// Controls main conversion task processing loop and manages its finishing.
        /// </summary>
        private void ThreadMain()
        {
            // One processor instance serves the whole life of the thread.
            var conversionTaskProcessor = new InnovatorConversionTaskProcessor(this.ServerConnection);
                   
            while (!this.IsStopped)
            {
                // At most MaxBatch tasks are started in each pass.
                conversionTaskProcessor.StartAvailableNumberOfTasks(this.MaxBatch);
                // The wait comes after each batch, so the first batch begins immediately when the
                // thread starts.
                Thread.Sleep(this.Interval);
            }
        }
    }
}
