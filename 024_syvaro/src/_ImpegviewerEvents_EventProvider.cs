/*
 * Connects managed subscribers to the viewer's native snapshot notifications through COM
 * connection points. The first subscription asks the container passed to the constructor for the
 * connection point. Each add registers a new sink helper with Advise and keeps it in a list. Each
 * remove finds the matching helper, calls Unadvise with its cookie and releases the connection
 * point once the list is empty. Both events share one list and one connection point, and every add
 * and remove holds a lock on this instance.
 */
namespace syvaro {
    internal sealed partial class _ImpegviewerEvents_EventProvider : _ImpegviewerEvents_Event, System.IDisposable {
        /// <summary>
        /// This is the native object given to the constructor. Init queries it for the connection
        /// point.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        
        /// <summary>
        /// Holds one helper per subscription, across both events. It is null before the first add
        /// and again after the last remove.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        /// <summary>
        /// Null means not connected. The add accessors test it to decide whether Init must run
        /// before Advise.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        /// <summary>
        /// Init also replaces the helper list with a new empty one. That is harmless only because
        /// it runs while m_ConnectionPoint is null, and the shown code leaves no helper registered
        /// in that state.
        /// </summary>
        private void Init() {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint pConnectionPoint;
            pConnectionPoint = null;
            System.Guid g;
            // These 16 raw bytes are the interface ID of the event interface passed to
            // FindConnectionPoint.
            g = new System.Guid(new byte[] { 156, 64, 124, 89, 109, 190, 130, 67, 186, 22, 28, 55, 31, 198, 213, 54 });
            // If this throws, m_ConnectionPoint stays null and no list is created. The finally
            // block in the caller still releases the lock.
            this.m_ConnectionPointContainer.FindConnectionPoint(ref g, out pConnectionPoint);
            this.m_ConnectionPoint = pConnectionPoint;
            this.m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        
        /// <summary>
        /// Every subscription gets its own helper and its own Advise. A delegate added twice is
        /// therefore called twice per notification and must be removed twice.
        /// </summary>
        public event _ImpegviewerEvents_OnSnapshotEventHandler OnSnapshot {
            add {
                int cookie;
                _ImpegviewerEvents_SinkHelper sinkHelper;
                bool lockTaken = false;
                try {
                    // Passing lockTaken lets the finally block call Exit only when Enter actually
                    // acquired the lock.
                    System.Threading.Monitor.Enter(this, ref lockTaken);
                    if ((this.m_ConnectionPoint == null)) {
                        this.Init();
                    }
                    sinkHelper = new _ImpegviewerEvents_SinkHelper();
                    cookie = 0;
                    // If Advise throws, the helper never reaches the list, so the list holds only
                    // registered helpers.
                    this.m_ConnectionPoint.Advise(sinkHelper, out cookie);
                    // The cookie is kept on the helper because Unadvise needs it in the remove
                    // accessor.
                    sinkHelper.m_dwCookie = cookie;
                    sinkHelper.m_OnSnapshotDelegate = value;
                    this.m_aEventSinkHelpers.Add(sinkHelper);
                }
                finally {
                    if (lockTaken) {
                        System.Threading.Monitor.Exit(this);
                    }
                }
            }
            // Matches by delegate equality and removes only the first match. Removing a delegate
            // that was never added does nothing, and so does any remove once the list is null.
            remove {
                int count;
                int index;
                _ImpegviewerEvents_SinkHelper sinkHelper;
                bool lockTaken = false;
                try {
                    System.Threading.Monitor.Enter(this, ref lockTaken);
                    if ((this.m_aEventSinkHelpers != null)) {
                        count = this.m_aEventSinkHelpers.Count;
                        index = 0;
                        if ((0 < count)) {
                            for (
                             ; (index < count); 
                             index = (index + 1)
                            ) {
                                sinkHelper = ((_ImpegviewerEvents_SinkHelper)(this.m_aEventSinkHelpers[index]));
                                // Helpers created for OnSnapshot2 have this field null and are
                                // skipped, so removing here never disturbs OnSnapshot2
                                // subscriptions.
                                if (((sinkHelper.m_OnSnapshotDelegate != null) 
                                            && sinkHelper.m_OnSnapshotDelegate.Equals(value))) {
                                    // RemoveAt inside the loop works only because of the break
                                    // that follows. Continuing would skip the element that shifts
                                    // into this index and read past the reduced count.
                                    this.m_aEventSinkHelpers.RemoveAt(index);
                                    this.m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                    // count was read before RemoveAt, so count <= 1 means the list
                                    // is now empty. For example, with one subscriber count is 1,
                                    // nothing remains after removal, and both fields are reset.
                                    // The next add then runs Init again.
                                    if ((count <= 1)) {
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                        this.m_ConnectionPoint = null;
                                        this.m_aEventSinkHelpers = null;
                                    }
                                    break;
                                }
                            }
                        }
                    }
                }
                finally {
                    if (lockTaken) {
                        System.Threading.Monitor.Exit(this);
                    }
                }
            }
        }
        
        /// <summary>
        /// Mirrors OnSnapshot but fills m_OnSnapshot2Delegate. Helpers for both events share one
        /// list, so the connection point stays alive until the last subscriber of either event
        /// leaves.
        /// </summary>
        public event _ImpegviewerEvents_OnSnapshot2EventHandler OnSnapshot2 {
            add {
                int cookie;
                _ImpegviewerEvents_SinkHelper sinkHelper;
                bool lockTaken = false;
                try {
                    System.Threading.Monitor.Enter(this, ref lockTaken);
                    if ((this.m_ConnectionPoint == null)) {
                        this.Init();
                    }
                    sinkHelper = new _ImpegviewerEvents_SinkHelper();
                    cookie = 0;
                    this.m_ConnectionPoint.Advise(sinkHelper, out cookie);
                    sinkHelper.m_dwCookie = cookie;
                    sinkHelper.m_OnSnapshot2Delegate = value;
                    this.m_aEventSinkHelpers.Add(sinkHelper);
                }
                finally {
                    if (lockTaken) {
                        System.Threading.Monitor.Exit(this);
                    }
                }
            }
            remove {
                int count;
                int index;
                _ImpegviewerEvents_SinkHelper sinkHelper;
                bool lockTaken = false;
                try {
                    System.Threading.Monitor.Enter(this, ref lockTaken);
                    if ((this.m_aEventSinkHelpers != null)) {
                        count = this.m_aEventSinkHelpers.Count;
                        index = 0;
                        if ((0 < count)) {
                            for (
                             ; (index < count); 
                             index = (index + 1)
                            ) {
                                sinkHelper = ((_ImpegviewerEvents_SinkHelper)(this.m_aEventSinkHelpers[index]));
                                // Helpers made for OnSnapshot have this field null and are skipped
                                // here.
                                if (((sinkHelper.m_OnSnapshot2Delegate != null) 
                                            && sinkHelper.m_OnSnapshot2Delegate.Equals(value))) {
                                    this.m_aEventSinkHelpers.RemoveAt(index);
                                    this.m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                                    if ((count <= 1)) {
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                        this.m_ConnectionPoint = null;
                                        this.m_aEventSinkHelpers = null;
                                    }
                                    break;
                                }
                            }
                        }
                    }
                }
                finally {
                    if (lockTaken) {
                        System.Threading.Monitor.Exit(this);
                    }
                }
            }
        }
        
        /// <summary>
        /// The cast throws InvalidCastException if the object is not a connection-point container.
        /// No connection is made until the first subscription.
        /// </summary>
        public _ImpegviewerEvents_EventProvider(object container) {
            this.m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(container));
        }
        
        /// <summary>
        /// Unadvises every registered helper and releases the connection point, then calls
        /// SuppressFinalize so the garbage collector does not run the finalizer as well.
        /// </summary>
        public void Dispose() {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint != null)) {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int index = 0; (index < count); index = (index + 1)) {
                        _ImpegviewerEvents_SinkHelper sinkHelper = ((_ImpegviewerEvents_SinkHelper)(this.m_aEventSinkHelpers[index]));
                        this.m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                    }
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                    this.m_ConnectionPoint = null;
                    this.m_aEventSinkHelpers = null;
                }
            }
            finally {
                if (lockTaken) {
                    System.Threading.Monitor.Exit(this);
                }
            }
            System.GC.SuppressFinalize(this);
        }
    }
}
