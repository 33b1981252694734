' Builds a snapshot of SQL Server tables, views, procedures and functions. For each requested
' object, a short-lived CreationHelper runs sp_help and, for non-tables, sp_helptext, then sets
' the object's type and rebuilds its definition as SQL text. SnapshotMaker keeps the objects whose
' type is enabled in Options, copies them into a DataSet that starts with a Metadata table, and
' sorts the list. Create does this on the calling thread; CreateAsync does it on a background
' thread, posts progress per item, and honours CancelAsync between items. Save writes the DataSet
' as gzip-compressed XML.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.ComponentModel
Imports System.Threading
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO.Compression

''' <summary>
''' Creates <see cref="SnapshotObject"></see> instances which represent the definitions of selected database objects.
''' </summary>
''' <remarks><see cref="SnapshotMaker"></see> creates a <see cref="DataSet"></see> with all information needed to reconstruct the definitions. 
''' This dataset contains helping information such as the version and the database name.</remarks>
Public Class SnapshotMaker

    ''' <summary>
    ''' Per-run state passed to the worker thread. Source is the caller's list; Snapshot is filled
    ''' by the worker. Result, Operation, Error and Cancelled come from OperationState and carry the
    ''' outcome to ReportComplete.
    ''' </summary>
    Private Class CreationState
        Inherits OperationState

        Public Snapshot As DataSet
        Public ReadOnly Source As List(Of SnapshotObject)

        Public Sub New(ByVal source As List(Of SnapshotObject))
            Me.Source = source
        End Sub

    End Class ' CreationState

