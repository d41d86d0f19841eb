' Holds one UPnP device's identity, type, descriptor location and address, and builds its unique
' service name (USN) when constructed.
Imports System.Net

Public Class cUPNPDevice
  Public upnpuuid As Guid
  Public upnptype As String
  Public upnpdescriptor As System.Uri
  Public upnpaddress As System.Net.IPAddress
  Public upnpusn As String

  Public Sub New(ByVal uuid As Guid, ByVal type As String, ByVal descriptor As Uri, ByVal address As IPAddress)
    upnpuuid = uuid : upnptype = type : upnpdescriptor = descriptor : upnpaddress = address
    ' A type already starting with "uuid:" becomes the USN unchanged; otherwise it is composed as
    ' "uuid:<guid>::upnp:rootdevice" for type "upnp:rootdevice".
    If type.StartsWith("uuid:", StringComparison.Ordinal) Then
      upnpusn = type
    Else
      upnpusn = "uuid:" + uuid.ToString + "::" + type
    End If
  End Sub
End Class
