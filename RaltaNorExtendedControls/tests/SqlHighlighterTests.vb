''' <summary>
''' Tests SqlHighlighter on an ExtendedRichTextBox: each test fills a box with SQL, runs Highlight,
''' then reads substring colors back through ColorAt. The second test runs the highlight on a
''' background thread joined with a timeout.
''' </summary>
Public Class SqlHighlighterTests

    ''' <summary>
    ''' Selects the first occurrence only, so each probe string must first appear where the intended
    ''' token is.
    ''' </summary>
    Private Shared Function ColorAt(ByVal box As ExtendedRichTextBox, ByVal text As String) As Color
        box.Select(box.Text.IndexOf(text), text.Length)
        Return box.SelectionColor
    End Function

    <Fact>
    Public Sub HighlightColorsEachKindOfToken()
        Using box As New ExtendedRichTextBox()
            box.Text = "SELECT CAST(x AS int) FROM tint -- note" & vbLf & "print 'hi'"
            Dim highlighter As New SqlHighlighter()
            highlighter.KeywordsColor = Color.Purple

            highlighter.Highlight(box)

            ' Highlight is expected to leave the caret at the start.
            Assert.Equal(0, box.SelectionStart)
            Assert.Equal(Color.Purple, ColorAt(box, "SELECT"))
            ' IndexOf finds the type name inside CAST(x AS int) before the "int" within "tint".
            Assert.Equal(Color.Blue, ColorAt(box, "int"))
            Assert.Equal(Color.Fuchsia, ColorAt(box, "CAST"))
            Assert.Equal(Color.Gray, ColorAt(box, "("))
            Assert.Equal(Color.Green, ColorAt(box, "-- note"))
            Assert.Equal(Color.Red, ColorAt(box, "'hi'"))
            ' "tint" keeps the default color, so a keyword inside a longer word must not be
            ' colored.
            Assert.Equal(box.ForeColor, ColorAt(box, "tint"))
            Assert.Throws(Of ArgumentNullException)(Sub() highlighter.Highlight(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub HighlightColorsBlockCommentsAndPassesOverAnUnclosedOne()
        Dim colors As Color() = Nothing
        ' A background thread, so that a highlight that never ends fails the test instead of hanging it.
        Dim worker As New Threading.Thread(
            Sub()
                Using box As New ExtendedRichTextBox()
                    box.Text = "/* one" & vbLf & "two */ SELECT 1 /* unclosed comment that runs on to the end of a longer line"
                    Call New SqlHighlighter().Highlight(box)
                    colors = {ColorAt(box, "/* one"), ColorAt(box, "two */"), ColorAt(box, "SELECT"), ColorAt(box, "unclosed"), box.ForeColor}
                End Using
            End Sub)
        worker.IsBackground = True
        worker.Start()

        Assert.True(worker.Join(30000))
        ' colors(4) holds ForeColor, so the unclosed comment is expected to stay uncolored.
        Assert.Equal({Color.Green, Color.Green, Color.Blue, colors(4)}, colors.Take(4))
    End Sub

End Class
