/*
 * Sink registered with the player's native event source. It declares no callback methods of its
 * own and only holds the cookie that registration returns.
 */
namespace syvaro {
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    public sealed class _ImpegplayerEvents_SinkHelper : _ImpegplayerEvents {
        public int m_dwCookie;
        
        internal _ImpegplayerEvents_SinkHelper() {
            this.m_dwCookie = 0;
        }
    }
}
