''' <summary>
''' A RichTextBox whose redrawing can be held back during a run of edits. BeginUpdate and
''' EndUpdate nest: the outermost BeginUpdate holds back painting and the outermost EndUpdate
''' lets the box redraw once.
''' </summary>
Public Class ExtendedRichTextBox
    Inherits RichTextBox

    Private Const WM_PAINT As Integer = &HF

    Private _updateCount As Integer


    Public Sub BeginUpdate()
        _updateCount += 1
    End Sub


    Public Sub EndUpdate()
        _updateCount -= 1
        If _updateCount = 0 Then
            Me.Invalidate()
        End If
    End Sub


    ' Paint messages are dropped while an update is open.
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_PAINT AndAlso _updateCount > 0 Then
            Return
        End If
        MyBase.WndProc(m)
    End Sub

End Class
