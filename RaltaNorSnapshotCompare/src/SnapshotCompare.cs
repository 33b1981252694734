/*
 * Compares two database snapshots object by object and records for each object whether it is
 * identical, different, of another type, or missing on one side. SnapshotComparer takes the
 * snapshots either as object lists or as DataSets read through SnapshotReader, copies every object
 * into a ComparedObject, and pairs left and right objects whose ToString text matches without
 * regard to case. Each pair or lone object becomes a ComparisonResult, which is kept in a list and
 * also appended as a row to a "Comparison" table. Compare runs this pass on the calling thread,
 * while CompareAsync runs it on a background thread and reports progress and completion through an
 * AsyncOperation. Options decides which object types enter the results, and the final list is
 * sorted by type and then by name.
 */
using System;
using System.Collections.Generic;

using RaltaNor.SnapshotProvider;
using System.Data;
using System.Threading;
using System.ComponentModel;

namespace RaltaNor
{
    namespace SnapshotCompare
    {
        /// <summary>
        /// Working copy of a snapshot object used during one comparison pass, so that pairing links
        /// can be stored without touching the caller's snapshot lists.
        /// </summary>
        class ComparedObject : SnapshotObject
        {
            /// <summary>
            /// Link to the matched object on the other side, set in both directions when a pair is
            /// found; null afterwards marks a right-side object that no left object claimed.
            /// </summary>
            ComparedObject mCoupledObject = null;
            Guid mUniqueId;

            /// <summary>
            /// Copies the descriptive fields one by one and keeps the source's UniqueId in a
            /// private field, which the UniqueId override below returns.
            /// </summary>
            public ComparedObject(SnapshotObject value)
            {
                this.Definition = value.Definition;
                this.Name = value.Name;
                this.Owner = value.Owner;
                this.Qualifier = value.Qualifier;
                this.Type = value.Type;
                this.mUniqueId = value.UniqueId;
            }

            public ComparedObject CoupledObject
            {
                get { return mCoupledObject; }
                set { mCoupledObject = value; }
            }

            public override Guid UniqueId
            {
                get { return mUniqueId; }
            }
        }

        [Serializable()]
        public enum ComparisonResultEnum
        {
            Unknown,               // Not yet computed.
            Different,             // Differences were found.
            Identical,             // No differences found.
            LeftIsMissing,         // The respective object is missing in the left snapshot.
            RightIsMissing,        // The respective object is missing in the right snapshot.
            DifferentType,         // The respective object has other type in above snapshots.
        }

        /// <summary>
        /// Outcome for one object name: holds the left and right objects (either may be null) and
        /// the verdict that CompareObjects works out once, in the constructor.
        /// </summary>
        public class ComparisonResult
        {
            SnapshotObject mLeftObject = null;
            string mName;
            ComparisonResultEnum mResult = ComparisonResultEnum.Unknown;
            SnapshotObject mRightObject = null;
            ObjectTypeEnum mType;
            Guid mUniqueId;

            /// <summary>
            /// The verdict is fixed here because there are no setters; a new ComparisonResult is
            /// needed to compare again.
            /// </summary>
            public ComparisonResult(SnapshotObject leftObject, SnapshotObject rightObject)
            {
                mLeftObject = leftObject;
                mRightObject = rightObject;
                // A fresh Guid per result, not the compared object's own id, so every row added by
                // CopyTo gets its own key.
                mUniqueId = Guid.NewGuid();

                CompareObjects();
            }

