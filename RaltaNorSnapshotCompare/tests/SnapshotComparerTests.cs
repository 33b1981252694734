/*
 * Tests SnapshotComparer against two fixed object lists that overlap in every way the comparer
 * reports: identical, changed definition, changed type, left only and right only. The synchronous
 * tests build the comparer from the lists, and the asynchronous test builds it from DataSets made
 * by ToDataSet. Each test checks its results against the shared Expected order, and the tests also
 * cover the Comparison table, the option filter, the ordering of null results and the progress and
 * completion events.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading;
using RaltaNor.SnapshotCompare;
using RaltaNor.SnapshotProvider;
using Xunit;

public class SnapshotComparerTests
{
    static SnapshotObject Item(ObjectTypeEnum type, string name, string definition)
    {
        return new SnapshotObject(name, "dbo", null) { Type = type, Definition = definition };
    }

    static List<SnapshotObject> Left()
    {
        return new List<SnapshotObject>
        {
            Item(ObjectTypeEnum.Procedure, "GetOrders", "CREATE PROCEDURE a"),
            Item(ObjectTypeEnum.Table, "Order", "CREATE TABLE b"),
            Item(ObjectTypeEnum.Table, "Customer", "CREATE TABLE a"),
            Item(ObjectTypeEnum.View, "Summary", "CREATE VIEW a"),
        };
    }

    static List<SnapshotObject> Right()
    {
        return new List<SnapshotObject>
        {
            Item(ObjectTypeEnum.Table, "Customer", "CREATE TABLE a"),
            Item(ObjectTypeEnum.Table, "Order", "CREATE TABLE c"),
            Item(ObjectTypeEnum.Function, "Summary", "CREATE FUNCTION a"),
            Item(ObjectTypeEnum.Function, "Total", "CREATE FUNCTION b"),
        };
    }

    // Rows laid out as SnapshotMaker writes them.
    static DataSet ToDataSet(List<SnapshotObject> objects)
    {
        DataSet snapshot = new DataSet();
        foreach (SnapshotObject item in objects)
        {
            // Each type gets its own table named in the plural, so Table goes to "Tables" and View
            // to "Views".
            string tableName = item.Type == ObjectTypeEnum.Procedure ? "Procedures" : item.Type + "s";
            DataTable table = snapshot.Tables[tableName];
            // The table is made when its first object arrives, with its five columns in the same
            // order that Rows.Add fills below.
            if (table == null)
            {
                table = snapshot.Tables.Add(tableName);
                foreach (string column in new[] { "UniqueId", "Qualifier", "Owner", "Name", "Definition" })
                    table.Columns.Add(column);
            }
            table.Rows.Add(item.UniqueId, item.Qualifier, item.Owner, item.Name, item.Definition);
        }
        return snapshot;
    }

    /// <summary>
    /// Summary is a View on the left but a Function on the right, and Customer's definitions match.
    /// Order differs ("CREATE TABLE b" against "c"), GetOrders is only on the left and Total only
    /// on the right.
    /// </summary>
    static readonly string[] Expected =
    {
        "DifferentType Unknown [dbo].[Summary]",
        "Identical Table [dbo].[Customer]",
        "Different Table [dbo].[Order]",
        "RightIsMissing Procedure [dbo].[GetOrders]",
        "LeftIsMissing Function [dbo].[Total]",
    };

    static IEnumerable<string> Describe(IEnumerable<ComparisonResult> results)
    {
        return results.Select(r => r.Result + " " + r.Type + " " + r.Name);
    }

    [Fact]
    public void CompareGivesEachResultInOrder()
    {
        SnapshotComparer comparer = new SnapshotComparer(Left(), Right());
        comparer.Compare();

        Assert.Equal(Expected, Describe(comparer.Result));
        DataTable table = comparer.Comparison.Tables["Comparison"];
        Assert.Equal(5, table.Rows.Count);
        // Row 4 is the right-only Total, so its LeftObject cell must hold no SnapshotObject.
        Assert.Equal(ComparisonResultEnum.LeftIsMissing, (ComparisonResultEnum)table.Rows[4]["Result"]);
        Assert.Null(table.Rows[4]["LeftObject"] as SnapshotObject);
        Assert.Equal("Total", ((SnapshotObject)table.Rows[4]["RightObject"]).Name);
    }

    [Fact]
    public void CompareLeavesOutTheKindsThatOptionsExclude()
    {
        SnapshotComparer comparer = new SnapshotComparer(Left(), Right(), SnapshotFlagsEnum.Tables | SnapshotFlagsEnum.Procedures);
        comparer.Compare();

        // With only Tables and Procedures, the Summary view/function and the Total function drop
        // out, leaving Expected entries 1 to 3.
        Assert.Equal(Expected.Skip(1).Take(3), Describe(comparer.Result));
        Assert.Throws<ArgumentException>(() => comparer.Options = (SnapshotFlagsEnum)16);
    }

    [Fact]
    public void ResultComparerPutsNullFirst()
    {
        ComparisonResult result = new ComparisonResult(Item(ObjectTypeEnum.Table, "A", ""), null);
        // A null result equals another null and sorts before any non-null result.
        Assert.Equal(0, ComparisonResultComparer.Default.Compare(null, null));
        Assert.True(ComparisonResultComparer.Default.Compare(null, result) < 0);
        Assert.True(ComparisonResultComparer.Default.Compare(result, null) > 0);
    }

    [Fact]
    public void CompareAsyncReportsProgressThenCompletes()
    {
        SnapshotComparer comparer = new SnapshotComparer(ToDataSet(Left()), ToDataSet(Right()));
        ConcurrentQueue<int> progress = new ConcurrentQueue<int>();
        ManualResetEventSlim completed = new ManualResetEventSlim();
        AsyncCompletedEventArgs outcome = null;
        comparer.ProgressChanged += (sender, e) => progress.Enqueue(e.ProgressPercentage);
        comparer.ComparisonCompleted += (sender, e) => { outcome = e; completed.Set(); };
        // CancelAsync is expected to throw when no comparison has been started.
        Assert.Throws<InvalidOperationException>(() => comparer.CancelAsync());

        comparer.CompareAsync();

        // The completion handler sets this event, and the test allows 30 seconds.
        Assert.True(completed.Wait(30000));
        Assert.Null(outcome.Error);
        Assert.False(outcome.Cancelled);
        Assert.False(comparer.IsRunning);
        Assert.Equal(Expected, Describe(comparer.Result));
        Assert.Equal(5, comparer.Comparison.Tables["Comparison"].Rows.Count);
        // The test waits up to 10 seconds for the fifth progress report instead of assuming that
        // all five arrived before completion, and the last report must reach 100.
        Assert.True(SpinWait.SpinUntil(() => progress.Count == 5, 10000));
        Assert.Equal(100, progress.Max());
    }
}
