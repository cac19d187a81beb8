''' <summary>
''' The tests drive a CustomTextBox subclass that exposes its protected key-press, enter, leave and
''' validated handlers and its TextChangeFlg field. Because the Text getter drops the separators,
''' the shown text is read back by selecting everything. The tests cover thousands formatting
''' against the value Text returns, the keys NumberOnly lets through, the focus colour with plain
''' digits while entered, the changed flag after validation, and the painted frame.
''' </summary>
Public Class TextBoxTests

    Class TestTextBox : Inherits ComTextBox.CustomTextBox
        ''' <summary>
        ''' Handled comes back True when the box rejected the key.
        ''' </summary>
        Public Function Press(ByVal key As Char) As Boolean
            Dim e As New KeyPressEventArgs(key)
            OnKeyPress(e)
            Return e.Handled
        End Function
        Public Sub EnterBox()
            OnEnter(EventArgs.Empty)
        End Sub
        ''' <summary>
        ''' Leave comes first and Validated second, in the order focus moving away gives them.
        ''' </summary>
        Public Sub LeaveBox()
            OnLeave(EventArgs.Empty)
            OnValidated(EventArgs.Empty)
        End Sub
        Public ReadOnly Property Changed As Boolean
            Get
                Return TextChangeFlg
            End Get
        End Property
    End Class

    ' The getter strips the commas, so the shown text is read through the selection.
    Private Function Shown(ByVal box As TextBox) As String
        box.SelectAll()
        Return box.SelectedText
    End Function

    <Fact>
    Sub NumberOnlyFormatsWhatIsShown()
        Dim box As New TestTextBox With {.NumberOnly = True, .ThousandSeparator = True}
        Dim raised = 0
        ' Counts TextPropertyChanged events, so the test can check which sets count as changes.
        AddHandler box.TextPropertyChanged, Sub(sender, e) raised += 1
        Using form = Host(box)
            box.Text = "1234567.5"
            Assert.Equal("1,234,567.5", Shown(box))
            Assert.Equal("1234567.5", box.Text)
            ' Setting the same value again, and then the rejected "abc", which leaves the shown
            ' text as it was, must not raise the event, so it stays at 1.
            box.Text = "1234567.5"
            box.Text = "abc"
            Assert.Equal("1,234,567.5", Shown(box))
            Assert.Equal(1, raised)
            box.ThousandSeparator = False
            ' With the separator off, empty text shows empty while Text reads "0"; the empty text
            ' and the number each raise once, bringing the count to 3.
            box.Text = ""
            Assert.Equal("", Shown(box))
            Assert.Equal("0", box.Text)
            box.Text = "1234567.5"
            Assert.Equal("1234567.5", Shown(box))
            Assert.Equal(3, raised)
            ' With AllowBlank False, empty text is shown as 0.
            box.AllowBlank = False
            box.Text = ""
            Assert.Equal("0", Shown(box))
            box.NumberOnly = False
            box.ThousandSeparator = True
            box.Text = "1234"
            Assert.Equal("1234", Shown(box))
            ' Turning NumberOnly back on reformats the text already there.
            box.NumberOnly = True
            Assert.Equal("1,234", Shown(box))
        End Using
    End Sub

    <Fact>
    Sub NumberOnlyLetsThroughDigitsAndOneSignAndPoint()
        Dim box As New TestTextBox With {.NumberOnly = True}
        Using form = Host(box)
            ' Digits, backspace (8), Enter (13), a minus and a point pass, while a letter, a
            ' space, a comma and a plus are rejected.
            For Each key In "0123456789" & ChrW(8) & ChrW(13) & "-."
                Assert.False(box.Press(key))
            Next
            For Each key In "a ,+"
                Assert.True(box.Press(key))
            Next
            box.Text = "-1.5"
            ' A second minus or point is rejected once the text holds one, and a minus is rejected
            ' when the caret is not at the start.
            Assert.True(box.Press("-"c))
            Assert.True(box.Press("."c))
            box.Text = "15"
            box.SelectionStart = 1
            Assert.True(box.Press("-"c))
            ' A sign and a point alone are no number: leaving the box keeps them.
            box.Text = ""
            box.SelectedText = "-."
            box.LeaveBox()
            Assert.Equal("-.", Shown(box))
        End Using
    End Sub

    <Fact>
    Sub EnterShowsPlainDigitsInFocusColorAndLeaveFormatsAgain()
        Dim box As New TestTextBox With {.NumberOnly = True, .ThousandSeparator = True, .BackColor = Color.White, .TabStop = False,
            .FocusColor = Color.FromArgb(0, 200, 0)}
        Using form = Host(box)
            ' Typed text: under Mono the base setter skips a text equal to the getter's, so "1,234,567.5" could not show plain.
            box.SelectedText = "1234567.50"
            ' While entered, the background is FocusColor and the digits show without commas and
            ' with the trailing zero; leaving restores white and formats to "1,234,567.5".
            box.EnterBox()
            Assert.Equal(box.FocusColor, box.BackColor)
            Assert.Equal("1234567.50", Shown(box))
            box.LeaveBox()
            Assert.Equal(Color.White, box.BackColor)
            Assert.Equal("1,234,567.5", Shown(box))
            ' A comma pasted after the point is stripped before the number is read, as the check reads it.
            box.SelectAll()
            ' After leaving, "1.2,3" is expected to read back as 1.23.
            box.SelectedText = "1.2,3"
            box.LeaveBox()
            Assert.Equal("1.23", box.Text)
        End Using
    End Sub

    <Fact>
    Sub ValidatedTellsWhetherTheInputChanged()
        Dim box As New TestTextBox With {.NumberOnly = True, .Text = "1234567.5"}
        Using form = Host(box)
            box.EnterBox()
            ' Entering and leaving without an edit leaves the flag False, and typing "99" in
            ' between sets it.
            box.LeaveBox()
            Assert.False(box.Changed)
            box.EnterBox()
            box.SelectAll()
            box.SelectedText = "99"
            box.LeaveBox()
            Assert.True(box.Changed)
        End Using
    End Sub

    <Fact>
    Sub PaintDrawsAFrameInBorderColor()
        ' BorderStyle None leaves no system border, so the pixels checked on the corner and edges
        ' come from the frame drawn in BorderColor.
        Dim box As New TestTextBox With {.Width = 100, .BorderStyle = BorderStyle.None, .BorderColor = Color.FromArgb(255, 0, 0)}
        Using form = Host(box)
            ' Invalidate makes the frame paint again before the capture.
            box.Invalidate()
            Using bmp = Capture(box)
                For Each p In {New Point(0, 0), New Point(50, 0), New Point(99, 5), New Point(50, box.Height - 1), New Point(0, 5)}
                    Assert.Equal(box.BorderColor.ToArgb(), bmp.GetPixel(p.X, p.Y).ToArgb())
                Next
            End Using
        End Using
    End Sub

End Class