            /// <summary>
            /// Picks the verdict from which sides are present: both present with equal Type goes to
            /// the object comparer, both present with unequal Type gives DifferentType, left only
            /// gives RightIsMissing, right only gives LeftIsMissing. With both sides null, nothing
            /// is assigned and Result stays Unknown with a null Name.
            /// </summary>
            private void CompareObjects()
            {
                // Name is taken from the left object whenever it exists, so a pair is named by its
                // left side.
                if (LeftObject != null && RightObject != null)
                {
                    //
                    // BOTH snapshots DID contain the respective object
                    //

                    mName = LeftObject.ToString();

                    // Only same-typed objects go to SnapshotObjectComparer; a zero from it counts
                    // as Identical and any other value as Different.
                    if (LeftObject.Type == RightObject.Type)
                    {
                        //
                        // ...and their type were the SAME -> there might be some differencies...
                        //

                        if (SnapshotObjectComparer.Default.Compare(LeftObject, RightObject) == 0)
                        {
                            //
                            // ...and there were NO DIFFERENCIES
                            //

                            mResult = ComparisonResultEnum.Identical;
                            mType = LeftObject.Type;
                        }
                        else
                        {
                            //
                            // ...and there WERE SOME DIFFERENCIES
                            //

                            mResult = ComparisonResultEnum.Different;
                            mType = LeftObject.Type;
                        }
                    }
                    else
                        //
                        // ...but their type were NOT THE SAME
                        //
                        mResult = ComparisonResultEnum.DifferentType;
                }
                else if (LeftObject != null)
                {
                    //
                    // The object was only in the LEFT snapshot.
                    //
                    mName = LeftObject.ToString();
                    // The naming is from the viewpoint of the missing side: an object present only
                    // on the left is reported as missing on the right.
                    mResult = ComparisonResultEnum.RightIsMissing;
                    mType = LeftObject.Type;
                }
                else if (RightObject != null)
                {
                    //                    
                    // The object was only in the RIGHT snapshot.
                    // 
                    mName = RightObject.ToString();
                    mResult = ComparisonResultEnum.LeftIsMissing;
                    mType = RightObject.Type;
                }
            }

            /// <summary>
            /// Column order here must match the value order in CopyTo(DataTable), because rows are
            /// added as a positional object array.
            /// </summary>
            private static DataTable CreateEmptyTable(string name)
            {
                DataTable result = new DataTable(name);

                result.Columns.Add("UniqueId", typeof(Guid));
                result.Columns.Add("Name", typeof(string));
                result.Columns.Add("Type", typeof(ObjectTypeEnum));
                result.Columns.Add("Result", typeof(ComparisonResultEnum));
                result.Columns.Add("LeftObject", typeof(SnapshotObject));
                result.Columns.Add("RightObject", typeof(SnapshotObject));

                return result;
            }

            /// <summary>
            /// Appends this result to the DataSet's "Comparison" table and creates that table on
            /// the first call, so repeated calls on one DataSet build up a single table.
            /// </summary>
            internal void CopyTo(DataSet target)
            {
                if (target == null)
                    throw new ArgumentNullException("target");

                string tableName = "Comparison";

                if (!target.Tables.Contains(tableName))
                    target.Tables.Add(CreateEmptyTable(tableName));

                CopyTo(target.Tables[tableName]);
            }

            /// <summary>
            /// Adds one row; the target table must already have the six columns of CreateEmptyTable
            /// in the same order, or the positional values land in the wrong columns or are
            /// rejected.
            /// </summary>
            internal void CopyTo(DataTable target)
            {
                if (target == null)
                    throw new ArgumentNullException("target");

                object[] row =
                {
                    this.UniqueId,
                    this.Name,
                    this.Type,
                    this.Result,
                    this.LeftObject,
                    this.RightObject
                };

                target.Rows.Add(row);
            }

            public SnapshotObject LeftObject
            {
                get { return mLeftObject; }
            }

            public string Name
            {
                get { return mName; }
            }

            public ComparisonResultEnum Result
            {
                get { return mResult; }
            }

            public SnapshotObject RightObject
            {
                get { return mRightObject; }
            }

            public ObjectTypeEnum Type
            {
                get { return mType; }
            }

            public Guid UniqueId
            {
                get { return mUniqueId; }
            }
        }

