Public Class ReaderTests
    <Fact>
    Public Sub Smoke()
        Dim m As New SnapshotMaker("Data Source=127.0.0.1,1;Initial Catalog=Shop")
        Assert.Equal("1.0", m.Version)
        Assert.Equal("Shop", m.Database)
    End Sub
End Class
