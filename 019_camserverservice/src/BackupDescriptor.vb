Imports privaza

''' <summary>
''' What a device keeps across its own re-attachment: the PTZ preset it stood on, the resume
''' points of its edge download and the record events it held. attachdevice hands it to the new
''' PTZ driver, edge storage and device descriptor (setbackupdescriptor).
''' </summary>
Public Class BackupDescriptor
    Public ptzcurrentpreset As Integer
    Public edgedownloadstore As Dictionary(Of String, EdgeDownloadContext)
    ''' <summary>
    ''' The DeviceDescriptor's recordeventcounterlist as it was; Nothing keeps the new one.
    ''' </summary>
    Public recordeventcounterlist As Object
End Class
