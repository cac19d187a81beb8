' Turns a control into an image button. The mouse and EnabledChanged handlers set two private
' flags and call Invalidate, and OnPaint reads those flags to pick an image, falling back to
' NormalImage or a BackColor fill. OnPaint then draws Text per TextAlign and an optional focus
' rectangle. Click hands DialogResult to the containing form.
Imports System.ComponentModel

Public Class CustomImageButton

	Public Sub New()
		MyBase.New()
		
		'This call is required by the Component Designer.
		InitializeComponent()
		
		'Add any initialization after the InitializeComponent() call
		
	End Sub
	
	''' <summary>
	''' Only the event handlers below write these flags, and only OnPaint reads them; every write is
	''' followed by Invalidate so the next paint shows the new state.
	''' </summary>
	Private isHovering As Boolean = False
	Private isPressed As Boolean = False
	
	<Description("通常時に表示するイメージを取得または設定します。")>
	Public Property NormalImage As Image = Nothing
	
	<Description("マウスオーバー時に表示するイメージを取得または設定します。")>
	Public Property HoverImage As Image = Nothing
	
	<Description("マウス押下時に表示するイメージを取得または設定します。")>
	Public Property PressedImage As Image = Nothing
	
	<Description("無効時に表示するイメージを取得または設定します。")>
	Public Property DisabledImage As Image = Nothing
	
	<Description("フォーム結果を取得または設定します。")>
	Public Property DialogResult As System.Windows.Forms.DialogResult = System.Windows.Forms.DialogResult.None
	
	<Description("背景色を取得または設定します。")>
	Public Overrides Property BackColor() As System.Drawing.Color = System.Drawing.SystemColors.ControlLight
	
	<Description("フォーカス枠の有無を取得または設定します。")>
	Public Property ShowFocusRect() As Boolean = False
	
	<Description("テキストの表示位置を取得または設定します。")>
	Public Property TextAlign() As System.Drawing.ContentAlignment = System.Drawing.ContentAlignment.MiddleCenter
	
	Private Sub CustomImageButton_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseEnter
		
		Me.isHovering = True
		Me.Invalidate()
		
	End Sub
	
	Private Sub CustomImageButton_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseLeave
		
		Me.isHovering = False
		Me.Invalidate()
		
	End Sub
	
	Private Sub CustomImageButton_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseDown
		
		Me.isPressed = True
		Me.Invalidate()
		
	End Sub
	
	Private Sub CustomImageButton_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseUp
		
		Me.isPressed = False
		Me.Invalidate()
		
	End Sub
	
	Private Sub CustomImageButton_EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.EnabledChanged
		
		Me.isHovering = False
		' Clearing both flags keeps a stale hover or pressed look from surviving a disable and
		' re-enable, until the mouse enters or presses again.
		Me.isPressed = False
		Me.Invalidate()
		
	End Sub
	
	Private Sub CustomImageButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Click
		
		' As a button does: the containing form takes this result, so a dialog closes with it.
		If Me.DialogResult <> System.Windows.Forms.DialogResult.None Then
			
			Me.FindForm().DialogResult = Me.DialogResult
		End If
		
	End Sub
	
	Private Sub CustomImageButton_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.GotFocus
		
		' The focus rectangle depends on Focused, so both focus changes need a repaint.
		Me.Invalidate()
		
	End Sub
	
	Private Sub CustomImageButton_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.LostFocus
		
		Me.Invalidate()
		
	End Sub
	
	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
		
		Try
			
			Dim image As Image = Nothing
			
			MyBase.OnPaint(e)
			
			' The priority is disabled, then pressed, then hover, then normal. A missing image
			' falls through: pressed without PressedImage shows HoverImage while hovering, and
			' disabled without DisabledImage shows NormalImage.
			If Not Me.Enabled Then
				
				image = Me.DisabledImage
			Else
				
				If Me.isPressed Then
					
					image = Me.PressedImage
				End If
				
				If image Is Nothing AndAlso Me.isHovering Then
					
					image = Me.HoverImage
				End If
			End If
			
			If image Is Nothing Then
				
				image = Me.NormalImage
			End If
			
			If Not image Is Nothing Then
				
				' The image is drawn at its own size from the top-left corner, not stretched to
				' the control.
				e.Graphics.DrawImage(image, 0, 0)
			Else
				
				Using brBack As New SolidBrush(Me.BackColor)
					e.Graphics.FillRectangle(brBack, 0, 0, Me.Width, Me.Height)
				End Using
			End If
			
			' ContentAlignment values are powers of two, four to a row: the exponent's column and row
			' give the horizontal and vertical StringAlignment (Near, Center, Far).
			Dim align As Integer = CInt(Math.Log(Me.TextAlign, 2))
			' For example, MiddleCenter is 32, giving exponent 5, so 5 Mod 4 = 1 and 5 \ 4 = 1,
			' which is Center both ways; BottomRight is 1024, giving exponent 10, which is Far
			' both ways.
			Using format As New StringFormat With {.Alignment = align Mod 4, .LineAlignment = align \ 4}, brText As New SolidBrush(Me.ForeColor)
				e.Graphics.DrawString(Me.Text, Me.Font, brText, Me.ClientRectangle, format)
			End Using
			
			If Me.Focused AndAlso Me.ShowFocusRect Then
				
				ControlPaint.DrawFocusRectangle(e.Graphics, Rectangle.Inflate(Me.ClientRectangle, -1, -1))
			End If
		Catch ex As Exception
			
			'NOP
		End Try
		
	End Sub
	
	''' <summary>
	''' The image properties are plain auto-properties that never invalidate, so call this after
	''' changing them.
	''' </summary>
	Public Sub RefreshImage()
		
		Me.Invalidate()
		
	End Sub
	
End Class
