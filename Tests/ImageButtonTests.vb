''' <summary>
''' Each test drives a CustomImageButton subclass whose helpers raise the protected mouse and click
''' handlers directly, hosts it with Screen.Host and reads pixels back from the screen. Filled makes
''' solid images of a given size, so each state image is known by its colour. Pixel captures the
''' button and reads one point, and Dark counts pixels darker than half brightness, which finds
''' black text and the focus rectangle. Together the tests cover the image chosen for each state and
''' what shows when one is missing, RefreshImage, how a click hands DialogResult to the form, text
''' placement by TextAlign, and the focus rectangle.
''' </summary>
Public Class ImageButtonTests

    Class TestImageButton : Inherits CustomImageButton.CustomImageButton
        Public Sub Hover(ByVal over As Boolean)
            If over Then OnMouseEnter(EventArgs.Empty) Else OnMouseLeave(EventArgs.Empty)
        End Sub
        Public Sub Press(ByVal down As Boolean)
            ' A single left-button click at (5, 5) with no wheel movement, so OnMouseDown and
            ' OnMouseUp see the same point.
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)
            If down Then OnMouseDown(e) Else OnMouseUp(e)
        End Sub
        Public Sub ClickIt()
            OnClick(EventArgs.Empty)
        End Sub
    End Class

    Private Function Filled(ByVal fill As Color, ByVal width As Integer, ByVal height As Integer) As Bitmap
        Dim bmp As New Bitmap(width, height)
        Using g = Graphics.FromImage(bmp)
            g.Clear(fill)
        End Using
        Return bmp
    End Function

    Private Function Pixel(ByVal button As Control, ByVal x As Integer, ByVal y As Integer) As Color
        Using bmp = Capture(button)
            Return bmp.GetPixel(x, y)
        End Using
    End Function

    Private Function Dark(ByVal bmp As Bitmap, ByVal area As Rectangle) As Integer
        Return Count(bmp, area, Function(c) c.GetBrightness() < 0.5)
    End Function

    <Fact>
    Sub ShowsTheImageOfItsState()
        Dim normal = Color.FromArgb(0, 0, 255), hover = Color.FromArgb(0, 255, 0), pressed = Color.FromArgb(255, 0, 0)
        Dim button As New TestImageButton With {.Size = New Size(40, 30), .BackColor = Color.FromArgb(255, 255, 0),
            .NormalImage = Filled(normal, 20, 10), .HoverImage = Filled(hover, 20, 10),
            .PressedImage = Filled(pressed, 20, 10), .DisabledImage = Filled(Color.Gray, 20, 10)}
        Using form = Host(button)
            ' The 20 by 10 image is drawn unscaled at the top left, so (19, 9) is its last pixel
            ' and (20, 9) already lies outside it.
            Assert.Equal(normal.ToArgb(), Pixel(button, 19, 9).ToArgb())
            Assert.NotEqual(normal.ToArgb(), Pixel(button, 20, 9).ToArgb())
            button.Hover(True)
            Assert.Equal(hover.ToArgb(), Pixel(button, 5, 5).ToArgb())
            ' A press while hovering shows the pressed image.
            button.Press(True)
            Assert.Equal(pressed.ToArgb(), Pixel(button, 5, 5).ToArgb())
            ' With no PressedImage, the button, still hovered and pressed, is expected to fall
            ' back to the hover image; Invalidate makes the capture show the new state.
            button.PressedImage = Nothing
            button.Invalidate()
            Assert.Equal(hover.ToArgb(), Pixel(button, 5, 5).ToArgb())
            ' Disabled shows DisabledImage, and re-enabling shows NormalImage rather than the
            ' hover image, although no mouse-leave was raised.
            button.Enabled = False
            Assert.Equal(Color.Gray.ToArgb(), Pixel(button, 5, 5).ToArgb())
            button.Enabled = True
            Assert.Equal(normal.ToArgb(), Pixel(button, 5, 5).ToArgb())
            ' With no NormalImage at all, the plain BackColor shows through.
            button.NormalImage = Nothing
            button.Invalidate()
            Assert.Equal(button.BackColor.ToArgb(), Pixel(button, 5, 5).ToArgb())
        End Using
    End Sub

    <Fact>
    Sub RefreshImageRedrawsWithTheNewImage()
        Dim button As New TestImageButton With {.Size = New Size(40, 30), .NormalImage = Filled(Color.FromArgb(0, 0, 255), 40, 30)}
        Using form = Host(button)
            button.NormalImage = Filled(Color.FromArgb(255, 0, 0), 40, 30)
            ' RefreshImage after swapping NormalImage must bring the new red image on screen.
            button.RefreshImage()
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), Pixel(button, 5, 5).ToArgb())
        End Using
    End Sub

    <Fact>
    Sub ClickHandsItsDialogResultToTheForm()
        Dim button As New TestImageButton
        Using form = Host(button)
            ' The button's DialogResult stays at its default, so the click must leave the form's
            ' Abort untouched.
            form.DialogResult = DialogResult.Abort
            button.ClickIt()
            Assert.Equal(DialogResult.Abort, form.DialogResult)
        End Using
        ' Inside a modal dialog the click alone must end ShowDialog with OK.
        Dim okButton As New TestImageButton With {.DialogResult = DialogResult.OK}
        Using dialog As New Form
            dialog.Controls.Add(okButton)
            ' Close afterwards, so that a click that does not end the dialog fails with Cancel and does not hang.
            AddHandler dialog.Shown, Sub()
                                         okButton.ClickIt()
                                         dialog.Close()
                                     End Sub
            Assert.Equal(DialogResult.OK, dialog.ShowDialog())
        End Using
    End Sub

    <Fact>
    Sub DrawsTextWhereTextAlignSays()
        Dim button As New TestImageButton With {.Size = New Size(120, 60), .NormalImage = Filled(Color.White, 120, 60),
            .Text = "Go", .ForeColor = Color.Black, .TextAlign = ContentAlignment.TopLeft}
        ' These are the 40 by 20 corner regions of the 120 by 60 button, where the black "Go"
        ' should or should not appear on white.
        Dim topLeft As New Rectangle(0, 0, 40, 20), bottomRight As New Rectangle(80, 40, 40, 20)
        Using form = Host(button)
            Using bmp = Capture(button)
                Assert.True(Dark(bmp, topLeft) > 10)
                Assert.Equal(0, Dark(bmp, bottomRight))
            End Using
            ' After changing TextAlign, RefreshImage redraws, and the text must move to the
            ' opposite corner.
            button.TextAlign = ContentAlignment.BottomRight
            button.RefreshImage()
            Using bmp = Capture(button)
                Assert.Equal(0, Dark(bmp, topLeft))
                Assert.True(Dark(bmp, bottomRight) > 10)
            End Using
        End Using
    End Sub

    <Fact>
    Sub ShowsFocusRectWhileFocused()
        Dim button As New TestImageButton With {.Size = New Size(40, 30), .BackColor = Color.White, .ShowFocusRect = True}
        Dim other As New TextBox With {.Location = New Point(100, 20)}
        ' Row 1 from x 1 to 38 is where the top edge of the focus rectangle is expected.
        Dim frame As New Rectangle(1, 1, 38, 1)
        Using form = Host(button)
            form.Controls.Add(other)
            button.Focus()
            Using bmp = Capture(button)
                Assert.True(Dark(bmp, frame) > 5)
            End Using
            ' Moving focus to the TextBox must clear the rectangle, and with ShowFocusRect False
            ' it must stay off even while focused.
            other.Focus()
            Using bmp = Capture(button)
                Assert.Equal(0, Dark(bmp, frame))
            End Using
            button.ShowFocusRect = False
            button.Focus()
            Using bmp = Capture(button)
                Assert.Equal(0, Dark(bmp, frame))
            End Using
        End Using
    End Sub

End Class