        /// <summary>
        /// Sort order for result lists: it groups results by object type and then orders them by
        /// name inside each type.
        /// </summary>
        public class ComparisonResultComparer : IComparer<ComparisonResult>
        {
            /// <summary>
            /// A single shared instance; the constructor is private, so Default is the only way to
            /// get one.
            /// </summary>
            public static readonly ComparisonResultComparer Default = new ComparisonResultComparer();

            private ComparisonResultComparer()
            {
            }

            /// <summary>
            /// Orders by type, then by name; null sorts before any result and two nulls are equal.
            /// </summary>
            public int Compare(ComparisonResult x, ComparisonResult y)
            {
                int result;

                if (x != null && y != null)
                {
                    // The enum values are subtracted as integers, so results are grouped in the
                    // declaration order of ObjectTypeEnum; for example, with Table declared first,
                    // every table sorts ahead of any view.
                    result = (int)x.Type - (int)y.Type;

                    // Names are compared with System.Collections.Comparer.Default, which uses the
                    // current culture and is case-sensitive, unlike the case-insensitive matching
                    // in FindObject.
                    if (result == 0)
                        result = System.Collections.Comparer.Default.Compare(x.Name, y.Name);
                }
                else
                    result = System.Collections.Comparer.Default.Compare(x, y);

                return result;
            }
        }

        /// <summary>
        /// Carries one background run's outcome from the worker thread to ReportComplete on the
        /// caller's context.
        /// </summary>
        class OperationState
        {
            public bool Cancelled = false;
            public Exception Error = null;
            /// <summary>
            /// Created when the OperationState is constructed, so it captures the synchronization
            /// context of the thread that calls CompareAsync; posts through it run there.
            /// </summary>
            public readonly AsyncOperation Operation = null;
            public List<ComparisonResult> Result = null;
            public DataSet Comparison = null;

            public OperationState()
            {
                this.Operation = AsyncOperationManager.CreateOperation(Guid.NewGuid());
            }
        }

        /// <summary>
        /// Holds both snapshots and the type filter, runs the comparison in either mode, and
        /// exposes the last completed run through Result and Comparison.
        /// </summary>
        public class SnapshotComparer
        {
            DataSet mComparison = null;
            List<SnapshotObject> mLeftSnapshot = null;
            SnapshotFlagsEnum mOptions;
            List<ComparisonResult> mResult = null;
            List<SnapshotObject> mRightSnapshot = null;
            /// <summary>
            /// mRunning and mStopping are shared between the caller and the worker thread:
            /// CompareAsync and CancelAsync set them, the worker reads mStopping before each item,
            /// and ReportComplete clears both.
            /// </summary>
            bool mRunning = false;
            bool mStopping = false;

            #region "Properties"

            /// <summary>
            /// (ReadOnly Property) When set to TRUE, the current operation
            /// should be stopped ASAP! When set to FALSE, the operation
            /// can continue...
            /// </summary>
            private bool IsStopping
            {
                get { return mStopping; }
            }

            /// <summary>
            /// Null until a comparison has finished; CompareAsync clears it at the start of a
            /// background run.
            /// </summary>
            public DataSet Comparison
            {
                get { return mComparison; }
            }

            /// <summary>
            /// (ReadOnly Property) Returns TRUE when an Comparison process is running, FALSE otherwise.
            /// </summary>
            public bool IsRunning
            {
                get { return mRunning; }
            }

            public List<SnapshotObject> LeftSnapshot
            {
                get { return mLeftSnapshot; }
            }

            public SnapshotFlagsEnum Options
            {
                get { return mOptions; }
                set
                {
                    // Any bit outside SnapshotFlagsEnum.AllObjects is rejected, so Options only ever
                    // holds known flags.
                    if ((value & ~SnapshotFlagsEnum.AllObjects) != 0)
                        throw new ArgumentException();

                    mOptions = value;
                }
            }

            /// <summary>
            /// Sorted results of the last finished run; after a cancelled run it holds only the
            /// items reached before the stop.
            /// </summary>
            public List<ComparisonResult> Result
            {
                get { return mResult; }
            }

