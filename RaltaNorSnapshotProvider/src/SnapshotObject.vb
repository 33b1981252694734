Public Class SnapshotObject
    Implements ICloneable

    ' Private members
    ' The name of the object
    Private mName As String
    ' The owner of the object
    Private mOwner As String
    ' The qualifier of the object
    Private mQualifier As String
    ' The type of the object
    Private mType As ObjectTypeEnum = ObjectTypeEnum.Unknown
    ' Unique identifier of the object
    Private mUniqueId As Guid = Guid.NewGuid
    ' Definition or text of the object
    Private mDefinition As String

    ' Constructors
    ' Default constructor
    Public Sub New()
    End Sub

    Public Sub New(ByVal name As String, ByVal owner As String, ByVal qualifier As String)
        mName = name
        mOwner = owner
        mQualifier = qualifier
    End Sub

    ' Reads back a row written by CopyTo(DataTable). A row read from a saved file holds strings
    ' and lacks a column whose values were all Nothing; DBNull and a missing column give Nothing.
    Friend Sub New(ByVal row As DataRow, ByVal type As ObjectTypeEnum)
        Dim uniqueId As String = ReadValue(row, "UniqueId")
        If uniqueId IsNot Nothing Then
            mUniqueId = New Guid(uniqueId)
        End If
        mQualifier = ReadValue(row, "Qualifier")
        mOwner = ReadValue(row, "Owner")
        mName = ReadValue(row, "Name")
        mDefinition = ReadValue(row, "Definition")
        Me.Type = type
    End Sub

    ' Public members
    ' The definition of the object
    Public Property Definition() As String
        Get
            Return Me.mDefinition
        End Get
        Set(ByVal value As String)
            Me.mDefinition = value
        End Set
    End Property

    'Name of the object
    Public Property Name() As String
        Get
            Return (Me.mName)
        End Get
        Set(ByVal value As String)
            Me.mName = value
        End Set
    End Property

    'Object owner
    Public Property Owner() As String
        Get
            Return (Me.mOwner)
        End Get
        Set(ByVal value As String)
            Me.mOwner = value
        End Set
    End Property

    'Object qualifier
    Public Property Qualifier() As String
        Get
            Return (Me.mQualifier)
        End Get
        Set(ByVal value As String)
            Me.mQualifier = value
        End Set
    End Property

    'Type of the object
    Public Property Type() As ObjectTypeEnum
        Get
            Return (Me.mType)
        End Get

        Set(ByVal Value As ObjectTypeEnum)
            ' Values outside the declared members, such as CType(9, ObjectTypeEnum), are rejected
            ' instead of stored.
            If [Enum].IsDefined(GetType(ObjectTypeEnum), Value) Then
                Me.mType = Value
            Else
                Throw New ArgumentException
            End If
        End Set
    End Property

    'Unique identifier
    Public Overridable ReadOnly Property UniqueId() As Guid
        Get
            Return (Me.mUniqueId)
        End Get
    End Property


    ' Non-public methods
    Private Shared Function CreateEmptyTable(ByVal name As String) As DataTable
        ' Column order here must match the row array built in CopyTo(DataTable), because rows are
        ' added by position.
        Dim table As DataTable = New DataTable(name)

        table.Columns.Add("UniqueId", GetType(Guid))
        table.Columns.Add("Qualifier", GetType(String))
        table.Columns.Add("Owner", GetType(String))
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Definition", GetType(String))
        Return table
    End Function


    Private Shared Function ReadValue(ByVal row As DataRow, ByVal column As String) As String
        If row.Table.Columns.Contains(column) AndAlso Not row.IsNull(column) Then
            Return row(column).ToString()
        End If
        Return Nothing
    End Function


    ' Copies the data of this object to the passed dataset.
    Friend Sub CopyTo(ByVal target As DataSet)
        If target Is Nothing Then
            Throw New ArgumentNullException("target")
        End If

        Dim tableName As String = Nothing
        ' Unknown maps to no table, so such objects are silently not copied.
        Select Case Me.Type
            Case ObjectTypeEnum.Function
                tableName = "Functions"
            Case ObjectTypeEnum.Procedure
                tableName = "Procedures"
            Case ObjectTypeEnum.Table
                tableName = "Tables"
            Case ObjectTypeEnum.View
                tableName = "Views"
        End Select

        ' If table name found add the table (if not exists) and copy the data
        If tableName IsNot Nothing Then
            ' Add table if not exists
            If Not target.Tables.Contains(tableName) Then
                ' The table is created on first use, so a dataset only gets tables for the types
                ' actually copied.
                target.Tables.Add(SnapshotObject.CreateEmptyTable(tableName))
            End If

            ' Copy the data to the table
            Me.CopyTo(target.Tables(tableName))
        End If
    End Sub


    ' Copies the data of this object to the passed datatable.
    Friend Sub CopyTo(ByVal target As DataTable)
        If target Is Nothing Then
            Throw New ArgumentNullException("target")
        End If
        ' Values go in by position: UniqueId, Qualifier, Owner, Name, Definition. A target with a
        ' different column layout gets misplaced values or throws.
        Dim row As Object() = {Me.UniqueId, Me.Qualifier, Me.Owner, Me.Name, Me.Definition}

        target.Rows.Add(row)
    End Sub


    ' Creates the duplicate of this object.
    Public Function Clone() As Object Implements ICloneable.Clone
        ' Shallow copy: the clone keeps the same UniqueId as the original.
        Return MyBase.MemberwiseClone()
    End Function


    ' Returns the name of this object.
    Public Overrides Function ToString() As String
        ' Owner "dbo" and Name "Users" give "[dbo].[Users]"; a Nothing owner gives "[].[Users]".
        ' The comparer sorts on this text.
        Return String.Format("[{0}].[{1}]", Owner, Me.Name)
    End Function

End Class
