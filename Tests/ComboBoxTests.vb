''' <summary>
''' Each test builds a CustomComboBox subclass whose helpers raise the protected Enter and Validated
''' handlers directly, hosts it on a shown form through Screen.Host, and checks colours either on
''' the control's properties or on pixels copied from the screen. NewList gives a 121-wide
''' DropDownList in pure red, green and blue, so border, background and text are easy to tell apart.
''' AssertLook and Count turn a captured bitmap into fixed-point and near-colour checks. The focus
''' test also reads mActiveComboBox, which is shared by all instances, so its value carries over
''' from one box, and one test, to the next.
''' </summary>
Public Class ComboBoxTests

    ''' <summary>
    ''' Calling OnEnter and OnValidated directly runs the control's focus handling without depending
    ''' on real focus moving between windows.
    ''' </summary>
    Class TestComboBox : Inherits CustomComboBox.CustomComboBox
        Public Sub EnterBox()
            OnEnter(EventArgs.Empty)
        End Sub
        Public Sub ValidateBox()
            OnValidated(EventArgs.Empty)
        End Sub
    End Class

    Private Function NewList() As TestComboBox
        Dim box As New TestComboBox With {.Width = 121, .DropDownStyle = ComboBoxStyle.DropDownList, .TabStop = False,
            .BorderColor = Color.FromArgb(255, 0, 0), .BackColor = Color.FromArgb(0, 255, 0), .ForeColor = Color.FromArgb(0, 0, 255)}
        box.Items.AddRange({"Tokyo", "Osaka"})
        box.SelectedIndex = 0
        Return box
    End Function

    ' Pixels near the colour, so that the edges of smoothed text count too.
    Private Function Count(ByVal bmp As Bitmap, ByVal area As Rectangle, ByVal colour As Color) As Integer
        ' The three channel differences are summed and must stay under 100, so a pixel of (230,
        ' 20, 20) against red gives 25 + 20 + 20 = 65 and counts.
        Return Screen.Count(bmp, area, Function(c) Math.Abs(CInt(c.R) - colour.R) + Math.Abs(CInt(c.G) - colour.G) + Math.Abs(CInt(c.B) - colour.B) < 100)
    End Function

    ' Under Mono visual styles are off, so the text area is 121 - (16 + 2 + 1) = 102 wide and the button frame spans x 102 to 120.
    Private Sub AssertLook(ByVal box As ComboBox, ByVal border As Color, ByVal back As Color, ByVal text As Color)
        Using bmp = Capture(box)
            ' These points are the left edge, the top, the bottom row, and the left and right
            ' sides of the button frame.
            For Each p In {New Point(0, 10), New Point(50, 0), New Point(50, box.Height - 1), New Point(102, 10), New Point(120, 10)}
                Assert.Equal(border.ToArgb(), bmp.GetPixel(p.X, p.Y).ToArgb())
            Next
            ' (95, 5) lies in the text area just left of the button frame and past the drawn text,
            ' so only the background shows there.
            Assert.Equal(back.ToArgb(), bmp.GetPixel(95, 5).ToArgb())
            Assert.True(Count(bmp, New Rectangle(3, 3, 60, 15), text) > 5)
        End Using
    End Sub

    <Fact>
    Sub PaintsFlatLookAndRepaintsInNewColours()
        Dim box = NewList()
        Using form = Host(box)
            AssertLook(box, box.BorderColor, box.BackColor, box.ForeColor)
            ' New colours are set without an explicit Invalidate, so the second AssertLook expects
            ' the control to repaint on its own.
            box.BorderColor = Color.FromArgb(255, 0, 255)
            box.BackColor = Color.FromArgb(255, 255, 0)
            box.ForeColor = Color.FromArgb(0, 128, 128)
            AssertLook(box, box.BorderColor, box.BackColor, box.ForeColor)
            ' Once focused, the selected item's text is drawn highlighted, so the text region must
            ' hold many Highlight pixels and some HighlightText ones.
            box.Focus()
            Using bmp = Capture(box)
                Assert.True(Count(bmp, New Rectangle(3, 3, 60, 15), SystemColors.Highlight) > 100)
                Assert.True(Count(bmp, New Rectangle(3, 3, 60, 15), SystemColors.HighlightText) > 5)
            End Using
        End Using
    End Sub

    <Fact>
    Sub EnterTakesFocusColorAndValidatedGivesItBack()
        Dim box As New TestComboBox With {.BackColor = Color.White, .FocusColor = Color.FromArgb(0, 200, 0), .TabStop = False}
        Dim disabled As New TestComboBox With {.BackColor = Color.White, .Enabled = False}
        Using form = Host(box)
            form.Controls.Add(disabled)
            ' Enter swaps BackColor to FocusColor and records the box as the active one, and
            ' Validated puts the original white back.
            box.EnterBox()
            Assert.Equal(box.FocusColor, box.BackColor)
            Assert.Same(box, CustomComboBox.CustomComboBox.mActiveComboBox)
            box.ValidateBox()
            Assert.Equal(Color.White, box.BackColor)
            ' A disabled box keeps its background on Enter but still becomes the active box.
            disabled.EnterBox()
            Assert.Equal(Color.White, disabled.BackColor)
            Assert.Same(disabled, CustomComboBox.CustomComboBox.mActiveComboBox)
            ' With ColorChange False, Enter leaves BackColor as it is.
            box.ColorChange = False
            box.EnterBox()
            Assert.Equal(Color.White, box.BackColor)
        End Using
    End Sub

    <Fact>
    Sub ButtonIsPaintedInButtonColours()
        Dim box = NewList()
        Using form = Host(box)
            box.ButtonColor = Color.FromArgb(0, 0, 128)
            box.ButtonForeColor = Color.FromArgb(255, 255, 0)
            Using bmp = Capture(box)
                ' This rectangle runs from x 103 to 119, just inside the frame lines at 102 and
                ' 120, so it holds only the button face and its arrow.
                Dim button = New Rectangle(103, 1, 17, box.Height - 2)
                Assert.True(Count(bmp, button, box.ButtonColor) > 150)
                Assert.True(Count(bmp, button, box.ButtonForeColor) > 5)
            End Using
        End Using
    End Sub

End Class