            public List<SnapshotObject> RightSnapshot
            {
                get { return mRightSnapshot; }
            }

            #endregion

            #region "Events / EventArgs"

            public delegate void ComparisonCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

            public delegate void ProgressChangedEventHandler(object sender, ProgressChangedEventArgs e);

            /// <summary>
            /// Both events are raised on the context captured by the AsyncOperation, not on the
            /// worker thread, because they are reached only through posted callbacks.
            /// </summary>
            public event ComparisonCompletedEventHandler ComparisonCompleted = null;
            public event ProgressChangedEventHandler ProgressChanged = null;

            #endregion

            /// <summary>
            /// Without options, tables, views, procedures and functions are all compared.
            /// </summary>
            public SnapshotComparer(DataSet leftSnapshot, DataSet rightSnapshot)
                : this(leftSnapshot, rightSnapshot, SnapshotFlagsEnum.Tables |
                                                    SnapshotFlagsEnum.Views |
                                                    SnapshotFlagsEnum.Procedures |
                                                    SnapshotFlagsEnum.Functions)
            {
            }

            /// <summary>
            /// Both DataSets are turned into object lists right away through SnapshotReader, so
            /// later changes to the DataSets do not affect this comparer.
            /// </summary>
            public SnapshotComparer(DataSet leftSnapshot, DataSet rightSnapshot, SnapshotFlagsEnum options)
            {
                if (leftSnapshot == null)
                    throw new ArgumentNullException("leftSnapshot");

                if (rightSnapshot == null)
                    throw new ArgumentNullException("rightSnapshot");

                SnapshotReader reader = new SnapshotReader(leftSnapshot);

                mLeftSnapshot = reader.Result;

                reader = new SnapshotReader(rightSnapshot);

                mRightSnapshot = reader.Result;

                // Assigned through the property so that the flag check in its setter also applies
                // to constructor input.
                this.Options = options;
            }

            public SnapshotComparer(List<SnapshotObject> leftSnapshot, List<SnapshotObject> rightSnapshot)
                : this(leftSnapshot, rightSnapshot, SnapshotFlagsEnum.Tables |
                                                    SnapshotFlagsEnum.Views |
                                                    SnapshotFlagsEnum.Procedures |
                                                    SnapshotFlagsEnum.Functions)
            {
            }

            /// <summary>
            /// The lists are stored as given, not copied; each pass works on ComparedObject copies
            /// made by ConvertObjects, so the stored lists are not altered.
            /// </summary>
            public SnapshotComparer(List<SnapshotObject> leftSnapshot, List<SnapshotObject> rightSnapshot, SnapshotFlagsEnum options)
            {
                if (leftSnapshot == null)
                    throw new ArgumentNullException("leftSnapshot");

                if (rightSnapshot == null)
                    throw new ArgumentNullException("rightSnapshot");

                mLeftSnapshot = leftSnapshot;
                mRightSnapshot = rightSnapshot;

                this.Options = options;
            }

