' Recolors a date/time picker by drawing over it after the base control handles each window
' message. While the control has focus, each paint message redraws the control with window-colored
' pixels swapped for FocusColor. After every message, a border and a bottom line in configurable
' colors are drawn on top, so they cover the focus image.
Imports System.ComponentModel

Public Class CustomDateTimePicker
  ''' <summary>
  ''' フォーカスがあった時BackColorの色を設定します。
  ''' </summary>
  <Description("フォーカスがあった時BackColorの色を設定します。")>
  Public Property FocusColor As Color = Color.FromArgb(255, 255, 192)
  ''' <summary>
  ''' 下側の枠線の色を設定します。
  ''' </summary>
  <Description("下側の枠線の色を設定します。")>
  Public Property BottomBorderColor As Color = Color.FromArgb(227, 233, 239)
  ''' <summary>
  ''' 枠線の色を設定します。
  ''' </summary>
  <Description("枠線の色を設定します。")>
  Public Property BorderColor As Color = Color.FromArgb(100, 100, 100)
  Private ReadOnly WM_PAINT As Integer = &HF
  ''' <summary>
  ''' PaintBorder runs after every message, not only WM_PAINT, so other messages that repaint part
  ''' of the control cannot leave the border missing.
  ''' </summary>
  Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
    ' Base painting must finish first, or it would paint over both overlays drawn below.
    MyBase.WndProc(m)
    If Me.Focused Then '順番重要
      If m.Msg = WM_PAINT Then
        PaintInFocus()
      End If
    End If
    '枠線はMyBase.WndProc後でないと他項目と被る時、下ボーダーが消されるので順番重要
    PaintBorder()
  End Sub
  '常時 枠線描画
  Private Sub PaintBorder()
    '枠線・下側枠線描画
    Using g = Me.CreateGraphics(), pnBorder As New Pen(BorderColor), pnBottom As New Pen(BottomBorderColor)
      g.DrawRectangle(pnBorder, 0, 0, Me.Width - 1, Me.Height - 1)
      ' Draws over the bottom edge of the rectangle from x=1 to Width-2. With Width 100 that
      ' covers x 1 to 98, so only the corners x 0 and 99 stay in BorderColor.
      g.DrawLine(pnBottom, 1, Me.Height - 1, Me.Width - 2, Me.Height - 1)
    End Using
  End Sub
  'フォーカス時 背景色変更（オリジナル）
  Private Sub PaintInFocus()
    Dim ctrlSize = SystemInformation.Border3DSize
    Using g = Me.CreateGraphics
      Using bmp = GetControlImageFocused()
        ' Shifts the image by the 3D border size plus 2, so with a Border3DSize of 2 by 2 it lands
        ' at 0,0, and larger borders move it up and left.
        g.DrawImage(bmp, -ctrlSize.Width + 2, -ctrlSize.Height + 2)
      End Using
    End Using
  End Sub
  ''' <summary>
  ''' The returned bitmap belongs to the caller, who must dispose it, as PaintInFocus does with
  ''' Using.
  ''' </summary>
  Public Function GetControlImageFocused() As Bitmap
    Dim Image As New Bitmap(Me.Width, Me.Height)
    Me.DrawToBitmap(Image, New Rectangle(0, 0, Me.Width, Me.Height))
    Using graphics As Graphics = graphics.FromImage(Image)
      Dim colorMap(0 To 0) As System.Drawing.Imaging.ColorMap
      colorMap(0) = New System.Drawing.Imaging.ColorMap()
      ' Only pixels exactly equal to SystemColors.Window are remapped, so text and other colors
      ' keep their original values.
      colorMap(0).OldColor = SystemColors.Window
      colorMap(0).NewColor = FocusColor
      Dim attr As New System.Drawing.Imaging.ImageAttributes()
      attr.SetRemapTable(colorMap)
      Dim rect As New System.Drawing.Rectangle(0, 0, Image.Width, Image.Height)
      graphics.DrawImage(Image, New Rectangle(0, 0, Image.Width, Image.Height), 0, 0, Image.Width, Image.Height, GraphicsUnit.Pixel, attr)
      attr.Dispose()
    End Using
    Return Image
  End Function
End Class
