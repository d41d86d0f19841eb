' Plain data holders for one asynchronous device detection, with no behaviour beyond the
' constructor recording the detection id. Fields are grouped by name prefix (detect, basic, out,
' prop and api), and AsyncDynamicProfile describes one entry of the outdynamicprofiles array.
Imports belnotec

Public Class AsyncDynamicProfile

    Public id As Integer
    Public token As String
    Public name As String

End Class

Public Class AsyncDetectorParams

    '---from detect---
    Public dynamicid As Long

    Public detectclientcontext As Short
    Public detectaddress As String
    Public detectusername As String
    Public detectpassword As String
    Public detecttimeout As Integer
    Public detectprioritizeonvif As Boolean
    Public detectcreateuser As Boolean
    Public detectusehttps As Boolean

    Public basicresult As Integer
    Public basicisonvif As Boolean
    Public basicisrtsp As Boolean

    Public outnativetypeid As Integer
    Public outdynamicid As Long
    Public outdynamictype As MainDeviceType

    ''' <summary>
    ''' Stays Nothing until assigned, so readers must handle a missing array, unlike the address
    ''' strings below, which start as empty strings.
    ''' </summary>
    Public outdynamicprofiles() As AsyncDynamicProfile
    Public outdynamicversions As String
    Public outdynamicdeviceaddress As String = ""
    Public outdynamicmediaaddress As String = ""
    Public outdynamicptzaddress As String = ""
    Public outdynamiceventaddress As String = ""
    Public outdynamicanalyticsaddress As String = ""
    Public outdynamicimagingservice As String = ""
    Public outdynamicmedia2address As String = ""
    Public outdynamicrecordingaddress As String = ""
    Public outdynamicsearchaddress As String = ""
    Public outdynamicreplayaddress As String = ""

    Public propname As String
    Public propautptz As Integer
    Public propports As Integer
    Public propbrandid As Integer
    Public propinputs As Integer
    Public propoutputs As Integer
    Public propaudio As Integer
    Public propcustomstreams As Integer
    Public propautotracking As Integer
    Public proprelativezoom As Integer
    Public propfakevideo As Integer
    Public propvirtualports As Integer
    Public propoptions As Integer
    Public propvideoformat As String = ""
    Public propvideoresolution As String = ""

    '---from API---
    Public apiserverid As Short
    Public apiresult As String
    Public apihost As String
    Public apiuser As String
    Public apipassword As String
    Public apideviceid As Short
    Public apiindex As Integer
    Public apiusehttps As Boolean
    Public apireturnformat As Integer
    Public apireturnprofile As String
    Public apireturnptz As Integer
    Public apireturnaudio As Integer

    ''' <summary>
    ''' Sets only dynamicid; every other field keeps its default (0, False, Nothing, or the empty
    ''' strings above) until it is filled in.
    ''' </summary>
    Sub New(id As Long)

        dynamicid = id

    End Sub

End Class
