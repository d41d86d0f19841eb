/*
 * Routes the viewer's snapshot callbacks from the native event source to one managed delegate. The
 * event provider creates each instance, registers it, stores the returned cookie here and uses
 * that cookie later to unregister.
 */
namespace syvaro {
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    public sealed class _ImpegviewerEvents_SinkHelper : _ImpegviewerEvents {
        /// <summary>
        /// Only the provider's OnSnapshot add accessor sets this. It stays null on helpers
        /// registered for OnSnapshot2.
        /// </summary>
        public _ImpegviewerEvents_OnSnapshotEventHandler m_OnSnapshotDelegate;
        
        /// <summary>
        /// Only the OnSnapshot2 add accessor sets this, so each helper serves exactly one of the
        /// two events.
        /// </summary>
        public _ImpegviewerEvents_OnSnapshot2EventHandler m_OnSnapshot2Delegate;
        
        public int m_dwCookie;
        
        /// <summary>
        /// Reading the field into a local first means a concurrent change between the null check
        /// and the call cannot produce a null call. A callback with no handler is dropped.
        /// </summary>
        public void OnSnapshot(long snapshotdata, int snapshotdatasize, long timestamp) {
            _ImpegviewerEvents_OnSnapshotEventHandler handler = this.m_OnSnapshotDelegate;
            if ((handler != null)) {
                handler(snapshotdata, snapshotdatasize, timestamp);
            }
        }
        
        public void OnSnapshot2(long snapshotheader, long snapshotdata, int snapshotdatasize, long timestamp) {
            _ImpegviewerEvents_OnSnapshot2EventHandler handler = this.m_OnSnapshot2Delegate;
            if ((handler != null)) {
                handler(snapshotheader, snapshotdata, snapshotdatasize, timestamp);
            }
        }
        
        internal _ImpegviewerEvents_SinkHelper() {
            this.m_dwCookie = 0;
            this.m_OnSnapshotDelegate = null;
            this.m_OnSnapshot2Delegate = null;
        }
    }
}
