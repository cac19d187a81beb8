''' <summary>
''' Two tests host a CustomDateTimePicker on a shown form. The first copies the picker from the
''' screen and checks its one-pixel frame: BorderColor on the sides, the top and the bottom corners,
''' and BottomBorderColor along the bottom row between them. The second focuses the picker, renders
''' it with DrawToBitmap, and compares that image pixel by pixel with GetControlImageFocused: each
''' pixel that was SystemColors.Window must become FocusColor and every other pixel must stay as it
''' was.
''' </summary>
Public Class DateTimePickerTests

    <Fact>
    Sub DrawsFrameWithBottomBorder()
        Dim picker As New CustomDateTimePicker.CustomDateTimePicker With {.Width = 100,
            .BorderColor = Color.FromArgb(255, 0, 0), .BottomBorderColor = Color.FromArgb(0, 0, 255)}
        Using form = Host(picker)
            Using bmp = Capture(picker)
                ' The bottom corners at x 0 and 99 keep BorderColor, and only x 1 to 98 of this
                ' row take BottomBorderColor.
                Dim bottom = picker.Height - 1
                Assert.Equal(picker.BorderColor.ToArgb(), bmp.GetPixel(0, 5).ToArgb())
                Assert.Equal(picker.BorderColor.ToArgb(), bmp.GetPixel(50, 0).ToArgb())
                Assert.Equal(picker.BorderColor.ToArgb(), bmp.GetPixel(99, 5).ToArgb())
                Assert.Equal(picker.BorderColor.ToArgb(), bmp.GetPixel(0, bottom).ToArgb())
                Assert.Equal(picker.BorderColor.ToArgb(), bmp.GetPixel(99, bottom).ToArgb())
                For x = 1 To 98
                    Assert.Equal(picker.BottomBorderColor.ToArgb(), bmp.GetPixel(x, bottom).ToArgb())
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Sub FocusedImageTurnsWindowColourIntoFocusColor()
        Dim picker As New CustomDateTimePicker.CustomDateTimePicker With {.Width = 100, .FocusColor = Color.FromArgb(0, 200, 0)}
        Using form = Host(picker)
            picker.Focus()
            ' Settling lets the focus change and its repaint finish before the plain image is
            ' drawn.
            Settle()
            Dim plain As New Bitmap(picker.Width, picker.Height)
            picker.DrawToBitmap(plain, New Rectangle(0, 0, picker.Width, picker.Height))
            Dim windowPixels = 0
            Using focused = picker.GetControlImageFocused()
                For x = 0 To plain.Width - 1
                    For y = 0 To plain.Height - 1
                        Dim before = plain.GetPixel(x, y).ToArgb()
                        If before = SystemColors.Window.ToArgb() Then
                            windowPixels += 1
                            Assert.Equal(picker.FocusColor.ToArgb(), focused.GetPixel(x, y).ToArgb())
                        Else
                            Assert.Equal(before, focused.GetPixel(x, y).ToArgb())
                        End If
                    Next
                Next
            End Using
            Assert.True(picker.Focused)
            ' Requiring some window-coloured pixels keeps the loop from passing when there was
            ' nothing to recolour.
            Assert.True(windowPixels > 0)
        End Using
    End Sub

End Class
