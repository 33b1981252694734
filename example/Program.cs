// Example program: does a caller's part for the three libraries, and no more.
//   snapshot "<connection string>" <file> <owner.name>...   make a snapshot in the background and save it
//   compare <left file> <right file>                        compare two saved snapshots in the background
//   show <file> <owner.name>                                show one object's definition, coloured
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using RaltaNor.ExtendedControls;
using RaltaNor.SnapshotCompare;
using RaltaNor.SnapshotProvider;

static class Program
{
    const string Usage = "usage: snapshot \"<connection string>\" <file> <owner.name>... | compare <left file> <right file> | show <file> <owner.name>";

    // Runs the progress and completion reports on the main thread, in the order they were posted.
    class QueueContext : SynchronizationContext
    {
        public readonly BlockingCollection<Action> Queue = new BlockingCollection<Action>();

        public override void Post(SendOrPostCallback d, object state)
        {
            Queue.Add(() => d(state));
        }
    }

    [STAThread]
    static int Main(string[] args)
    {
        string command = args.Length > 0 ? args[0] : "";
        if (!(command == "snapshot" && args.Length >= 4 || command == "compare" && args.Length == 3 || command == "show" && args.Length == 3))
        {
            Console.Error.WriteLine(Usage);
            return 2;
        }
        try
        {
            if (command == "snapshot")
                return Snapshot(args[1], args[2], args.Skip(3));
            if (command == "compare")
                return Compare(args[1], args[2]);
            return Show(args[1], args[2]);
        }
        catch (Exception ex)
        {
            Console.Error.WriteLine("error: " + ex.Message.Split(new[] { Environment.NewLine }, StringSplitOptions.None)[0]);
            return 1;
        }
    }

    // Pumps the posted reports until the completion report has run; throws its error.
    static void Run(Action<Action<AsyncCompletedEventArgs>> start)
    {
        QueueContext context = new QueueContext();
        SynchronizationContext.SetSynchronizationContext(context);
        AsyncCompletedEventArgs outcome = null;
        start(e => outcome = e);
        while (outcome == null)
            context.Queue.Take()();
        if (outcome.Error != null)
            throw outcome.Error;
    }

    static int Snapshot(string connectionString, string file, IEnumerable<string> names)
    {
        List<SnapshotObject> objects = new List<SnapshotObject>();
        foreach (string name in names)
        {
            string[] parts = name.Split(new[] { '.' }, 2);
            if (parts.Length < 2)
                throw new ArgumentException("an object name is owner.name: " + name);
            objects.Add(new SnapshotObject(parts[1], parts[0], null));
        }

        SnapshotMaker maker = new SnapshotMaker(connectionString);
        maker.ProgressChanged += (sender, e) => Console.WriteLine("{0,3}% {1}", e.ProgressPercentage, e.UserState);
        Run(done =>
        {
            maker.CreationCompleted += (sender, e) => done(e);
            maker.CreateAsync(objects);
        });

        foreach (SnapshotObject item in maker.Result)
            Console.WriteLine("{0} {1}", item.Type, item);
        maker.Save(file);
        Console.WriteLine("saved " + file);
        return 0;
    }

    static int Compare(string leftFile, string rightFile)
    {
        SnapshotComparer comparer = new SnapshotComparer(new SnapshotReader(leftFile).Snapshot, new SnapshotReader(rightFile).Snapshot);
        comparer.ProgressChanged += (sender, e) => Console.WriteLine("{0,3}% {1}", e.ProgressPercentage, e.UserState);
        Run(done =>
        {
            comparer.ComparisonCompleted += (sender, e) => done(e);
            comparer.CompareAsync();
        });

        foreach (ComparisonResult result in comparer.Result)
            Console.WriteLine("{0} {1} {2}", result.Result, result.Type, result.Name);
        return 0;
    }

    static int Show(string file, string name)
    {
        SnapshotObject item = new SnapshotReader(file).Result.FirstOrDefault(o => string.Equals(o.Owner + "." + o.Name, name, StringComparison.OrdinalIgnoreCase));
        if (item == null)
            throw new ArgumentException("the snapshot has no object " + name);

        Form form = new Form { Text = item.ToString(), Width = 800, Height = 500 };
        ExtendedRichTextBox box = new ExtendedRichTextBox { Dock = DockStyle.Fill, Text = item.Definition, Font = new System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 10) };
        form.Controls.Add(box);
        // Colours set before the box has its window would be lost when Mono creates it.
        form.Shown += (sender, e) => new SqlHighlighter().Highlight(box);
        Application.Run(form);
        return 0;
    }
}
