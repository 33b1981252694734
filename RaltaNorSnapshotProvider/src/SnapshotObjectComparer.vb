''' <summary>
''' Orders snapshot objects by the numeric value of their type, then by the "[Owner].[Name]" text
''' from ToString, then by definition, each through Comparer.Default. If either argument is Nothing
''' it defers to Comparer.Default, which places Nothing first.
''' </summary>
Public NotInheritable Class SnapshotObjectComparer
    Implements IComparer(Of SnapshotObject)


    Public Shared ReadOnly [Default] As SnapshotObjectComparer = New SnapshotObjectComparer


    Private Sub New()
    End Sub


    Public Function Compare(ByVal x As SnapshotObject, ByVal y As SnapshotObject) As Integer Implements IComparer(Of SnapshotObject).Compare
        Dim result As Integer
        If (x IsNot Nothing) AndAlso (y IsNot Nothing) Then
            result = CInt(x.Type) - CInt(y.Type)
            If result = 0 Then
                result = Comparer.Default.Compare(x.ToString(), y.ToString())
                If result = 0 Then
                    result = Comparer.Default.Compare(x.Definition, y.Definition)
                End If
            End If
        Else
            result = Comparer.Default.Compare(x, y)
        End If
        Return result
    End Function


End Class
