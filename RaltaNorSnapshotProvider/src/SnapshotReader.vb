' Loads a database snapshot, either from a gzip-compressed XML file or from a caller's DataSet,
' and turns it into a sorted list of SnapshotObject items. Each constructor stores the DataSet
' first and then calls CreateSnapshotObjects. That method maps the Functions, Procedures, Tables
' and Views tables to object types and builds one object per row. It then sorts them with
' SnapshotObjectComparer and reads server, database and version from a Metadata table. The Get
' methods hand back those same DataSet tables by name.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml

Public Class SnapshotReader
    ' Internal private members for storing properties
    Private mVersion As String
    ''' <summary>
    ''' Server, database and version stay Nothing unless a Metadata table holds rows with those
    ''' names.
    ''' </summary>
    Private mServer As String
    Private mDatabase As String
    Private mSnapshot As DataSet
    ''' <summary>
    ''' Set by CreateSnapshotObjects on every construction, so it is an empty list rather than
    ''' Nothing when the snapshot has no usable tables.
    ''' </summary>
    Private mResult As List(Of SnapshotObject)

    ' Public properties
    ' Kentico version
    Public ReadOnly Property Version() As String
        Get
            Return mVersion
        End Get
    End Property

    ' SQL Server name
    Public ReadOnly Property Server() As String
        Get
            Return mServer
        End Get
    End Property

    ' SQL database name
    Public ReadOnly Property Database() As String
        Get
            Return mDatabase
        End Get
    End Property

    ' Loaded snapshot structured as DataSet object
    Public ReadOnly Property Snapshot() As DataSet
        Get
            Return mSnapshot
        End Get
    End Property

    ' List of snapshot objects
    Public ReadOnly Property Result() As List(Of SnapshotObject)
        Get
            Return Me.mResult
        End Get
    End Property

    ' Private methods
    Private Sub CreateSnapshotObjects()
        Dim innerList As New List(Of SnapshotObject)
        Dim metadataTable As DataTable
        Dim dataType As ObjectTypeEnum
        Dim skipTable As Boolean
        Dim dataTable As DataTable

        ' Only if the snapshot is loaded
        If (Me.Snapshot IsNot Nothing) AndAlso (Me.Snapshot.Tables.Count > 0) Then

            For Each dataTable In Me.Snapshot.Tables
                skipTable = False

                ' Determine the type of the objects in the table
                Select Case dataTable.TableName
                    Case "Functions"
                        dataType = ObjectTypeEnum.Function
                    Case "Procedures"
                        dataType = ObjectTypeEnum.Procedure
                    Case "Tables"
                        dataType = ObjectTypeEnum.Table
                    Case "Views"
                        dataType = ObjectTypeEnum.View
                    Case Else
                        skipTable = True
                End Select

                If Not skipTable Then
                    ' Create the snapshot objects for every row in the table
                    Dim dataRow As DataRow
                    For Each dataRow In dataTable.Rows
                        ' The row constructor tolerates missing columns and DBNull values; a row
                        ' without UniqueId keeps the new Guid the object was created with.
                        innerList.Add(New SnapshotObject(dataRow, dataType))
                    Next
                End If
            Next

            ' Sorts by numeric type value, then [Owner].[Name], then definition, so tables come
            ' before views, procedures and functions.
            innerList.Sort(SnapshotObjectComparer.Default)

            ' Load the metadata
            metadataTable = Me.Snapshot.Tables("Metadata")
            ' Tables("Metadata") returns Nothing when the DataSet has no such table, so a snapshot
            ' without metadata still loads.
            If Not metadataTable Is Nothing Then
                Dim item As DataRow
                For Each item In metadataTable.Rows
                    ' Keys are lower-cased before matching, so "Server" and "SERVER" both match;
                    ' when a key repeats, the last row wins.
                    Select Case CStr(item("Name")).ToLower
                        Case "database"
                            mDatabase = CStr(item("Value"))
                        Case "server"
                            mServer = CStr(item("Value"))
                        Case "version"
                            mVersion = CStr(item("Value"))
                    End Select
                Next
            End If
        End If

        Me.mResult = innerList

    End Sub


    ' Loads the snapshot.
    Private Sub Load(ByVal filePath As String)

        If filePath Is Nothing Then
            Throw New ArgumentNullException("filePath")
        End If

        ' FileMode.Open requires an existing file, and the content must be gzip-compressed XML or
        ' reading fails.
        Using fs As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read)
            Using gs As GZipStream = New GZipStream(fs, CompressionMode.Decompress)

                ' Read the structure without resolving DTDs or external entities
                Dim settings As New XmlReaderSettings
                settings.ProhibitDtd = True
                settings.XmlResolver = Nothing
                ' ReadXml uses an inline schema when the XML carries one and otherwise infers
                ' tables and columns from the elements.
                mSnapshot = New DataSet
                Using reader As XmlReader = XmlReader.Create(gs, settings)
                    mSnapshot.ReadXml(reader)
                End Using

            End Using
        End Using
    End Sub


    ' Public methods
    'Sub New constructor
    Public Sub New(ByVal filePath As String)
        ' Load must run first because CreateSnapshotObjects reads the DataSet it fills.
        Load(filePath)
        CreateSnapshotObjects()
    End Sub

    Public Sub New(ByVal snapshot As DataSet)

        If snapshot Is Nothing Then
            Throw New ArgumentNullException("snapshot")
        End If

        ' The caller's DataSet is kept by reference, so later edits show through Snapshot and the
        ' Get methods, while Result is not rebuilt.
        Me.mSnapshot = snapshot
        Me.CreateSnapshotObjects()

    End Sub


    ' Get table with functions.
    Public Function GetFunctions() As DataTable
        Dim tableName As String = "Functions"
        Dim result As DataTable = Nothing

        ' Returns the snapshot's own table, not a copy, or Nothing when the snapshot lacks a
        ' Functions table.
        If (Me.Snapshot IsNot Nothing) AndAlso Me.Snapshot.Tables.Contains(tableName) Then
            result = Me.Snapshot.Tables(tableName)
        End If

        Return result
    End Function


    ' Get table with stored procedures.
    Public Function GetStoredProcedures() As DataTable
        Dim tableName As String = "Procedures"
        Dim result As DataTable = Nothing

        If (Me.Snapshot IsNot Nothing) AndAlso Me.Snapshot.Tables.Contains(tableName) Then
            result = Me.Snapshot.Tables(tableName)
        End If
        Return result
    End Function


    ' Get table with tables.
    Public Function GetTables() As DataTable
        Dim tableName As String = "Tables"
        Dim result As DataTable = Nothing

        If (Me.Snapshot IsNot Nothing) AndAlso Me.Snapshot.Tables.Contains(tableName) Then
            result = Me.Snapshot.Tables(tableName)
        End If
        Return result
    End Function

    ' Get table with views.
    Public Function GetViews() As DataTable
        Dim tableName As String = "Views"
        Dim result As DataTable = Nothing

        ' Same lookup as the other Get methods, keyed on the Views table name.
        If (Me.Snapshot IsNot Nothing) AndAlso Me.Snapshot.Tables.Contains(tableName) Then
            result = Me.Snapshot.Tables(tableName)
        End If
        Return result
    End Function

End Class
