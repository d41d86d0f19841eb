Imports System.Threading
Imports belnotec
Imports zalvatra
Imports privaza
Imports pelbera
Imports pelverex

Partial Public Class sServer

    Private Const RECORDERQUERYSTOREFIRST As Integer = 2934

    ''' <summary>
    ''' The media matrix that every device's parsers feed; it needs the GPU manager of the start
    ''' chain and the keys of the administrator's identification, so completestartup creates it.
    ''' </summary>
    Private Sub attachmatrix()
        basematrix = New cMatrix(globaltimer, gpumanager, atssystem.multicastmediaport, rootpath, serveraeskey128, serveraeskey192, serveraeskey256)
        basematrix.recorders = recorders
        If websocketserver IsNot Nothing Then basematrix.websocketserver = websocketserver
        AddHandler basematrix.FileData, AddressOf matrixfiledatahandler
    End Sub

    ''' <summary>
    ''' The five recorders (detachrecorders visits 0 to 4). Each records into the first media store
    ''' of the MEDIASTORES table that names it; a recorder without a store drops its samples until
    ''' "mediastore create" or "mediastore map" gives it one.
    ''' </summary>
    Private Sub attachrecorders()
        For n As Integer = 0 To 4
            Dim storepath As String = String.Empty
            Dim rows As SQLiteResultSet = runpreparedresult(serverdata, RECORDERQUERYSTOREFIRST, "SELECT path FROM MEDIASTORES WHERE recorderid=? ORDER BY id", n)
            If rows IsNot Nothing AndAlso rows.Read() Then storepath = rows.Item(0)
            recorders(n) = New MediaRecorder(storepath, n)
            If storepath = String.Empty Then recorders(n).RemoveMediaStore(storepath)

            AddHandler recorders(n).DiskStatus, AddressOf recorderdiskstatushandler
            AddHandler recorders(n).VerifyTimestamp, AddressOf recorderverifytimestamphandler
            AddHandler recorders(n).RecordEvent, AddressOf recorderrecordeventhandler
            AddHandler recorders(n).MediaStoreAttaching, AddressOf recordermediastoreattachinghandler
            AddHandler recorders(n).MediaStoreRemoving, AddressOf recordermediastoreremovinghandler
            AddHandler recorders(n).MediaStoreCreated, AddressOf recordermediastorecreatedhandler
            AddHandler recorders(n).MediaStoreDeleted, AddressOf recordermediastoredeletedhandler
        Next n
        If recorderinterfaceprovider Is Nothing Then recorderinterfaceprovider = New MediaInterfaceProvider
    End Sub

    Private Sub attachnetmanager()
        netmanager = New cNetManager
        netmanager.Open(globaltimer)
    End Sub

    ''' <summary>
    ''' The discovery searchers that "discovery getall" reads.
    ''' </summary>
    Private Sub attachsearchers()
        searcher1 = New ONVIFSearcher
        searcher1.Attach()
        searcher2 = New UpnpSearcher
        searcher2.Attach()
        searcher3 = New DNSSearcher
        searcher3.Attach()
    End Sub

End Class