            /// <summary>
            /// (Background Method) Verify and prepare the data for a comparison process.
            /// </summary>
            private void ComparisonWorker(object param)
            {
                // Runs on the background thread started by CompareAsync. Results are built in the
                // OperationState and are handed to the comparer's fields only by ReportComplete.
                OperationState state = (OperationState)param;
                List<ComparedObject> leftSide = ConvertObjects(this.LeftSnapshot);
                List<ComparedObject> rightSide = ConvertObjects(this.RightSnapshot);
                // Progress is spread over every object on both sides; see ComputeStepValue.
                double stepValue = ComputeStepValue(leftSide, rightSide);
                double totalPercentage = 0;

                try
                {
                    string objectName;
                    ComparedObject item;

                    //
                    // Initialize...
                    //

                    state.Result = new List<ComparisonResult>();
                    // Built here, inside the try, so an error partway through still leaves partial
                    // results for ReportComplete to publish alongside the error.
                    state.Comparison = new DataSet();

                    //
                    // Begin comparing process...
                    //

                    foreach (ComparedObject comparedObject in leftSide)
                    {
                        // Cancellation is checked once per object, so a stop request takes effect
                        // only between items and the current item is finished first.
                        if (this.IsStopping)
                        {
                            //
                            // The user wants to stop the comparing process...
                            //

                            state.Cancelled = true;
                            break;
                        }
                        else
                        {
                            //
                            // There is still time to continue...
                            //

                            if (IsIncluded(comparedObject))
                            {
                                ComparisonResult result;

                                //
                                // Object should be included in the result...
                                //

                                item = FindObject(rightSide, comparedObject.ToString());

                                // A matched pair advances progress twice, once here and once
                                // below, so that the right-side object it consumed, which the
                                // second loop skips, is still counted.
                                if (item != null)
                                {
                                    //
                                    // Increment progress percentage...
                                    //

                                    item.CoupledObject = comparedObject;
                                    // The two-way link lets the second loop skip right-side
                                    // objects that were already paired.
                                    comparedObject.CoupledObject = item;

                                    //
                                    // The comparing process is relative... (2 objects per single step) ;)
                                    //

                                    totalPercentage += stepValue;
                                }

                                // item is null when no match was found, which the result reports
                                // as RightIsMissing.
                                result = new ComparisonResult(comparedObject, item);
                                state.Result.Add(result);

                                // Adds the same result as a row to the shared "Comparison" table.
                                result.CopyTo(state.Comparison);
                            }

                            //
                            // Increment progress percentage...
                            //

                            objectName = comparedObject.Name;

                            // This step is added for every left object, including the ones
                            // excluded by Options, so progress still reaches 100 when most objects
                            // are filtered out.
                            totalPercentage += stepValue;

                            // Math.Round uses banker's rounding, so 12.5 reports 12 and 13.5
                            // reports 14; the object's name travels as the progress UserState.
                            state.Operation.Post(new SendOrPostCallback(ReportProgress), new ProgressChangedEventArgs(
                                                                     Convert.ToInt32(Math.Round(totalPercentage)),
                                                                     objectName));

                            //
                            // Sleep...
                            //

                            System.Threading.Thread.Sleep(0);
                        }
                    }

                    // Second pass: right-side objects never claimed by a left object are reported
                    // as LeftIsMissing. If the first loop was cancelled, this loop sees the stop
                    // flag at once and breaks.
                    foreach (ComparedObject comparedObject in rightSide)
                    {
                        if (this.IsStopping)
                        {
                            //
                            // The user wants to stop the comparing process...
                            //

                            state.Cancelled = true;
                            break;
                        }
                        else
                        {
                            //
                            // There is still time to continue...
                            // Determine wheter the object was compared to a left-sided object...
                            //

                            if (comparedObject.CoupledObject == null)
                            {
                                // Unpaired right objects whose type is filtered out still advance
                                // progress below, matching the first loop.
                                if (IsIncluded(comparedObject))
                                {
                                    ComparisonResult result = new ComparisonResult(null, comparedObject);

                                    state.Result.Add(result);

                                    result.CopyTo(state.Comparison);
                                }

                                //
                                // Increment progress percentage...
                                //

                                objectName = comparedObject.Name;

                                // Worked example: 3 left and 2 right objects with one pair give a
                                // step of 20; the first loop adds 4 steps (80), and the single
                                // unpaired right object adds the last 20, making 100.
                                totalPercentage += stepValue;

                                state.Operation.Post(new SendOrPostCallback(ReportProgress), new ProgressChangedEventArgs(
                                                                         Convert.ToInt32(Math.Round(totalPercentage)),
                                                                         objectName));

                                //
                                // Sleep...
                                //

                                System.Threading.Thread.Sleep(0);
                            }
                        }
                    }

                    //
                    // Sort the result list...
                    //

                    state.Result.Sort(ComparisonResultComparer.Default);
                }
                catch (Exception ex)
                {
                    // The error is not rethrown here; it reaches the caller only as the Error of
                    // the ComparisonCompleted event args.
                    state.Error = ex;
                }

                //
                // Announce a completed process...
                //

                state.Operation.PostOperationCompleted(new SendOrPostCallback(ReportComplete), state);
            }

