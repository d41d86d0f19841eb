Imports solrenor

Public Class SolrenorTests

    <Fact>
    Public Sub ConverterParsesInvariantTextAndFlagsBadOrOverflowingText()
        Dim ok As Boolean = True
        Assert.Equal(CShort(-12), Converter.ToShort(" -12 ", ok))
        Assert.True(ok)
        Assert.Equal(1.5R, Converter.ToDouble("1.5", ok))
        Assert.True(ok)

        Assert.Equal(CShort(0), Converter.ToShort("70000", ok))
        Assert.False(ok)
        ' once False, the flag stays False and later parses are skipped
        Assert.Equal(0, Converter.ToInteger("5", ok))
        Assert.False(ok)

        ok = True
        Assert.Equal(0, Converter.ToInteger("1,000", ok))
        Assert.False(ok)
        ok = True
        Assert.Equal(0, Converter.ToInteger("", ok))
        Assert.True(ok)
        Assert.Equal("1.5", Converter.ToString(1.5R))
    End Sub

    <Fact>
    Public Sub NaturalComparerSortsNumberRunsByValue()
        Dim names As New List(Of String)({"file10", "file2", "file1", "file02b"})
        names.Sort(New NaturalComparer())
        Assert.Equal(New String() {"file1", "file2", "file02b", "file10"}, names.ToArray())
    End Sub

End Class
