Imports System.Data
Imports System.IO
Imports belnotec

' The typed DataSets of 020_belnotec: the service's configuration tables and the dataset it sends
' to its web clients.
Public Class BelnotecDataSetTests

    <Fact>
    Public Sub SelectFiltersAndSortsTypedRows()
        Dim dataset As New MainServerDataSet
        ' Rows go in out of order, 7, 2, 5, so the sorted select below must reorder them.
        For Each id As Integer In New Integer() {7, 2, 5}
            Dim device As MainServerDataSet.DEVICESRow = dataset.DEVICES.NewDEVICESRow
            device.id = id
            device.name = "camera " & id
            ' Only device 5 gets tourid 1, the one row the filter below must find.
            device.tourid = If(id = 5, 1, 0)
            dataset.DEVICES.AddDEVICESRow(device)
        Next

        ' Through the AutoDataTable base, Select takes a filter and a sort; an empty filter keeps
        ' every row and sort "id" returns them as 2, 5, 7.
        Dim sorted As MainServerDataSet.DEVICESRow() = CType(dataset.DEVICES, AutoDataTable(Of MainServerDataSet.DEVICESRow)).Select("", "id")
        Assert.Equal(New Integer() {2, 5, 7}, Array.ConvertAll(sorted, Function(r) r.id))
        Dim touring As MainServerDataSet.DEVICESRow() = dataset.DEVICES.Select("tourid=1")
        Assert.Equal("camera 5", Assert.Single(touring).name)
        ' A filter that no row meets gives an empty array, not Nothing.
        Assert.Empty(dataset.DEVICES.Select("id>128"))
        ' Unset columns read as DBNull and fail typed, as in any typed DataSet.
        Assert.Throws(Of StrongTypingException)(Function() touring(0).address)
    End Sub

    <Fact>
    Public Sub WebDatasetSurvivesXmlRoundTrip()
        Dim dataset As New WebServerDataSet
        Dim device As WebServerDataSet.DEVICESRow = dataset.DEVICES.NewDEVICESRow
        device.id = 4
        ' The name holds the characters XML must escape, so the round trip checks that they come
        ' back unchanged.
        device.name = "gate <north> & ""east"""
        device.address = "127.0.0.1"
        device.port = 8080
        ' An empty string is a set value, unlike audiomode, which is never assigned and must read
        ' back as null.
        device.permission = ""
        device.ptzpriority = 3
        dataset.DEVICES.AddDEVICESRow(device)
        Dim preset As WebServerDataSet.PRESETSRow = dataset.PRESETS.NewPRESETSRow
        preset.deviceid = 4
        preset.id = 2
        preset.type = 1
        preset.name = "entry"
        dataset.PRESETS.AddPRESETSRow(preset)
        ' This table stands outside the dataset and takes no part in the XML below; only its table
        ' name is checked.
        Dim states As New WebServerDataSet.RECORDSTATEXDataTable
        Dim state As WebServerDataSet.RECORDSTATEXRow = states.NewRECORDSTATEXRow
        state.deviceid = 4
        state.day = 20260101
        state.h23 = "0110"
        states.AddRECORDSTATEXRow(state)
        Assert.Equal("RECORDSTATEX", states.TableName)

        Dim copy As New WebServerDataSet
        ' GetXml writes the rows, and ReadXml reads them back into a fresh dataset.
        copy.ReadXml(New StringReader(dataset.GetXml()))

        Dim copydevice As WebServerDataSet.DEVICESRow = copy.DEVICES(0)
        Assert.Equal(1, copy.DEVICES.Count)
        Assert.Equal("gate <north> & ""east""", copydevice.name)
        Assert.Equal(8080, copydevice.port)
        Assert.Equal("", copydevice.permission)
        Assert.True(copydevice.IsNull("audiomode"))
        Assert.Equal("entry", copy.PRESETS(0).name)
        ' A table that had no rows is still empty after the round trip.
        Assert.Equal(0, copy.SYMBOLICNAMES.Count)
    End Sub
End Class