            /// <summary>
            /// Gives the percentage that each object adds; for example, 3 + 5 objects give 12.5 per
            /// object, and an empty pair of lists gives 0 so there is no division by zero.
            /// </summary>
            private static double ComputeStepValue(List<ComparedObject> left, List<ComparedObject> right)
            {
                int divisor = left.Count + right.Count;

                if (divisor > 0)
                    return 100.0 / divisor;
                else
                    return 0;
            }

            /// <summary>
            /// Each object is cloned before wrapping, so ComparedObject reads its fields from a
            /// copy and not from the caller's instance.
            /// </summary>
            private static List<ComparedObject> ConvertObjects(List<SnapshotObject> value)
            {
                List<ComparedObject> result = new List<ComparedObject>();

                foreach (SnapshotObject item in value)
                    result.Add(new ComparedObject((SnapshotObject)item.Clone()));

                return result;
            }

            /// <summary>
            /// Linear search that returns the first object whose ToString text equals the name
            /// without regard to case; when names repeat, later ones are never returned, and a
            /// left-side duplicate relinks the same right object.
            /// </summary>
            private static ComparedObject FindObject(List<ComparedObject> source, string objectName)
            {
                if (source == null)
                    throw new ArgumentNullException("source");

                foreach (ComparedObject item in source)
                    if (string.Compare(item.ToString(), objectName, true) == 0)
                        return item;

                return null;
            }

            /// <summary>
            /// Types with no matching case leave requiredOption at 0, so any such object is always
            /// excluded whatever Options holds.
            /// </summary>
            private bool IsIncluded(ComparedObject item)
            {
                SnapshotFlagsEnum requiredOption = 0;

                switch (item.Type)
                {
                    case ObjectTypeEnum.Table:
                        requiredOption = SnapshotFlagsEnum.Tables;
                        break;

                    case ObjectTypeEnum.View:
                        requiredOption = SnapshotFlagsEnum.Views;
                        break;

                    case ObjectTypeEnum.Procedure:
                        requiredOption = SnapshotFlagsEnum.Procedures;
                        break;

                    case ObjectTypeEnum.Function:
                        requiredOption = SnapshotFlagsEnum.Functions;
                        break;
                }

                return ((this.Options & requiredOption) != 0);
            }

            /// <summary>
            /// (Foreground Method) Report a completed operation.
            /// </summary>
            private void ReportComplete(object param)
            {
                // Runs on the captured context through PostOperationCompleted, which also ends the
                // AsyncOperation, so the flags and results below are set before any
                // ComparisonCompleted handler runs.
                OperationState state = (OperationState)param;

                //
                // Cleanup
                //

                mRunning = false;
                // Clearing both flags here makes it possible to call CompareAsync again, including
                // from inside a ComparisonCompleted handler.
                mStopping = false;
                // Results are published even when the run was cancelled or failed, so Result may
                // be partial, or a list that was still being filled when the error happened.
                mResult = state.Result;
                mComparison = state.Comparison;

                //
                // Announce a completed process...
                //

                OnComparisonCompleted(new AsyncCompletedEventArgs(state.Error, state.Cancelled, null));
            }

            /// <summary>
            /// (Foreground Method) Report a progress change.
            /// </summary>
            private void ReportProgress(object param)
            {
                // The argument is the ProgressChangedEventArgs built in the worker and passed
                // through Post unchanged.
                OnProgressChanged((ProgressChangedEventArgs)param);
            }

            /// <summary>
            /// (CoreEvents) Raised when a comparison process completes running.
            /// </summary>
            protected virtual void OnComparisonCompleted(AsyncCompletedEventArgs e)
            {
                // Override to intercept completion; a subclass that does not call the base method
                // stops the event from reaching subscribers.
                if (ComparisonCompleted != null)
                    ComparisonCompleted(this, e);
            }

