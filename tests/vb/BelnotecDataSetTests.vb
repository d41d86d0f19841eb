Imports System.Data
Imports System.IO
Imports belnotec

' The typed DataSets of 020_belnotec: the service's configuration tables and the dataset it sends
' to its web clients.
Public Class BelnotecDataSetTests

    Private Shared Function addstream(ByVal dataset As MainServerDataSet, ByVal deviceid As Integer, ByVal streamid As Integer, ByVal token As String) As MainServerDataSet.STREAMSRow
        Return dataset.STREAMS.AddSTREAMSRow(deviceid, streamid, 2, 5, 25, 25, 5, 60, "main", 4000, 8000, 1, 0, 0, 0, token,
                                             0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, streamid)
    End Function

    <Fact>
    Public Sub StreamsFilledAndReadThroughTypedRows()
        Dim dataset As New MainServerDataSet
        addstream(dataset, 3, 1, "profile_3")
        addstream(dataset, 1, 1, "profile_1")
        addstream(dataset, 1, 2, "profile_1b")

        Dim stream As MainServerDataSet.STREAMSRow = dataset.STREAMS.FindBydeviceidstreamid(1, 2)
        Assert.Equal("profile_1b", stream.token)
        Assert.Equal(4000, stream.bitrate)
        Assert.Equal(1, stream.neuralexternal)
        Assert.Equal(CShort(0), stream.virtual)

        Dim tokens As New List(Of String)
        For Each row As MainServerDataSet.STREAMSRow In dataset.STREAMS
            tokens.Add(row.token)
        Next
        Assert.Equal(New String() {"profile_3", "profile_1", "profile_1b"}, tokens.ToArray())
        ' The key (deviceid, streamid) is unique.
        Assert.Throws(Of ConstraintException)(Sub() addstream(dataset, 1, 2, "again"))
    End Sub

    <Fact>
    Public Sub SelectFiltersAndSortsTypedRows()
        Dim dataset As New MainServerDataSet
        For Each id As Integer In New Integer() {7, 2, 5}
            Dim device As MainServerDataSet.DEVICESRow = dataset.DEVICES.NewDEVICESRow
            device.id = id
            device.name = "camera " & id
            device.tourid = If(id = 5, 1, 0)
            dataset.DEVICES.AddDEVICESRow(device)
        Next

        Dim sorted As MainServerDataSet.DEVICESRow() = CType(dataset.DEVICES, AutoDataTable(Of MainServerDataSet.DEVICESRow)).Select("", "id")
        Assert.Equal(New Integer() {2, 5, 7}, Array.ConvertAll(sorted, Function(r) r.id))
        Dim touring As MainServerDataSet.DEVICESRow() = dataset.DEVICES.Select("tourid=1")
        Assert.Equal("camera 5", Assert.Single(touring).name)
        Assert.Empty(dataset.DEVICES.Select("id>128"))
        ' Unset columns read as DBNull and fail typed, as in any typed DataSet.
        Assert.Throws(Of StrongTypingException)(Function() touring(0).address)
    End Sub

    <Fact>
    Public Sub FindByidReturnsTheEventSourceOrNothing()
        Dim dataset As New MainServerDataSet
        Dim source As MainServerDataSet.EVENTSOURCESRow = dataset.EVENTSOURCES.NewEVENTSOURCESRow
        source.id = 40001
        source.usermessage = "door"
        source.condition = 2
        source.hidden = 1
        dataset.EVENTSOURCES.AddEVENTSOURCESRow(source)

        Assert.Equal("door", dataset.EVENTSOURCES.FindByid(40001).usermessage)
        Assert.Equal(2, dataset.EVENTSOURCES.FindByid(40001).condition)
        Assert.Null(dataset.EVENTSOURCES.FindByid(40002))
    End Sub

    <Fact>
    Public Sub UserRowsAddedChangedAndRemoved()
        Dim dataset As New MainAdministratorDataSet
        For Each id As Integer In New Integer() {3, 1, 2}
            Dim user As MainAdministratorDataSet.USERSRow = dataset.USERS.NewUSERSRow
            user.id = id
            user.internalid = 1000000000000L + id
            user.username = "user" & id
            user.groupid = If(id = 1, 0, 9)
            user.passwordchange = 0
            dataset.USERS.AddUSERSRow(user)
        Next
        dataset.USERS.Watchout()
        Assert.Null(dataset.USERS.GetChanges())

        ' SelectNO keeps the order the rows were added in.
        Dim grouped As MainAdministratorDataSet.USERSRow() = dataset.USERS.SelectNO("groupid=9")
        Assert.Equal(New Integer() {3, 2}, Array.ConvertAll(grouped, Function(r) r.id))
        For Each user As MainAdministratorDataSet.USERSRow In grouped
            user.groupid = 0
            user.passwordchange = 638000000000000000L
        Next
        Assert.Empty(dataset.USERS.SelectNO("groupid=9"))
        Assert.Equal(3, dataset.USERS.SelectNO().Length)
        Assert.Equal(2, dataset.USERS.GetChanges(DataRowState.Modified).Rows.Count)
        Assert.Equal(638000000000000000L, dataset.USERS.Select("id=2")(0).passwordchange)

        dataset.USERS.RemoveUSERSRow(dataset.USERS.SelectNO("id IN(1,3)")(0))
        Assert.Equal(2, dataset.USERS.Count)
    End Sub

    <Fact>
    Public Sub WebDatasetSurvivesXmlRoundTrip()
        Dim dataset As New WebServerDataSet
        Dim device As WebServerDataSet.DEVICESRow = dataset.DEVICES.NewDEVICESRow
        device.id = 4
        device.name = "gate <north> & ""east"""
        device.address = "127.0.0.1"
        device.port = 8080
        device.permission = ""
        device.ptzpriority = 3
        dataset.DEVICES.AddDEVICESRow(device)
        Dim preset As WebServerDataSet.PRESETSRow = dataset.PRESETS.NewPRESETSRow
        preset.deviceid = 4
        preset.id = 2
        preset.type = 1
        preset.name = "entry"
        dataset.PRESETS.AddPRESETSRow(preset)
        Dim states As New WebServerDataSet.RECORDSTATEXDataTable
        Dim state As WebServerDataSet.RECORDSTATEXRow = states.NewRECORDSTATEXRow
        state.deviceid = 4
        state.day = 20260101
        state.h23 = "0110"
        states.AddRECORDSTATEXRow(state)
        Assert.Equal("RECORDSTATEX", states.TableName)

        Dim copy As New WebServerDataSet
        copy.ReadXml(New StringReader(dataset.GetXml()))

        Dim copydevice As WebServerDataSet.DEVICESRow = copy.DEVICES(0)
        Assert.Equal(1, copy.DEVICES.Count)
        Assert.Equal("gate <north> & ""east""", copydevice.name)
        Assert.Equal(8080, copydevice.port)
        Assert.Equal("", copydevice.permission)
        Assert.True(copydevice.IsNull("audiomode"))
        Assert.Equal("entry", copy.PRESETS(0).name)
        Assert.Equal(0, copy.SYMBOLICNAMES.Count)
    End Sub
End Class