#Region " Creation helper "

    ''' <summary>
    ''' Works on one SnapshotObject against one connection string. It caches the sp_help and
    ''' sp_helptext results so that setting the type and building the definition query the server at
    ''' most once per procedure.
    ''' </summary>
    Private NotInheritable Class CreationHelper
        Implements IDisposable

        ' Private members

        Private mConnectionString As String
        ''' <summary>
        ''' Every sp_help result set, one DataTable each, in the order the server returns them; the
        ''' table-building code picks them by position.
        ''' </summary>
        Private mHelpResult As DataSet
        Private mHelpTextResult As DataTable
        Private mSnapshotObject As SnapshotObject

        ' Class methods

        Private Function GetHelpResult() As DataSet
            ' The result is loaded lazily on first use and kept until Dispose. UpdateObjectType
            ' and GetTableDefinition therefore share a single sp_help round trip.
            If mHelpResult Is Nothing Then
                Using con As New SqlConnection(ConnectionString)
                    Using cmd As New SqlCommand("sp_help")
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Connection = con
                        cmd.Parameters.Add("@objname", SqlDbType.NVarChar)
                        cmd.Parameters(0).Value = Me.SnapshotObject.ToString()
                        Using adapter As New SqlDataAdapter(cmd)
                            Me.mHelpResult = New DataSet()
                            ' SqlDataAdapter.Fill opens and closes the connection itself, so the
                            ' Using blocks only have to release it.
                            adapter.Fill(Me.mHelpResult)
                        End Using ' adapter
                    End Using ' cmd
                End Using ' con
            End If

            Return Me.mHelpResult
        End Function ' GetHelpResult
        Private Function GetHelpTextResult() As DataTable
            ' Same lazy caching as GetHelpResult, but only the first result set of sp_helptext is
            ' kept.
            If Me.mHelpTextResult Is Nothing Then
                Using con As New SqlConnection(ConnectionString)
                    Using cmd As New SqlCommand("sp_helptext")
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Connection = con
                        cmd.Parameters.Add("@objname", SqlDbType.NVarChar)
                        cmd.Parameters(0).Value = Me.SnapshotObject.ToString()
                        Using adapter As New SqlDataAdapter(cmd)
                            Me.mHelpTextResult = New DataTable()
                            adapter.Fill(Me.mHelpTextResult)
                        End Using ' adapter
                    End Using ' cmd
                End Using ' con
            End If

            Return Me.mHelpTextResult
        End Function ' GetHelpTextResult
        ''' <summary>
        ''' Turns one sp_help constraint row into a "CONSTRAINT [name]" clause for ALTER TABLE ...
        ''' ADD. It returns Nothing for a row with a blank name, which the caller skips. It also
        ''' returns Nothing for a DEFAULT or FOREIGN KEY row whose text cannot be parsed.
        ''' </summary>
        Private Shared Function GetConstraintDefinition(ByVal source As DataRow, ByVal sourceIndex As Integer, ByVal tableName As String) As String
            Dim name As String = (CStr(source("constraint_name")) & "").Trim()
            If Not String.IsNullOrEmpty(name) Then
                Dim sb As New StringBuilder()
                sb.AppendFormat("CONSTRAINT [{0}]", name)
                sb.Append(vbNewLine)
                Dim constraintType As String = CStr(source("constraint_type")) & ""
                If constraintType.StartsWith("CHECK ", StringComparison.InvariantCultureIgnoreCase) Then
                    sb.Append("    CHECK ")
                    ' NOT FOR REPLICATION goes between CHECK and the expression, so the clause
                    ' reads "CHECK NOT FOR REPLICATION (expr)".
                    If String.Compare(CStr(source("status_for_replication")), "Not_For_Replication", True) = 0 Then
                        sb.Append("NOT FOR REPLICATION ")
                    End If
                    sb.Append(source("constraint_keys"))
                ElseIf constraintType.StartsWith("DEFAULT ", StringComparison.InvariantCultureIgnoreCase) Then
                    ' The column name is taken from the type text itself. For example, "DEFAULT on
                    ' column Status" with keys "('new')" gives "    DEFAULT ('new') FOR [Status]".
                    Dim match As Match = Regex.Match(constraintType, "^DEFAULT on column (?<column>(.*))$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
                    If Not match.Success Then
                        Return Nothing
                    End If
                    sb.Append("    DEFAULT ")
                    sb.Append(source("constraint_keys"))
                    sb.AppendFormat(" FOR [{0}]", match.Groups("column").Value)
                ElseIf constraintType.StartsWith("FOREIGN KEY", StringComparison.InvariantCultureIgnoreCase) Then
                    ' The referenced table and columns are not on this row but on the row directly
                    ' after it, so the table is indexed by position rather than by name.
                    Dim reference As String = GetReferencedKeys(source.Table.Rows(sourceIndex + 1))
                    If String.IsNullOrEmpty(reference) Then
                        Return Nothing
                    End If
                    sb.Append("    FOREIGN KEY ")
                    ' Commas with any surrounding spaces become bracket separators. For example,
                    ' keys "OrderId, LineNo" become "([OrderId], [LineNo])".
                    sb.AppendFormat("([{0}])", Regex.Replace(CStr(source("constraint_keys")), "\s*,\s*", "], ["))
                    sb.Append(" REFERENCES ")
                    sb.Append(reference)
                    ' The cascade columns are tested before they are read, so result sets that
                    ' lack them only lose the ON DELETE or ON UPDATE clause.
                    If source.Table.Columns.Contains("delete_action") AndAlso String.Compare(CStr(source("delete_action")), "Cascade", True) = 0 Then
                        sb.Append(" ON DELETE CASCADE")
                    End If
                    If source.Table.Columns.Contains("update_action") AndAlso String.Compare(CStr(source("update_action")), "Cascade", True) = 0 Then
                        sb.Append(" ON UPDATE CASCADE")
                    End If
                    If String.Compare(CStr(source("status_for_replication")), "Not_For_Replication", True) = 0 Then
                        sb.Append(" NOT FOR REPLICATION")
                    End If
                ElseIf constraintType.StartsWith("PRIMARY KEY", StringComparison.InvariantCultureIgnoreCase) Then
                    sb.Append("    PRIMARY KEY ")
                    ' Clustering is read from the type text. For example, "PRIMARY KEY
                    ' (clustered)" yields CLUSTERED, and any other text yields NONCLUSTERED.
                    If constraintType.IndexOf(" (clustered)", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        sb.Append("CLUSTERED ")
                    Else
                        sb.Append("NONCLUSTERED ")
                    End If
                    sb.AppendFormat("([{0}])", Regex.Replace(CStr(source("constraint_keys")), "\s*,\s*", "], ["))
                ElseIf constraintType.StartsWith("UNIQUE", StringComparison.InvariantCultureIgnoreCase) Then
                    sb.Append("    UNIQUE ")
                    If constraintType.IndexOf(" (clustered)", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        sb.Append("CLUSTERED ")
                    Else
                        sb.Append("NONCLUSTERED ")
                    End If
                    sb.AppendFormat("([{0}])", Regex.Replace(CStr(source("constraint_keys")), "\s*,\s*", "], ["))
                End If
                Return sb.ToString()
            End If

            Return Nothing
        End Function ' GetConstraintDefinition
        ''' <summary>
        ''' Finds the first result set that has a constraint_name column and joins the non-empty
        ''' clauses from its rows. Each clause is preceded by two line breaks and separated from the
        ''' previous one by a comma. An empty string means there are no constraints, so the caller
        ''' omits the ALTER TABLE.
        ''' </summary>
        Private Shared Function GetConstraintDefinitions(ByVal source As DataSet, ByVal tableName As String) As String
            Dim sb As New StringBuilder()
            Dim ci As Integer = -1
            For i As Integer = 0 To source.Tables.Count - 1
                If source.Tables(i).Columns.Contains("constraint_name") Then
                    ci = i
                    Exit For
                End If
            Next

            If ci >= 0 Then
                For i As Integer = 0 To source.Tables(ci).Rows.Count - 1
                    ' The row index is passed along so that FOREIGN KEY rows can reach the
                    ' following REFERENCES row.
                    Dim constraintDef As String = GetConstraintDefinition(source.Tables(ci).Rows(i), i, tableName)
                    If Not String.IsNullOrEmpty(constraintDef) Then
                        If sb.Length > 0 Then
                            sb.Append(",")
                        End If
                        sb.Append(vbNewLine)
                        sb.Append(vbNewLine)
                        sb.Append(constraintDef)
                    End If
                Next
            End If

            Return sb.ToString()
        End Function ' GetConstraintDefinitions
        ''' <summary>
        ''' Parses a "REFERENCES db.owner.table (cols)" text into bracketed form. For example,
        ''' "REFERENCES Shop.dbo.Orders (OrderId, LineNo)" gives owner dbo and table Orders. It
        ''' gives the captures "OrderId" and " LineNo", which are trimmed and produce
        ''' "[dbo].[Orders] ([OrderId], [LineNo])". Text that does not match returns Nothing.
        ''' </summary>
        Private Shared Function GetReferencedKeys(ByVal source As DataRow) As String
            Dim keys As String = CStr(source("constraint_keys")) & ""
            Dim match As Match = Regex.Match(keys, "^REFERENCES\s.+\.(?<owner>(.+))\.(?<table>(.+))\s\(((?<columns>[^,]+),?)+\)$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            If match.Success Then
                Dim sb As New StringBuilder()
                sb.AppendFormat("[{0}].[{1}]", match.Groups("owner").Value, match.Groups("table").Value)
                sb.Append(" (")
                ' Each pass of the repeated group adds one capture, so Captures holds every
                ' column, not only the last.
                For i As Integer = 0 To match.Groups("columns").Captures.Count - 1
                    Dim col As String = match.Groups("columns").Captures(i).Value.Trim()
                    If i > 0 Then
                        sb.Append(", ")
                    End If
                    sb.AppendFormat("[{0}]", col)
                Next
                sb.Append(")")
                Return sb.ToString()
            End If
            Return Nothing
        End Function ' GetReferencedKeys
        ''' <summary>
        ''' Matches the keyword only as a whole word, bounded by the start, the end, a comma or
        ''' whitespace. So "clustered" is not found inside "nonclustered, unique", because "non" is
        ''' neither a comma nor a space.
        ''' </summary>
        Private Shared Function IndexContainsKeyword(ByVal text As String, ByVal keyword As String) As Boolean
            Dim pattern As String = "^(.*(,|\s))?" & keyword & "((,|\s).*)?$"
            Return Regex.IsMatch(text, pattern, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        End Function ' IndexContainsKeyword
        ''' <summary>
        ''' Builds a CREATE INDEX statement from one sp_help index row. For example, description
        ''' "nonclustered, unique located on PRIMARY" with keys "OrderDate(-), CustomerId" gives
        ''' "CREATE UNIQUE NONCLUSTERED INDEX [name] ON table ([OrderDate] DESC, [CustomerId]) ON
        ''' [PRIMARY]".
        ''' </summary>
        Private Shared Function GetIndexDefinition(ByVal source As DataRow, ByVal tableName As String) As String
            Dim desc As String = CStr(source("index_description")) & ""

            ' Primary key is already specified as constraint
            If Not IndexContainsKeyword(desc, "primary key") Then
                Dim sb As New StringBuilder()
                sb.Append("CREATE")
                If IndexContainsKeyword(desc, "unique") Then
                    sb.Append(" UNIQUE")
                End If
                If IndexContainsKeyword(desc, "clustered") Then
                    sb.Append(" CLUSTERED")
                End If
                If IndexContainsKeyword(desc, "nonclustered") Then
                    sb.Append(" NONCLUSTERED")
                End If
                sb.AppendFormat(" INDEX [{0}]", source("index_name"))
                sb.Append(vbNewLine)
                sb.Append("    ON ")
                sb.Append(tableName)

                Dim keys As String = CStr(source("index_keys")) & ""
                Dim parts As String() = keys.Split(","c)
                sb.Append(" (")
                For i As Integer = 0 To parts.Length - 1
                    Dim key As String = parts(i).Trim()
                    If i > 0 Then
                        sb.Append(", ")
                    End If
                    ' A "(-)" suffix on a key marks descending order. It is stripped from the name
                    ' and expressed as DESC.
                    If key.IndexOf("(-)", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        key = key.Replace("(-)", "")
                        sb.AppendFormat("[{0}] DESC", key)
                    Else
                        sb.AppendFormat("[{0}]", key)
                    End If
                Next
                sb.Append(")")

                ' Fg should be last
                Dim fg As String = GetIndexFilegroup(source)
                If Not String.IsNullOrEmpty(fg) Then
                    sb.AppendFormat(" ON [{0}]", fg)
                End If
                Return sb.ToString()
            End If

            Return Nothing
        End Function ' GetIndexDefinition
        ''' <summary>
        ''' Uses the first result set that has an index_name column. Each generated statement is
        ''' preceded by two line breaks, and rows that yield Nothing, such as primary keys, are left
        ''' out.
        ''' </summary>
        Private Shared Function GetIndexDefinitions(ByVal source As DataSet, ByVal tableName As String) As String
            Dim sb As New StringBuilder()
            Dim ti As Integer = -1
            For i As Integer = 0 To source.Tables.Count - 1
                If source.Tables(i).Columns.Contains("index_name") Then
                    ti = i
                    Exit For
                End If
            Next
            If ti >= 0 Then
                For Each row As DataRow In source.Tables(ti).Rows
                    Dim idxDefinition As String = GetIndexDefinition(row, tableName)
                    If Not String.IsNullOrEmpty(idxDefinition) Then
                        sb.Append(vbNewLine)
                        sb.Append(vbNewLine)
                        sb.Append(idxDefinition)
                    End If
                Next
            End If

            Return sb.ToString()
        End Function ' GetIndexDefinitions
        Private Shared Function GetIndexFilegroup(ByVal source As DataRow) As String
            Dim desc As String = CStr(source("index_description")) & ""
            ' Takes the text after "located on" up to the next comma or the end. For example,
            ' "clustered, located on PRIMARY" gives "PRIMARY". Descriptions without that phrase
            ' return Nothing, and no ON clause is written.
            Dim match As Match = Regex.Match(desc, "^(.*(,|\s))?located on (?<filegroup>([^,]+))((,|\s).*)?$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            If match.Success Then
                Return match.Groups("filegroup").Value.Trim()
            End If

            Return Nothing
        End Function ' GetIndexFilegroup
        ''' <summary>
        ''' Renders one column line, for example "    [Id] [int] NOT NULL IDENTITY (1, 1)". The
        ''' identity and ROWGUIDCOL lookups reach the sibling result sets 2 and 3 through the row's
        ''' own DataSet, so the row must come from the full sp_help result.
        ''' </summary>
        Private Shared Function GetColumnDefinition(ByVal source As DataRow) As String
            Dim name As String = CStr(source("Column_name"))
            Dim nullable As String = CStr(source("Nullable")) & ""
            Dim sb As New StringBuilder()
            sb.AppendFormat("    [{0}] [{1}]", name, source("Type"))
            sb.Append(GetColumnLength(source))
            ' Only "yes" and "no" are recognised, in any case. Any other value leaves out the
            ' nullability clause.
            Select Case nullable.ToLower()
                Case "no"
                    sb.Append(" NOT NULL")
                Case "yes"
                    sb.Append(" NULL")
            End Select
            ' A column with an identity entry never also gets ROWGUIDCOL, because the second
            ' lookup runs only when the first returns an empty string.
            Dim identity As String = GetColumnIdentity(name, source.Table.DataSet.Tables(2))
            If String.IsNullOrEmpty(identity) Then
                identity = GetColumnUniqueIdentity(name, source.Table.DataSet.Tables(3))
            End If
            sb.Append(identity)
            Return sb.ToString()
        End Function ' GetColumnDefinition
        ''' <summary>
        ''' Compares names without regard to case and stops at the first match. For example, a row
        ''' with Identity "Id", Seed 1 and Increment 1 gives " IDENTITY (1, 1)". No match gives an
        ''' empty string.
        ''' </summary>
        Private Shared Function GetColumnIdentity(ByVal columnName As String, ByVal source As DataTable) As String
            If source Is Nothing Then
                Throw New ArgumentNullException("source")
            End If
            Dim sb As New StringBuilder()
            For Each row As DataRow In source.Rows
                If String.Compare(columnName, CStr(row("Identity")), True) = 0 Then
                    sb.AppendFormat(" IDENTITY ({0}, {1})", row("Seed"), row("Increment"))
                    Exit For
                End If
            Next
            Return sb.ToString()
        End Function ' GetColumnIdentity
        Private Shared Function GetColumnLength(ByVal source As DataRow) As String
            Dim dbType As String = CStr(source("Type")) & ""
            Dim sb As New StringBuilder()
            Select Case dbType.ToLower()
                Case "decimal", "numeric"
                    ' Precision and scale become a pair. For example, Prec 18 and Scale 2 give
                    ' " (18, 2)". Types not listed, real among them, get no length at all.
                    sb.AppendFormat(" ({0}, {1})", source("Prec"), source("Scale"))
                ' float gets only its precision. For example, Prec 53 gives " (53)".
                Case "float"
                    sb.AppendFormat(" ({0})", source("Prec"))
                Case "char", "varchar", "nchar", "nvarchar", "binary", "varbinary"
                    ' Length counts bytes, two to a Unicode character, and -1 stands for max.
                    ' For example, nvarchar Length 100 gives " (50)".
                    Dim length As Integer = CInt(source("Length"))
                    If length = -1 Then
                        sb.Append(" (max)")
                    Else
                        sb.AppendFormat(" ({0})", If(dbType.ToLower().StartsWith("n"), length \ 2, length))
                    End If
            End Select
            Return sb.ToString()
        End Function ' GetColumnLength
        ''' <summary>
        ''' A case-insensitive match on the RowGuidCol value marks the column. No match returns an
        ''' empty string, so the caller can append the result unconditionally.
        ''' </summary>
        Private Shared Function GetColumnUniqueIdentity(ByVal columnName As String, ByVal source As DataTable) As String
            If source Is Nothing Then
                Throw New ArgumentNullException("source")
            End If
            For Each row As DataRow In source.Rows
                If String.Compare(columnName, CStr(row("RowGuidCol")), True) = 0 Then
                    Return " ROWGUIDCOL"
                End If
            Next
            Return ""
        End Function ' GetColumnUniqueIdentity
        ''' <summary>
        ''' Only the first row is used. An empty table gives an empty string, so CREATE TABLE then
        ''' ends without an ON clause.
        ''' </summary>
        Private Shared Function GetTableFilegroup(ByVal source As DataTable) As String
            If source Is Nothing Then
                Throw New ArgumentNullException("source")
            End If
            Dim sb As New StringBuilder()
            If source.Rows.Count > 0 Then
                sb.AppendFormat(" ON [{0}]", source.Rows(0)("Data_located_on_filegroup"))
            End If
            Return sb.ToString()
        End Function ' GetTableFilegroup
        ''' <summary>
        ''' Concatenates the Text column of every sp_helptext row with no separator, so any line
        ''' breaks come from the row values themselves. Only the outer whitespace of the whole text
        ''' is trimmed.
        ''' </summary>
        Private Function GetObjectDefinition() As String
            Dim sb As New StringBuilder()
            Dim dt As DataTable = Me.GetHelpTextResult()
            For Each row As DataRow In dt.Rows
                sb.Append(row("Text"))
            Next
            Return sb.ToString().Trim()
        End Function ' GetObjectDefinition
        ''' <summary>
        ''' Assembles three parts in order: CREATE TABLE with columns from result set 1 and the
        ''' filegroup from result set 4, then one ALTER TABLE ... ADD for all constraints, then a
        ''' CREATE INDEX statement for each index.
        ''' </summary>
        Private Function GetTableDefinition() As String
            Dim sb As New StringBuilder()
            Dim ds As DataSet = GetHelpResult()

            sb.Append("CREATE TABLE ")
            sb.Append(Me.SnapshotObject.ToString())
            sb.Append(vbNewLine)
            sb.Append("(")

            For i As Integer = 0 To ds.Tables(1).Rows.Count - 1
                If i > 0 Then
                    sb.Append(",")
                End If
                sb.Append(vbNewLine)
                sb.Append(GetColumnDefinition(ds.Tables(1).Rows(i)))
            Next
            sb.Append(vbNewLine)
            sb.Append(")")

            sb.Append(GetTableFilegroup(ds.Tables(4)))

            Dim constraints As String = GetConstraintDefinitions(ds, Me.SnapshotObject.ToString())
            If Not String.IsNullOrEmpty(constraints) Then
                sb.Append(vbNewLine)
                sb.Append(vbNewLine)
                sb.AppendFormat("ALTER TABLE {0} ADD", Me.SnapshotObject.ToString())
                sb.Append(constraints)
            End If

            sb.Append(GetIndexDefinitions(ds, Me.SnapshotObject.ToString()))

            Return sb.ToString()
        End Function ' GetTableDefinition
        Private Sub UpdateDefinition()
            ' Types outside these four leave Definition unchanged. The type must already be set,
            ' which is why UpdateObject calls UpdateObjectType first.
            Select Case Me.SnapshotObject.Type
                Case ObjectTypeEnum.View, ObjectTypeEnum.Procedure, ObjectTypeEnum.Function
                    Me.SnapshotObject.Definition = GetObjectDefinition()
                Case ObjectTypeEnum.Table
                    Me.SnapshotObject.Definition = GetTableDefinition()
            End Select
        End Sub ' UpdateDefinition
        Private Sub UpdateObjectType()
            ' The Type column of the first sp_help result set classifies the object. For example,
            ' "inline function", "scalar function" and "table function" all map to Function. An
            ' unrecognised value or an empty table leaves the object's existing Type unchanged.
            Dim dt As DataTable = GetHelpResult().Tables(0)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim tp As String = CStr(dt.Rows(0)("Type")) & ""
                Select Case tp.ToLower()
                    Case "inline function", "scalar function", "table function"
                        Me.SnapshotObject.Type = ObjectTypeEnum.Function
                    Case "stored procedure"
                        Me.SnapshotObject.Type = ObjectTypeEnum.Procedure
                    Case "user table"
                        Me.SnapshotObject.Type = ObjectTypeEnum.Table
                    Case "view"
                        Me.SnapshotObject.Type = ObjectTypeEnum.View
                End Select
            End If
        End Sub ' UpdateObjectType

        ' Public properties

        Public ReadOnly Property ConnectionString() As String
            Get
                Return Me.mConnectionString
            End Get
        End Property ' ConnectionString
        Public ReadOnly Property SnapshotObject() As SnapshotObject
            Get
                Return Me.mSnapshotObject
            End Get
        End Property ' SnapshotObject

        ' Public constructor

        Public Sub New(ByVal connectionString As String, ByVal snapshotObject As SnapshotObject)
            ' Only Nothing is rejected here. An empty or invalid connection string fails later,
            ' when the first query runs.
            If connectionString Is Nothing Then
                Throw New ArgumentNullException("connectionString")
            End If
            If snapshotObject Is Nothing Then
                Throw New ArgumentNullException("snapshotObject")
            End If
            Me.mConnectionString = connectionString
            Me.mSnapshotObject = snapshotObject
        End Sub ' New

        ' Public methods

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Releases the cached results and clears the fields. Any later call to the Get methods
            ' would query the server again.
            If Me.mHelpResult IsNot Nothing Then
                Me.mHelpResult.Dispose()
                Me.mHelpResult = Nothing
            End If
            If Me.mHelpTextResult IsNot Nothing Then
                Me.mHelpTextResult.Dispose()
                Me.mHelpTextResult = Nothing
            End If
            GC.SuppressFinalize(Me)
        End Sub ' Dispose
        ''' <summary>
        ''' One call does all of the helper's work. The object returned by SnapshotObject then
        ''' carries the detected type and the rebuilt definition.
        ''' </summary>
        Public Sub UpdateObject()
            Me.UpdateObjectType()
            Me.UpdateDefinition()
        End Sub ' UpdateObject

    End Class ' CreationHelper

#End Region

    ' Public events

    Public Event CreationCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
    Public Event ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)

    ' Private members

    Private mConnectionString As String
    Private mDatabase As String
    Private mOptions As SnapshotFlagsEnum
    ''' <summary>
    ''' Result and snapshot of the last completed run. They are replaced only when a run finishes,
    ''' so they are Nothing while CreateAsync is running.
    ''' </summary>
    Private mResult As List(Of SnapshotObject)
    Private mRunning As Boolean
    Private mServer As String
    Private mSnapshot As DataSet
    ''' <summary>
    ''' Set by CancelAsync on the caller's thread and read by the worker before each item. It is
    ''' cleared again by CreateAsync and ReportComplete.
    ''' </summary>
    Private mStopping As Boolean

    ' Private properties

    Private ReadOnly Property IsStopping() As Boolean
        Get
            Return Me.mStopping
        End Get
    End Property ' IsStopping

    ' Class methods

    Private Shared Function ComputeStepValue(ByVal source As List(Of SnapshotObject)) As Double
        ' Progress is spread evenly over the source items. For example, 3 items give a step of
        ' 33.33, and the CInt values reported after each item are 33, 67 and 100. An empty list
        ' gives a step of 0.
        Dim count As Integer = source.Count
        If count > 0 Then
            Return 100 / count
        End If

        Return 0
    End Function ' ComputeStepValue
    Private Function CreateDataSet() As DataSet
        ' Table 0 is always the Metadata table, with Database, Server and Version rows. CopyTo
        ' then adds each included object's data to this same DataSet.
        Dim snapshot As New DataSet()
        snapshot.Tables.Add("Metadata")
        snapshot.Tables(0).Columns.Add("Name", GetType(String))
        snapshot.Tables(0).Columns.Add("Value", GetType(String))
        snapshot.Tables(0).Rows.Add(New String() {"Database", Me.Database})
        snapshot.Tables(0).Rows.Add(New String() {"Server", Me.Server})
        snapshot.Tables(0).Rows.Add(New String() {"Version", Me.Version})

        Return snapshot
    End Function ' CreateDataSet
    ''' <summary>
    ''' Runs on the background thread started by CreateAsync. Cancellation is checked only between
    ''' items, so the current item always finishes. Any exception is stored in request.Error instead
    ''' of escaping. Completion is posted whether the run succeeded, failed or was cancelled.
    ''' </summary>
    Private Sub CreationWorker(ByVal param As Object)
        Dim progress As Double
        Dim request As CreationState = CType(param, CreationState)
        Dim [step] As Double = ComputeStepValue(request.Source)
        Try
            request.Result = New List(Of SnapshotObject)()
            request.Snapshot = Me.CreateDataSet()

            For Each item As SnapshotObject In request.Source
                If Not Me.IsStopping Then
                    Dim itemName As String
                    ' The helper works on a clone, so the detected type and definition are written
                    ' to that copy, not to the caller's item.
                    Using helper As New CreationHelper(Me.ConnectionString, CType(item.Clone(), SnapshotObject))
                        helper.UpdateObject()
                        If Me.IsIncluded(helper.SnapshotObject) Then
                            request.Result.Add(helper.SnapshotObject)
                            helper.SnapshotObject.CopyTo(request.Snapshot)
                        End If
                    End Using
                    itemName = item.Name
                    ' Progress advances for every processed item, including items excluded by
                    ' Options, so the last item reaches 100.
                    progress += [step]
                    request.Operation.Post(AddressOf ReportProgress, New ProgressChangedEventArgs(CInt(progress), itemName))
                    ' Sleep(0) gives up the rest of the time slice, letting other threads run
                    ' between items.
                    Thread.Sleep(0)
                Else
                    request.Cancelled = True
                    Exit For
                End If
            Next

            ' A cancelled run still sorts and publishes the objects gathered so far.
            request.Result.Sort(SnapshotObjectComparer.Default)
        Catch ex As Exception
            request.Error = ex
        End Try
        request.Operation.PostOperationCompleted(AddressOf ReportComplete, request)
    End Sub ' CreationWorker
    ''' <summary>
    ''' An object type outside the four handled here leaves reqOption at zero. The And test is then
    ''' 0, so the object is excluded.
    ''' </summary>
    Private Function IsIncluded(ByVal item As SnapshotObject) As Boolean
        Dim reqOption As SnapshotFlagsEnum
        Select Case item.Type
            Case ObjectTypeEnum.Function
                reqOption = SnapshotFlagsEnum.Functions
            Case ObjectTypeEnum.Procedure
                reqOption = SnapshotFlagsEnum.Procedures
            Case ObjectTypeEnum.Table
                reqOption = SnapshotFlagsEnum.Tables
            Case ObjectTypeEnum.View
                reqOption = SnapshotFlagsEnum.Views
        End Select

        Return (Me.Options And reqOption) <> 0
    End Function ' IsIncluded
    Private Sub ReportComplete(ByVal param As Object)
        Dim request As CreationState = CType(param, CreationState)
        ' The state flags and results are updated before the event is raised, so handlers already
        ' see IsRunning False and can read Result and Snapshot.
        Me.mRunning = False
        Me.mStopping = False
        Me.mResult = request.Result
        Me.mSnapshot = request.Snapshot
        Me.OnCreationCompleted(New AsyncCompletedEventArgs(request.Error, request.Cancelled, Nothing))
    End Sub ' ReportComplete
    Private Sub ReportProgress(ByVal param As Object)
        Me.OnProgressChanged(CType(param, ProgressChangedEventArgs))
    End Sub ' ReportProgress

    ' Protected methods

    Protected Overridable Sub OnCreationCompleted(ByVal e As AsyncCompletedEventArgs)
        RaiseEvent CreationCompleted(Me, e)
    End Sub ' OnCreationCompleted
    Protected Overridable Sub OnProgressChanged(ByVal e As ProgressChangedEventArgs)
        RaiseEvent ProgressChanged(Me, e)
    End Sub ' OnProgressChanged

    ' Public methods

    ''' <summary>
    ''' Cancels the current asynchronous creation.
    ''' </summary>
    ''' <exception cref="InvalidOperationException">No asynchronous creation is running.</exception>
    ''' <remarks>An exception is raised if no asynchronous creation is running (see IsRunning property).
    ''' The stopping process is guaranteed to be non-blocking. 
    ''' When the cancel operation completes, the <see cref="CreationCompleted"></see> event is raised 
    ''' with the <see cref="AsyncCompletedEventArgs.Cancelled"></see> property set to true.</remarks>
    Public Sub CancelAsync()
        If Not Me.IsRunning Then
            Throw New InvalidOperationException()
        End If
        Me.mStopping = True
    End Sub ' CancelAsync
    ''' <summary>
    ''' Does the same per-item work as CreationWorker, but on the calling thread, with no progress
    ''' or cancellation. The results are stored only after every item succeeds, so an exception
    ''' leaves the previous Result and Snapshot in place.
    ''' </summary>
    Public Sub Create(ByVal source As List(Of SnapshotObject))
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If
        Dim result As New List(Of SnapshotObject)()
        Dim snapshot As DataSet = Me.CreateDataSet()

        For Each item As SnapshotObject In source
            Using helper As New CreationHelper(Me.ConnectionString, CType(item.Clone(), SnapshotObject))
                helper.UpdateObject()
                If Me.IsIncluded(helper.SnapshotObject) Then
                    result.Add(helper.SnapshotObject)
                    helper.SnapshotObject.CopyTo(snapshot)
                End If
            End Using
        Next

        result.Sort(SnapshotObjectComparer.Default)
        Me.mResult = result
        Me.mSnapshot = snapshot
    End Sub ' Create
    ''' <summary>
    ''' mRunning is set on the caller's thread before the thread starts, so a second CreateAsync
    ''' call fails immediately. A background thread does not keep the process alive on its own.
    ''' </summary>
    Public Sub CreateAsync(ByVal source As List(Of SnapshotObject))
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        ElseIf Me.IsRunning Then
            Throw New InvalidOperationException()
        End If
        mRunning = True
        mStopping = False
        mResult = Nothing
        mSnapshot = Nothing
        Dim thread As New Thread(AddressOf CreationWorker)
        thread.IsBackground = True
        thread.Start(New CreationState(source))
    End Sub ' CreateAsync
    ''' <summary>
    ''' Before any creation completes, Snapshot is Nothing, and the shared overload then throws
    ''' ArgumentNullException.
    ''' </summary>
    Public Sub Save(ByVal filePath As String)
        Save(filePath, Me.Snapshot)
    End Sub
    Public Shared Sub Save(ByVal filePath As String, ByVal snapshot As DataSet)
        If filePath Is Nothing Then
            Throw New ArgumentNullException("filePath")
        ElseIf snapshot Is Nothing Then
            Throw New ArgumentNullException("snapshot")
        End If
        ' FileMode.Create replaces an existing file. The XML written by DataSet.WriteXml is
        ' gzip-compressed as it is written.
        Using fs As New FileStream(filePath, FileMode.Create, FileAccess.Write)
            Using gzs As New GZipStream(fs, CompressionMode.Compress)
                snapshot.WriteXml(gzs)
            End Using
        End Using
    End Sub

    ' Public properties

    Public ReadOnly Property ConnectionString() As String
        Get
            Return Me.mConnectionString
        End Get
    End Property ' ConnectionString
    Public ReadOnly Property Database() As String
        Get
            If Me.mDatabase Is Nothing Then
                ' The database and server names are parsed from the connection string once, on
                ' first access. A missing value comes back as an empty string, which is cached as
                ' it is.
                Dim csb As New SqlConnectionStringBuilder(Me.ConnectionString)
                Me.mDatabase = csb.InitialCatalog
            End If
            Return Me.mDatabase
        End Get
    End Property ' Database
    Public ReadOnly Property IsRunning() As Boolean
        Get
            Return mRunning
        End Get
    End Property ' IsRunning
    Public Property Options() As SnapshotFlagsEnum
        Get
            Return Me.mOptions
        End Get
        Set(ByVal value As SnapshotFlagsEnum)
            ' Any bit outside AllObjects is rejected. Both constructors assign through this
            ' setter, so they get the same check.
            If (value And Not SnapshotFlagsEnum.AllObjects) <> 0 Then
                Throw New ArgumentException()
            End If
            Me.mOptions = value
        End Set
    End Property ' Options
    Public ReadOnly Property Result() As List(Of SnapshotObject)
        Get
            Return Me.mResult
        End Get
    End Property ' Result
    Public ReadOnly Property Server() As String
        Get
            If Me.mServer Is Nothing Then
                Dim csb As New SqlConnectionStringBuilder(Me.ConnectionString)
                Me.mServer = csb.DataSource
            End If
            Return Me.mServer
        End Get
    End Property ' Server
    Public ReadOnly Property Snapshot() As DataSet
        Get
            Return Me.mSnapshot
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Dim v As System.Version = My.Application.Info.Version
            Return v.Major & "." & v.Minor
        End Get
    End Property

    ' Public constructors

    Public Sub New(ByVal connectionString As String)
        If connectionString Is Nothing Then
            Throw New ArgumentNullException("connectionString")
        End If
        Me.mConnectionString = connectionString
        ' Without explicit options, every object type is included.
        Me.Options = SnapshotFlagsEnum.AllObjects
    End Sub ' New
    Public Sub New(ByVal connectionString As String, ByVal options As SnapshotFlagsEnum)
        If connectionString Is Nothing Then
            Throw New ArgumentNullException("connectionString")
        End If
        Me.mConnectionString = connectionString
        Me.Options = options
    End Sub ' New

End Class ' SnapshotMaker
