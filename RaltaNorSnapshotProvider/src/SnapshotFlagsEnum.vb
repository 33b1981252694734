''' <summary>
''' AllObjects is 1 Or 2 Or 4 Or 8; members combine, so Tables Or Views is 3.
''' </summary>
<Serializable()> _
<Flags()> _
Public Enum SnapshotFlagsEnum
    ' Snapshot without objects
    NoObjects = 0
    ' Snapshot contains all tables definitions
    Tables = 1
    ' Snapshot contains all views definitions
    Views = 2
    ' Snapshot contains all procedures definitions
    Procedures = 4
    ' Snapshot contains all functions definitions
    Functions = 8
    ' Snapshot contains all the objects
    AllObjects = 15
End Enum
