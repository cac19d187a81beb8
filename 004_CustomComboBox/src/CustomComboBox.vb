' Subclasses ComboBox and paints over the native drawing after every WM_PAINT, using its own
' background, border and flat drop-down button. The cached brushes and pen hold the current
' colors, and the color property setters replace them and invalidate so the next paint uses the
' new colors. On Enter the control records itself in a shared field, remembers its current
' BackColor and, if ColorChange is set and it is enabled, switches to FocusColor. Validated
' restores the remembered color. In DropDownList style it also draws the current text, highlighted
' while focused and closed.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles

Partial Public Class CustomComboBox
    Inherits ComboBox

    ''' <summary>
    ''' Shared by every instance: each Enter overwrites it with the combo box that most recently
    ''' gained focus.
    ''' </summary>
    Public Shared mActiveComboBox As ComboBox
    Public Shared msTextChange As Boolean = False

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' Windows paint message id, matched in WndProc to trigger the custom drawing.
    ''' </summary>
    Const WM_PAINT = &HF

    ''' <summary>
    ''' These colors seed the brushes and pen below, so a setter that changes one must also rebuild
    ''' the matching GDI object.
    ''' </summary>
    Private m_BackColor As Color = SystemColors.Window, m_BorderColor As Color = Color.DarkGray, m_ButtonColor As Color = SystemColors.Control,
    m_ButtonForeColor As Color = SystemColors.ControlText

    ''' <summary>
    ''' Cached for WndProc painting. brBackground starts from the base BackColor at construction and
    ''' is rebuilt by the BackColor setter.
    ''' </summary>
    Private brBackground As SolidBrush = New SolidBrush(MyBase.BackColor)
    Private brButton As SolidBrush = New SolidBrush(Me.m_ButtonColor)
    Private brButtonText As SolidBrush = New SolidBrush(Me.m_ButtonForeColor)
    Private brText As SolidBrush = New SolidBrush(SystemColors.WindowText)
    Private pnBorder As Pen = New Pen(Me.m_BorderColor)
    ''' <summary>
    ''' Symbol font used only to draw the arrow glyph on the button.
    ''' </summary>
    Private fntArrow As Font = New Font("Marlett", 9)
    Private _colorChange As Boolean = True
    <ComponentModel.Description("フォーカスがあった時BackColorを変更します")> _
    Public Property ColorChange As Boolean
        Get
            Return _colorChange
        End Get
        Set(ByVal value As Boolean)
            _colorChange = value
        End Set
    End Property

    ''' <summary>
    ''' Default focus color is a pale yellow: red 255, green 255, blue 192.
    ''' </summary>
    Private _focusColor As Color = Color.FromArgb(255, 255, 192)

    <ComponentModel.Description("フォーカスがあった時BackColorの色を設定します。")> _
    Public Property FocusColor As Color
        Get
            Return _focusColor
        End Get
        Set(ByVal value As Color)
            _focusColor = value
        End Set
    End Property

    ''' <summary>
    ''' Captured on Enter before the focus color is applied, and read back on Validated.
    ''' </summary>
    Private _defaultBackColor As Color

    Protected ReadOnly Property DefaultBackColor As Color
        Get
            Return _defaultBackColor
        End Get
    End Property

    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Color)
            ' The old brush is disposed before it is replaced, so repeated sets do not accumulate
            ' GDI brushes.
            Me.brBackground.Dispose()
            Me.brBackground = New SolidBrush(Value)
            MyBase.BackColor = Value
        End Set
    End Property

    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            ' The text brush is used only for non-highlighted DropDownList text in WndProc.
            Me.brText.Dispose()
            Me.brText = New SolidBrush(Value)
            MyBase.ForeColor = Value
        End Set
    End Property

    <Category("Appearance"), Browsable(True)> _
    Public Property BorderColor() As Color
        Get
            Return Me.m_BorderColor
        End Get
        Set(ByVal Value As Color)
            Me.m_BorderColor = Value
            Me.pnBorder.Dispose()
            Me.pnBorder = New Pen(Me.m_BorderColor)
            ' Invalidate forces a new WM_PAINT so the new border is drawn at once. The two button
            ' setters below do the same.
            Me.Invalidate()
        End Set
    End Property


    <Category("Appearance"), Browsable(True)> _
    Public Property ButtonColor() As Color
        Get
            Return Me.m_ButtonColor
        End Get
        Set(ByVal Value As Color)
            Me.m_ButtonColor = Value
            Me.brButton.Dispose()
            Me.brButton = New SolidBrush(Me.m_ButtonColor)
            Me.Invalidate()
        End Set
    End Property


    <Category("Appearance"), Browsable(True)> _
    Public Property ButtonForeColor() As Color
        Get
            Return Me.m_ButtonForeColor
        End Get
        Set(ByVal Value As Color)
            Me.m_ButtonForeColor = Value
            Me.brButtonText.Dispose()
            Me.brButtonText = New SolidBrush(Me.m_ButtonForeColor)
            Me.Invalidate()
        End Set
    End Property


    Protected Overrides Sub RefreshItem(ByVal index As Integer)
    End Sub

    Protected Overrides Sub SetItemsCore(ByVal items As System.Collections.IList)
    End Sub

    ''' <summary>
    ''' The base runs first, so the native painting is finished and the custom drawing lands on top
    ''' of it rather than being overdrawn.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)
        If (m.Msg = WM_PAINT) Then
            ' Two layouts are used, depending on whether the user has visual styles enabled. For
            ' example, with width 120, scroll-bar width 17 and a 3D border of 2, the visual-style
            ' branch gives a dropdown rectangle of width 103 and a button at x=103 with width 16.
            ' The classic branch gives a text area of width 100 and a button at x=100 with width
            ' 19.
            If (VisualStyleInformation.IsEnabledByUser = True) Then
                Dim gr As Graphics = Me.CreateGraphics()

                Dim rectTextArea As New RectangleF(Me.ClientRectangle.Left, Me.ClientRectangle.Top,
                    Me.ClientRectangle.Width - (SystemInformation.VerticalScrollBarWidth + SystemInformation.Border3DSize.Width + 1), Me.ClientRectangle.Height - 1)

                Dim rectDropDown As New RectangleF(Me.ClientRectangle.Left, Me.ClientRectangle.Top,
                    Me.ClientRectangle.Width - SystemInformation.VerticalScrollBarWidth, Me.ClientRectangle.Height - 1)

                Dim rectButton As New RectangleF(rectDropDown.Left + rectDropDown.Width,
                        rectDropDown.Top, SystemInformation.VerticalScrollBarWidth - 1,
                        rectDropDown.Height)

                ' In this branch the fill and border cover everything left of the button, not just
                ' the narrower text area.
                gr.FillRectangle(brBackground, rectDropDown)
                gr.DrawRectangle(pnBorder, Rectangle.Ceiling(rectDropDown))
                ' The button in ButtonColor with Marlett's down arrow ("6") in ButtonForeColor.
                gr.FillRectangle(brButton, rectButton)
                Using fmtArrow As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    gr.DrawString("6", fntArrow, brButtonText, rectButton, fmtArrow)
                End Using
                gr.DrawRectangle(pnBorder, Rectangle.Ceiling(rectButton))

                ' Only DropDownList has its text drawn here. In other styles the text is left to
                ' the native control.
                If (Me.DropDownStyle = ComboBoxStyle.DropDownList) Then
                    Dim sf As New StringFormat
                    ' The text rectangle is inset by the 3D border on every side. For example, a
                    ' text area 100 wide with a 2×2 border gives a 96-wide rectangle starting at
                    ' x=2.
                    Dim rectText As New RectangleF(rectTextArea.Left + SystemInformation.Border3DSize.Width,
                        rectTextArea.Top + SystemInformation.Border3DSize.Height,
                        rectTextArea.Width - (SystemInformation.Border3DSize.Width * 2),
                        rectTextArea.Height - (SystemInformation.Border3DSize.Height * 2))

                    sf.Alignment = StringAlignment.Near
                    sf.LineAlignment = StringAlignment.Center

                    ' Highlight colors imitate a selection while the control has focus and the
                    ' list is closed. When the list is open or focus is elsewhere, the text is
                    ' drawn with the plain text brush.
                    If (Me.Focused = True And Me.DroppedDown = False) Then
                        Dim brHighBack As New SolidBrush(SystemColors.Highlight)
                        Dim brHighText As New SolidBrush(SystemColors.HighlightText)

                        gr.FillRectangle(brHighBack, rectText)
                        gr.DrawString(Me.Text, Me.Font, brHighText, rectText, sf)

                        brHighText.Dispose()
                        brHighBack.Dispose()
                    Else
                        gr.DrawString(Me.Text, Me.Font, brText, rectText, sf)
                    End If
                    sf.Dispose()
                End If
                ' The Graphics object from CreateGraphics is disposed at the end of each paint
                ' pass.
                gr.Dispose()
            Else
                Dim gr As Graphics = Me.CreateGraphics()
                Dim rectTextArea As New RectangleF(Me.ClientRectangle.Left, Me.ClientRectangle.Top,
                    Me.ClientRectangle.Width - (SystemInformation.VerticalScrollBarWidth + SystemInformation.Border3DSize.Width + 1), Me.ClientRectangle.Height - 1)
                Dim rectDropDown As New RectangleF(Me.ClientRectangle.Left, Me.ClientRectangle.Top,
                    Me.ClientRectangle.Width - (SystemInformation.VerticalScrollBarWidth + 1), Me.ClientRectangle.Height - 1)
                ' In the classic layout the button starts at the text area's right edge. It is
                ' wider than the scroll bar by the 3D border width.
                Dim rectButton As New RectangleF(rectTextArea.Left + rectTextArea.Width,
                        rectTextArea.Top, SystemInformation.VerticalScrollBarWidth + SystemInformation.Border3DSize.Width,
                        rectTextArea.Height)

                ' Unlike the visual-style branch, only the text area is filled and bordered before
                ' the button is drawn.
                gr.FillRectangle(brBackground, rectTextArea)
                gr.DrawRectangle(pnBorder, Rectangle.Ceiling(rectTextArea))
                ' The button in ButtonColor with Marlett's down arrow ("6") in ButtonForeColor.
                gr.FillRectangle(brButton, rectButton)
                Using fmtArrow As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    gr.DrawString("6", fntArrow, brButtonText, rectButton, fmtArrow)
                End Using
                gr.DrawRectangle(pnBorder, Rectangle.Ceiling(rectButton))

                If (Me.DropDownStyle = ComboBoxStyle.DropDownList) Then
                    Dim sf As New StringFormat
                    Dim rectText As New RectangleF(rectTextArea.Left + SystemInformation.Border3DSize.Width,
                        rectTextArea.Top + SystemInformation.Border3DSize.Height,
                        rectTextArea.Width - (SystemInformation.Border3DSize.Width * 2),
                        rectTextArea.Height - (SystemInformation.Border3DSize.Height * 2))

                    sf.Alignment = StringAlignment.Near
                    sf.LineAlignment = StringAlignment.Center

                    If (Me.Focused = True And Me.DroppedDown = False) Then
                        Dim brHighBack As New SolidBrush(SystemColors.Highlight)
                        Dim brHighText As New SolidBrush(SystemColors.HighlightText)

                        gr.FillRectangle(brHighBack, rectText)
                        gr.DrawString(Me.Text, Me.Font, brHighText, rectText, sf)

                        brHighText.Dispose()
                        brHighBack.Dispose()
                    Else
                        gr.DrawString(Me.Text, Me.Font, brText, rectText, sf)
                    End If
                    sf.Dispose()
                End If
                gr.Dispose()
            End If

        End If
    End Sub


    ''' <summary>
    ''' A disabled control keeps its current color instead of taking FocusColor.
    ''' </summary>
    Private Sub ChangeBackColor()
        If Enabled Then
            Me.BackColor = Me.FocusColor
        End If
    End Sub
    Public Sub New()
        InitializeComponent()
        ' New instances start in editable DropDown style with empty text. Switching to
        ' DropDownList enables the text drawing in WndProc.
        DropDownStyle = ComboBoxStyle.DropDown
        Me.Text = ""
    End Sub

    ''' <summary>
    ''' The handler is for MyBase.Enter, so sender is this control. The BackColor is saved before
    ''' ChangeBackColor alters it, so Validated can put it back.
    ''' </summary>
    Private Sub CustomComboBox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Enter
        mActiveComboBox = sender
        _defaultBackColor = Me.BackColor
        If Me.ColorChange Then
            Me.ChangeBackColor()
        End If
    End Sub

    ''' <summary>
    ''' This runs even when ColorChange is off. In that case it reassigns the same color captured on
    ''' Enter, which still rebuilds the background brush.
    ''' </summary>
    Private Sub CustomComboBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Validated
        Me.BackColor = Me.DefaultBackColor
    End Sub

End Class
