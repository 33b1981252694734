''' <summary>
''' Contract for any object that applies highlighting to an ExtendedRichTextBox handed to it.
''' </summary>
Public Interface IHighlighter

#Region "Public Methods"

    Sub Highlight(ByVal textBox As ExtendedRichTextBox)

#End Region

End Interface
