''' <summary>
''' Contract for pushing sized chunks of audio bytes and then closing the upload.
''' </summary>
Public Interface IAudioUpload

    Sub AudioData(data() As Byte, datasize As Integer)
    Sub AudioClose()

End Interface
