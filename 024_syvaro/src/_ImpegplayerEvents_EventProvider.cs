/*
 * Works like the viewer event provider. Init must run before any registration. It looks up the
 * player event interface's connection point in the container given to the constructor and starts
 * an empty helper list.
 */
namespace syvaro {
    internal sealed partial class _ImpegplayerEvents_EventProvider : _ImpegplayerEvents_Event, System.IDisposable {
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        
        /// <summary>
        /// Init creates this list, which starts empty.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        private void Init() {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint pConnectionPoint;
            pConnectionPoint = null;
            System.Guid g;
            // These 16 raw bytes are the interface ID passed to FindConnectionPoint.
            g = new System.Guid(new byte[] { 241, 96, 206, 160, 10, 111, 85, 77, 189, 88, 26, 26, 20, 255, 5, 255 });
            this.m_ConnectionPointContainer.FindConnectionPoint(ref g, out pConnectionPoint);
            this.m_ConnectionPoint = pConnectionPoint;
            this.m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        
        /// <summary>
        /// The cast throws if the object is not a connection-point container.
        /// </summary>
        public _ImpegplayerEvents_EventProvider(object container) {
            this.m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(container));
        }
        
        /// <summary>
        /// Unadvises every registered helper and releases the connection point, then suppresses
        /// the collector's call to the finalizer.
        /// </summary>
        public void Dispose() {
            bool lockTaken = false;
            try {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint != null)) {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int index = 0; (index < count); index = (index + 1)) {
                        _ImpegplayerEvents_SinkHelper sinkHelper = ((_ImpegplayerEvents_SinkHelper)(this.m_aEventSinkHelpers[index]));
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
