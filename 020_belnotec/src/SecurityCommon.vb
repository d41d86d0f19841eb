''' <summary>
''' Rights vocabulary of BaseClientContext. CameraPermissions values are the camera permission slots
''' 0 to 18 that UpdateSecurity fills from the rights strings; the record preview and download slots
''' are the replay and export rights, which the dual-login (eyes) rule narrows.
''' </summary>
Public Class SecurityCommon
    ''' <summary>
    ''' Slots of GetCommonPermission; UpdateSecurity fills only slot 16 (rights position 37), and no
    ''' caller names a slot.
    ''' </summary>
    Public Enum CommonPermissions As Integer
        SLOT16 = 16
    End Enum
    Public Enum CameraPermissions As Integer
        View = 0
        Live = 1
        PTZ = 2
        Replay = 3
        RECORDPREVIEW = 3
        Export = 4
        RECORDDOWNLOAD = 4
        Output = 5
        Action = 6
        Execute = 7
        Metadata = 8
        Neural = 9
        DBox = 10
    End Enum
    ''' <summary>
    ''' BaseClientContext.protocoltype: 1 for a commander-state connection.
    ''' </summary>
    Public Enum ConnectionTypes As Integer
        SOCKET = 1
    End Enum
    Public Enum ControlCommands As Integer
        CLOSE_FORCED = 1
    End Enum
End Class