            /// <summary>
            /// (CoreEvents) Raised whenever your declared and initialized progress changes.
            /// </summary>
            protected virtual void OnProgressChanged(ProgressChangedEventArgs e)
            {
                if (ProgressChanged != null)
                    ProgressChanged(this, e);
            }

            /// <summary>
            /// (CoreMethod) Sends a cancellation request to an asynchronous comparing operation.
            /// </summary>
            public void CancelAsync()
            {
                // Cancelling when no run is active is an error, not a no-op.
                if (!IsRunning)
                    throw new InvalidOperationException();

                // This only requests a stop; the worker sees the flag before its next object, and
                // the run then ends through ReportComplete with Cancelled set.
                mStopping = true;
            }

            /// <summary>
            /// (CoreMethod) Initiates (in foreground) the comparison operation.
            /// </summary>
            public void Compare()
            {
                // Same matching and filtering as ComparisonWorker, without progress reporting or
                // cancellation, blocking until done.
                List<ComparisonResult> result = new List<ComparisonResult>();
                DataSet comparison = new DataSet();
                List<ComparedObject> left_side = ConvertObjects(this.LeftSnapshot);
                List<ComparedObject> right_side = ConvertObjects(this.RightSnapshot);
                ComparisonResult res;
                ComparedObject rs_item;

                //
                // find left "missing"...
                //
                foreach (ComparedObject ls_item in left_side)
                {
                    // Unlike the worker, excluded left objects are skipped without searching the
                    // right side, so their right counterparts stay unpaired and are filtered again
                    // in the second loop.
                    if (IsIncluded(ls_item))
                    {
                        rs_item = FindObject(right_side, ls_item.ToString());

                        if (rs_item != null)
                        {
                            rs_item.CoupledObject = ls_item;
                            ls_item.CoupledObject = rs_item;
                        }

                        res = new ComparisonResult(ls_item, rs_item);
                        result.Add(res);

                        res.CopyTo(comparison);
                    }
                }

                //
                // find right "missing"
                //
                foreach (ComparedObject comparedObject in right_side)
                {
                    // Only unclaimed right objects of included types become LeftIsMissing results.
                    if ((comparedObject.CoupledObject == null) && IsIncluded(comparedObject))
                    {
                        res = new ComparisonResult(null, comparedObject);
                        result.Add(res);

                        res.CopyTo(comparison);
                    }
                }

                //
                // Sort the result list...
                //
                result.Sort(ComparisonResultComparer.Default);

                // The results are published only after sorting, replacing those of any earlier
                // run.
                mResult = result;
                mComparison = comparison;
            }

            /// <summary>
            /// (Asynchronous Method) Initiates (in background) the comparison operation.
            /// </summary>
            /// <remarks>
            /// Upon completion, the ComparisonCompleted event will be raised,
            /// reporting the results back.
            /// </remarks>
            public void CompareAsync()
            {
                // Starts a background pass and returns at once; results arrive through
                // ComparisonCompleted and the Result and Comparison properties.
                ParameterizedThreadStart work;
                Thread thread;

                //
                // Prepare and initialize...
                //
                if (IsRunning)
                    throw new InvalidOperationException();

                // The flags are set on the calling thread before the worker starts, so IsRunning
                // is already true when this method returns.
                mRunning = true;
                mStopping = false;
                mResult = null;
                mComparison = null;

                work = new ParameterizedThreadStart(ComparisonWorker);
                thread = new Thread(work);

                // A background thread does not keep the process alive if the application exits
                // mid-comparison.
                thread.IsBackground = true;

                // The OperationState, and so its AsyncOperation, is created here on the calling
                // thread, which is the context that later receives the progress and completion
                // callbacks.
                thread.Start(new OperationState());
            }
        }
    }
}
