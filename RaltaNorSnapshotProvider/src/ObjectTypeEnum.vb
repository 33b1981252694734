''' <summary>
''' Kinds of database object a snapshot entry records; Unknown is the default.
''' </summary>
<Serializable()> _
Public Enum ObjectTypeEnum
    Unknown
    Table
    View
    Procedure
    [Function]
End Enum
