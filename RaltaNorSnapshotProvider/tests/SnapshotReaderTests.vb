''' <summary>
''' Builds a DataSet in SnapshotMaker's layout, with kinds and names deliberately out of order. It
''' then checks that SnapshotReader gives the same sorted objects, metadata and per-kind tables,
''' whether it reads the DataSet directly or a file written by SnapshotMaker.Save.
''' </summary>
Public Class SnapshotReaderTests

    Private ReadOnly ProcedureId As Guid = Guid.NewGuid()

    ' A snapshot laid out as SnapshotMaker writes it, with its kinds and names out of order.
    Private Function CreateSnapshot() As DataSet
        Dim snapshot As New DataSet()
        Dim metadata As DataTable = snapshot.Tables.Add("Metadata")
        metadata.Columns.Add("Name")
        metadata.Columns.Add("Value")
        metadata.Rows.Add("Database", "Shop")
        metadata.Rows.Add("Server", "127.0.0.1,14330")
        metadata.Rows.Add("Version", "1.0")
        ' The procedure has no definition and keeps ProcedureId, so AssertRead can check that both
        ' the null and the id carry through.
        AddObject(snapshot, "Procedures", ProcedureId, "GetOrders", Nothing)
        AddObject(snapshot, "Tables", Guid.NewGuid(), "Order", "CREATE TABLE [dbo].[Order]")
        AddObject(snapshot, "Views", Guid.NewGuid(), "CustomerOrders", "CREATE VIEW CustomerOrders")
        AddObject(snapshot, "Tables", Guid.NewGuid(), "Customer", "CREATE TABLE [dbo].[Customer]")
        Return snapshot
    End Function

    Private Shared Sub AddObject(ByVal snapshot As DataSet, ByVal tableName As String, ByVal id As Guid, ByVal name As String, ByVal definition As String)
        ' Each kind's table and its five columns are created on first use; later calls only add
        ' rows.
        If Not snapshot.Tables.Contains(tableName) Then
            Dim table As DataTable = snapshot.Tables.Add(tableName)
            table.Columns.Add("UniqueId", GetType(Guid))
            table.Columns.Add("Qualifier")
            table.Columns.Add("Owner")
            table.Columns.Add("Name")
            table.Columns.Add("Definition")
        End If
        ' Qualifier is always left empty here, which AssertRead expects back as null.
        snapshot.Tables(tableName).Rows.Add(id, Nothing, "dbo", name, definition)
    End Sub

    Private Sub AssertRead(ByVal reader As SnapshotReader)
        ' The reader orders objects by kind (tables, views, procedures) and by name within a kind,
        ' so Customer comes before Order.
        Assert.Equal({"Table [dbo].[Customer]", "Table [dbo].[Order]", "View [dbo].[CustomerOrders]", "Procedure [dbo].[GetOrders]"},
                     reader.Result.Select(Function(o) o.Type.ToString() & " " & o.ToString()))
        Assert.Equal("CREATE TABLE [dbo].[Customer]", reader.Result(0).Definition)
        Assert.Equal(ProcedureId, reader.Result(3).UniqueId)
        Assert.Null(reader.Result(3).Definition)
        Assert.Null(reader.Result(3).Qualifier)
        Assert.Equal({"Shop", "127.0.0.1,14330", "1.0"}, {reader.Database, reader.Server, reader.Version})
        Assert.Equal(2, reader.GetTables().Rows.Count)
        Assert.Equal(1, reader.GetViews().Rows.Count)
        Assert.Equal(1, reader.GetStoredProcedures().Rows.Count)
        ' A kind with no table in the snapshot gives Nothing, not an empty table.
        Assert.Null(reader.GetFunctions())
    End Sub

    <Fact>
    Public Sub ReadsADataSet()
        Dim snapshot As DataSet = CreateSnapshot()
        Dim reader As New SnapshotReader(snapshot)
        AssertRead(reader)
        ' The reader hands back the DataSet's own table, not a copy.
        Assert.Same(snapshot.Tables("Tables"), reader.GetTables())
    End Sub

    <Fact>
    Public Sub ReadsASavedFile()
        Dim path As String = IO.Path.GetTempFileName()
        Try
            ' The shared Save overload writes any DataSet, so the hand-built snapshot goes through
            ' the same file path as a real one.
            SnapshotMaker.Save(path, CreateSnapshot())
            AssertRead(New SnapshotReader(path))
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

End Class
