''' <summary>
''' Callback of the winmm multimedia timer (timeSetEvent): timer id, message, then the user value
''' and two reserved values, which are pointer-sized in the native callback.
''' </summary>
Public Delegate Sub TimeProcMethodInvoker(id As Integer, msg As Integer, user As IntPtr, param1 As IntPtr, param2 As IntPtr)
