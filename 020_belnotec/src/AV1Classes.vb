''' <summary>
''' Plain data holders for values taken from an AV1 bitstream: a value type for the fields of an OBU
''' header and a class for the fields of a sequence header. Neither type reads, checks or derives
''' anything itself. Every field is public and is left for other code to fill, so a value such as
''' bitdepth or numplanes is only as correct as whatever set it.
''' </summary>
Public Structure AV1OBUHeader
    Public type As OBUType
    Public extensionfield As Integer
    Public sizefield As Boolean
    Public offset As Integer
    Public temporalid As Integer
    Public spatialid As Integer

    ''' <summary>
    ''' Returns the all-default structure: type holds the enum's zero value, every Integer is 0 and
    ''' sizefield is False, exactly as a plain New AV1OBUHeader would be.
    ''' </summary>
    Public Shared Function Empty() As AV1OBUHeader
        Return New AV1OBUHeader
    End Function

End Structure

Public Class AV1OBUSequenceHeader
    Public seqprofile As Integer
    Public stillpicture As Integer
    Public reducedstillpictureheader As Integer
    Public timinginfopresentflag As Integer
    Public numunitsindisplaytick As Long
    Public timescale As Long
    Public equalpictureinterval As Integer
    Public numticksperpicture As Long
    Public decodermodelinfopresentflag As Integer
    Public bufferdelaylength As Integer
    Public numunitsindecodingtick As Long
    Public bufferremovaltimelength As Integer
    Public framepresentationtimelength As Integer
    Public initialdisplaydelaypresentflag As Integer
    Public operatingpointscnt As Integer
    ''' <summary>
    ''' The per-operating-point arrays start as Nothing. Whatever sets operatingpointscnt must also
    ''' allocate each array before indexing into it.
    ''' </summary>
    Public operatingpointidc() As Integer
    Public seqlevelidx() As Integer
    Public seqtier() As Integer
    Public decodermodelpresentforthisop() As Integer
    Public initialdisplaydelaypresentforthisop() As Integer
    Public initialdisplaydelay() As Integer
    Public framewidthbits As Integer
    Public frameheightbits As Integer
    Public maxframewidth As Integer
    Public maxframeheight As Integer
    Public frameidnumberspresentflag As Integer
    Public deltaframeidlength As Integer
    Public additionalframeidlength As Integer
    Public use128x128superblock As Integer
    Public enablefilterintra As Integer
    Public enableintraedgefilter As Integer
    Public enableinterintracompound As Integer
    Public enablemaskedcompound As Integer
    Public enablewarpedmotion As Integer
    Public enabledualfilter As Integer
    Public enableorderhint As Integer
    Public enablejntcomp As Integer
    Public enablerefframemvs As Integer
    Public seqforcescreencontenttools As Integer
    Public seqforceintegermv As Integer
    Public orderhintbits As Integer
    Public enablesuperres As Integer
    Public enablecdef As Integer
    Public enablerestoration As Integer
    Public highbitdepth As Integer
    Public twelvebit As Integer
    Public bitdepth As Integer
    Public monochrome As Integer
    Public numplanes As Integer
    Public colordescriptionpresentflag As Integer
    Public colorprimaries As Integer
    Public transfercharacteristics As Integer
    Public matrixcoefficients As Integer
    Public colorrange As Integer
    Public subsamplingx As Integer
    Public subsamplingy As Integer
    Public chromasampleposition As Integer
    Public separateuvdeltaq As Integer
    Public filmgrainparamspresent As Integer

    ''' <summary>
    ''' Leaves every field at its default, so numeric fields read 0 and the arrays stay Nothing
    ''' until set.
    ''' </summary>
    Public Sub New()

    End Sub

End Class
