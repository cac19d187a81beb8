' Test helpers: a shown form to host a control, and a copy of what it painted on the screen.
Module Screen

    ''' <summary>
    ''' The form sits at the screen's top left with the control at (20, 20), and it has painted by
    ''' the time it is returned; the caller disposes it.
    ''' </summary>
    Public Function Host(ByVal ctrl As Control) As Form
        Dim form As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0),
            .ClientSize = New Size(300, 200)}
        ctrl.Location = New Point(20, 20)
        form.Controls.Add(ctrl)
        form.Show()
        Settle()
        Return form
    End Function

    ''' <summary>
    ''' Five rounds of DoEvents with 30 ms sleeps, about 150 ms, let pending paint and focus
    ''' messages run.
    ''' </summary>
    Public Sub Settle()
        For i = 1 To 5
            Application.DoEvents()
            Threading.Thread.Sleep(30)
        Next
    End Sub

    Public Function Capture(ByVal ctrl As Control) As Bitmap
        Settle()
        Dim bmp As New Bitmap(ctrl.Width, ctrl.Height)
        Using g = Graphics.FromImage(bmp)
            ' These are real screen pixels, so any window lying over the form would appear in the
            ' bitmap.
            g.CopyFromScreen(ctrl.Parent.PointToScreen(ctrl.Location), Point.Empty, bmp.Size)
        End Using
        Return bmp
    End Function

    Public Function Count(ByVal bmp As Bitmap, ByVal area As Rectangle, ByVal match As Func(Of Color, Boolean)) As Integer
        ' Every pixel of the area is visited, so the area must lie inside the bitmap or GetPixel
        ' throws.
        Return (From x In Enumerable.Range(area.X, area.Width), y In Enumerable.Range(area.Y, area.Height)
                Where match(bmp.GetPixel(x, y))).Count()
    End Function

End Module
