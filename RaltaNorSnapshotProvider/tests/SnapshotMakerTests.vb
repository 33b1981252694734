''' <summary>
''' Runs SnapshotMaker against a Server loaded from Catalog.xml and checks the CREATE text it builds
''' for each object. It also checks the order of Result and the tables and metadata rows in
''' Snapshot. Each test gets its own Server: the constructor starts it, Dispose stops it, and
''' ConnectionString points at the port it reports. Further tests cover filtering by
''' SnapshotFlagsEnum, failure on an unknown object, CreateAsync with its events, and a Save and
''' SnapshotReader round trip.
''' </summary>
Public Class SnapshotMakerTests
    Implements IDisposable

    ''' <summary>
    ''' Expected script for Order: the column list, then one ALTER TABLE ... ADD. Its constraints
    ''' appear in name order (CK, DF, FK, PK), separated by blank lines, and every constraint but
    ''' the last ends in a comma. Indexes follow after the constraints.
    ''' </summary>
    Private Const OrderDefinition As String =
        "CREATE TABLE [dbo].[Order]" & vbCrLf & "(" & vbCrLf &
        "    [OrderId] [int] NOT NULL IDENTITY (1, 1)," & vbCrLf &
        "    [Code] [varchar] (20) NULL," & vbCrLf &
        "    [Total] [decimal] (18, 2) NOT NULL" & vbCrLf &
        ") ON [PRIMARY]" & vbCrLf & vbCrLf &
        "ALTER TABLE [dbo].[Order] ADD" & vbCrLf & vbCrLf &
        "CONSTRAINT [CK_Order_Total]" & vbCrLf & "    CHECK ([Total]>=(0))," & vbCrLf & vbCrLf &
        "CONSTRAINT [DF_Order_Total]" & vbCrLf & "    DEFAULT ((0)) FOR [Total]," & vbCrLf & vbCrLf &
        "CONSTRAINT [FK_Order_Customer]" & vbCrLf & "    FOREIGN KEY ([CustomerId]) REFERENCES [dbo].[Customer] ([CustomerId]) ON DELETE CASCADE NOT FOR REPLICATION," & vbCrLf & vbCrLf &
        "CONSTRAINT [PK_Order]" & vbCrLf & "    PRIMARY KEY CLUSTERED ([OrderId])" & vbCrLf & vbCrLf &
        "CREATE NONCLUSTERED INDEX [IX_Order_Code]" & vbCrLf & "    ON [dbo].[Order] ([Code], [Total] DESC) ON [PRIMARY]"

    Private ReadOnly Server As New SqlServerStandIn.Server(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Catalog.xml"), 0)
    Private ReadOnly ConnectionString As String

    Public Sub New()
        Server.Start()
        ' Built after Start from Server.Port rather than the 0 passed to the constructor, so the
        ' address reflects the port actually in use.
        ConnectionString = "Data Source=127.0.0.1," & Server.Port & ";Initial Catalog=Shop;User ID=sa;Password=x"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub

    ''' <summary>
    ''' Every object is owned by dbo and has no qualifier, so ToString gives "[dbo].[Name]".
    ''' </summary>
    Private Shared Function Objects(ByVal ParamArray names As String()) As List(Of SnapshotObject)
        Return names.Select(Function(name) New SnapshotObject(name, "dbo", Nothing)).ToList()
    End Function

    <Fact>
    Public Sub CreateReadsEachDefinitionFromTheServer()
        Dim maker As New SnapshotMaker(ConnectionString)
        maker.Create(Objects("GetOrders", "OrderSummary", "Order"))

        ' The input order was procedure, view, table, but Result comes back grouped as Table,
        ' View, Procedure.
        Assert.Equal({"Table", "View", "Procedure"}, maker.Result.Select(Function(o) o.Type.ToString()))
        Assert.Equal(OrderDefinition, maker.Result(0).Definition)
        Assert.Equal("CREATE VIEW dbo.OrderSummary AS SELECT COUNT(*) AS Orders FROM dbo.[Order]", maker.Result(1).Definition)
        Assert.Equal("CREATE PROCEDURE dbo.GetOrders AS" & vbLf & "SELECT OrderId, Code, Total FROM dbo.[Order]", maker.Result(2).Definition)
        ' Snapshot holds a Metadata table followed by one table per kind, in the reverse of
        ' Result's order.
        Assert.Equal({"Metadata", "Procedures", "Views", "Tables"}, maker.Snapshot.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        ' Metadata rows carry the catalog, the "host,port" data source and "1.0", in that order.
        Assert.Equal({"Shop", "127.0.0.1," & Server.Port, "1.0"}, maker.Snapshot.Tables("Metadata").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Value"))))
    End Sub

    <Fact>
    Public Sub CreateWritesEachKeyColumnAndCharacterLengths()
        Dim maker As New SnapshotMaker(ConnectionString)
        maker.Create(Objects("OrderLine"))
        ' Covers composite keys in FK, PK and UQ, nvarchar and nchar lengths, float (53), real
        ' with no length, and nvarchar (max).
        Assert.Equal(
            "CREATE TABLE [dbo].[OrderLine]" & vbCrLf & "(" & vbCrLf &
            "    [OrderId] [int] NOT NULL," & vbCrLf &
            "    [Name] [nvarchar] (50) NOT NULL," & vbCrLf &
            "    [Code] [nchar] (5) NOT NULL," & vbCrLf &
            "    [Weight] [float] (53) NULL," & vbCrLf &
            "    [Ratio] [real] NULL," & vbCrLf &
            "    [Notes] [nvarchar] (max) NULL" & vbCrLf &
            ") ON [PRIMARY]" & vbCrLf & vbCrLf &
            "ALTER TABLE [dbo].[OrderLine] ADD" & vbCrLf & vbCrLf &
            "CONSTRAINT [FK_OrderLine_Shipment]" & vbCrLf & "    FOREIGN KEY ([OrderId], [Code]) REFERENCES [dbo].[Shipment] ([OrderId], [Code])," & vbCrLf & vbCrLf &
            "CONSTRAINT [PK_OrderLine]" & vbCrLf & "    PRIMARY KEY CLUSTERED ([OrderId], [Name])," & vbCrLf & vbCrLf &
            "CONSTRAINT [UQ_OrderLine_Code]" & vbCrLf & "    UNIQUE NONCLUSTERED ([Code], [Weight])",
            maker.Result(0).Definition)
    End Sub

    <Fact>
    Public Sub CreateKeepsTheKindsThatOptionsIncludeAndFailsOnAMissingObject()
        ' With only Views and Procedures in the flags, the Order table is dropped from Result and
        ' no "Tables" table is added.
        Dim maker As New SnapshotMaker(ConnectionString, SnapshotFlagsEnum.Views Or SnapshotFlagsEnum.Procedures)
        maker.Create(Objects("Order", "OrderSummary", "GetOrders"))
        Assert.Equal({"[dbo].[OrderSummary]", "[dbo].[GetOrders]"}, maker.Result.Select(Function(o) o.ToString()))
        Assert.False(maker.Snapshot.Tables.Contains("Tables"))

        ' An object that does not exist makes Create throw, and Result still holds the 2 objects
        ' from the earlier call.
        Dim ex As SqlClient.SqlException = Assert.Throws(Of SqlClient.SqlException)(Sub() maker.Create(Objects("Missing")))
        Assert.Equal(15009, ex.Number)
        Assert.Equal(2, maker.Result.Count)
    End Sub

    <Fact>
    Public Sub CreateAsyncReportsProgressThenCompletes()
        Dim maker As New SnapshotMaker(ConnectionString)
        Dim progress As New Concurrent.ConcurrentQueue(Of String)
        Dim completed As New Threading.ManualResetEventSlim()
        Dim result As ComponentModel.AsyncCompletedEventArgs = Nothing
        AddHandler maker.ProgressChanged, Sub(sender, e) progress.Enqueue(e.ProgressPercentage & " " & CStr(e.UserState))
        AddHandler maker.CreationCompleted, Sub(sender, e)
                                                result = e
                                                completed.Set()
                                            End Sub
        ' Cancelling when no CreateAsync is running throws.
        Assert.Throws(Of InvalidOperationException)(Sub() maker.CancelAsync())

        maker.CreateAsync(Objects("OrderSummary", "Order"))

        ' The CreationCompleted handler sets the event; waiting up to 30 seconds turns a hang into
        ' a failure.
        Assert.True(completed.Wait(30000))
        Assert.Null(result.Error)
        Assert.False(result.Cancelled)
        Assert.False(maker.IsRunning)
        Assert.Equal({"[dbo].[Order]", "[dbo].[OrderSummary]"}, maker.Result.Select(Function(o) o.ToString()))
        Assert.Equal(1, maker.Snapshot.Tables("Views").Rows.Count)
        ' Progress reports can arrive after completion, so the test waits until both are queued.
        Assert.True(Threading.SpinWait.SpinUntil(Function() progress.Count = 2, 10000))
        ' Sorted as strings ("100" before "50"), because arrival order is not asserted. With two
        ' objects, each report is its count over 2: 1/2 gives 50 and 2/2 gives 100.
        Assert.Equal({"100 Order", "50 OrderSummary"}, progress.OrderBy(Function(p) p))
    End Sub

    <Fact>
    Public Sub SaveWritesWhatAReaderGivesBack()
        Dim maker As New SnapshotMaker(ConnectionString)
        maker.Create(Objects("Order", "GetOrders"))
        ' GetTempFileName creates the file; the Finally deletes it even when an assertion fails.
        Dim path As String = IO.Path.GetTempFileName()
        Try
            maker.Save(path)
            Dim reader As New SnapshotReader(path)
            ' The XML reader turns each CR LF of a definition into LF.
            Assert.Equal(maker.Result.Select(Function(o) o.UniqueId.ToString() & o.ToString() & o.Definition.Replace(vbCrLf, vbLf)),
                         reader.Result.Select(Function(o) o.UniqueId.ToString() & o.ToString() & o.Definition))
            ' The reader returns the same metadata values that Create wrote.
            Assert.Equal({"Shop", "127.0.0.1," & Server.Port, "1.0"}, {reader.Database, reader.Server, reader.Version})
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

End Class
