' A WinForms TextBox that can be limited to numeric input and that repaints a colored border after
' each paint message. When NumberOnly is on, KeyPress filters keystrokes, and the overridden Text
' property strips thousands separators on read and reparses and reformats through Double on write.
' Enter saves the text and the BackColor and shows the number without separators, Leave writes the
' text back through the setter, and Validated restores the color and sets TextChangeFlg.
' TextPropertyChanged is raised only by the Text setter.
Imports System.ComponentModel

Public Class CustomTextBox : Inherits TextBox

    Public Event TextPropertyChanged(ByVal sender As CustomTextBox, ByVal e As EventArgs)
    ''' <summary>
    ''' Text read on Enter, compared with the current text in Validated to set mTextChangeFlg.
    ''' </summary>
    Private mBeforeWord As String

    Private Const WM_PAINT As Integer = 15

    Private _allowBlank As Boolean = True
    Private _numberOnly As Boolean = False
    Private _defaultShowNumber As Boolean = False
    Private _colorChange As Boolean = True
    Private _focusColor As Color = Color.FromArgb(255, 255, 192)
    ''' <summary>
    ''' Captured on each Enter so Validated can restore the color that was in place before focus.
    ''' </summary>
    Private _defaultBackColor As Color
    Private _borderColor As Color = Color.FromArgb(100, 100, 100)
    Private _thousandSeparator As Boolean = False

    Private mTextChangeFlg As Boolean
    Private mTag2 As Object

    Public Overrides Property Text() As String
        Get
            ' With NumberOnly, a base text of "1,234 " reads as "1234", and an empty base text
            ' reads as "0".
            Dim outStr As String = MyBase.Text
            Try
                If Me.NumberOnly Then
                    outStr = outStr.Replace(",", "").Trim

                    If String.IsNullOrEmpty(outStr) Then
                        outStr = "0"
                    End If
                End If
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try

            If Me.NumberOnly And String.IsNullOrEmpty(outStr) Then
                outStr = "0"
            End If

            Return outStr
        End Get
        Set(ByVal value As String)
            Dim beforeWord As String = MyBase.Text
            Dim newWord As String = value
            Try
                If Me.NumberOnly Then
                    '値が代入されない時にBlankの可否で切り替え
                    If Not Me.AllowBlank And String.IsNullOrEmpty(value) Then
                        newWord = "0"
                    End If

                    If newWord.Length > 0 Then
                        '桁区切りを使用するか判定
                        If Me.ThousandSeparator Then
                            ' For example, "1234.5" becomes "1,234.5", while "1234.5" without
                            ' separators stays "1234.5". Text that Double.Parse rejects throws, so
                            ' the catch leaves the base text unchanged and raises no event.
                            newWord = String.Format("{0:#,0.####################}", Double.Parse(newWord))
                        Else
                            newWord = String.Format("{0}", Double.Parse(newWord))
                        End If
                    End If
                    MyBase.Text = newWord
                Else
                    MyBase.Text = value
                End If

                ' Compares base texts, so assigning an equal value raises no TextPropertyChanged.
                If beforeWord <> MyBase.Text Then
                    RaiseEvent TextPropertyChanged(Me, New System.EventArgs())
                End If
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try

        End Set
    End Property

    <Description("数字のみを受け入れる場合に、空文字列を許可するかを決めます")>
    Property AllowBlank As Boolean
        Get
            Return _allowBlank
        End Get
        Set(value As Boolean)
            _allowBlank = value
        End Set
    End Property

    <Description("数字のみを受け入れるか決めます")>
    Property NumberOnly As Boolean
        Get
            Return _numberOnly
        End Get
        Set(ByVal value As Boolean)
            _numberOnly = value
            ' Reading and writing back runs the current text through the getter and setter, so
            ' toggling the mode reformats what is shown at once.
            Me.Text = Me.Text
        End Set
    End Property

    <Description("フォーカスがあった時BackColorを変更します")>
    Property ColorChange As Boolean
        Get
            Return _colorChange
        End Get
        Set(ByVal value As Boolean)
            _colorChange = value
        End Set
    End Property

    <Description("フォーカスがあった時BackColorの色を設定します。")>
    Property FocusColor As Color
        Get
            Return _focusColor
        End Get
        Set(ByVal value As Color)
            _focusColor = value
        End Set
    End Property

    Protected ReadOnly Property DefaultBackColor As Color
        Get
            Return _defaultBackColor
        End Get
    End Property

    <Description("枠線の色を設定します。")>
    Property BorderColor As Color
        Get
            Return _borderColor
        End Get
        Set(ByVal value As Color)
            _borderColor = value
        End Set
    End Property

    <DefaultValue(False)>
    <Description("桁区切り")>
    Public Property ThousandSeparator As Boolean
        Get
            Return _thousandSeparator
        End Get
        Set(value As Boolean)
            _thousandSeparator = value
        End Set
    End Property

    <Description("入力の変更の有無")>
    <DefaultValue(False)>
    Protected ReadOnly Property TextChangeFlg As Boolean
        Get
            Return mTextChangeFlg
        End Get
    End Property

    <Description("Object型のデータを代入できます。")>
    Public Property Tag2 As Object
        Get
            Return Me.mTag2
        End Get
        Set(ByVal value As Object)
            Me.mTag2 = value
        End Set
    End Property


    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
    End Sub

    Private Sub ChangeBackColor()
        If Me.ReadOnly Or Me.Enabled Then Me.BackColor = Me.FocusColor
    End Sub

    Private Sub CustomTextBox_Enter(sender As Object, e As EventArgs) Handles Me.Enter
        mBeforeWord = sender.Text
        If Me._numberOnly Then
            If Not Me.Text = "" Then
                ' Shows the bare number while editing, so the separators added on Leave or
                ' Validated are not edited by hand.
                MyBase.Text = mBeforeWord.Replace(",", "")
            End If
        End If

        ' Must run before ChangeBackColor replaces BackColor; otherwise the focus color would be
        ' saved and restored.
        Me._defaultBackColor = Me.BackColor
        If Me.ColorChange Then
            Me.ChangeBackColor()
        End If
    End Sub

    Private Sub CustomTextBox_Validated(sender As Object, e As EventArgs) Handles Me.Validated
        Me.BackColor = Me.DefaultBackColor
        ' Uses the getter, so with NumberOnly "1,234" and "1234" count as unchanged.
        mTextChangeFlg = (Me.Text <> mBeforeWord)

        If Me._numberOnly Then
            ' A single character, or text that is not a number, is not reformatted here.
            If 1 < Len(Me.Text) AndAlso Double.TryParse(Me.Text, Nothing) Then
                If Me._thousandSeparator Then
                    MyBase.Text = String.Format("{0:#,0.####################}", Double.Parse(Me.Text))
                Else
                    Me.Text = Double.Parse(Me.Text)
                End If
            End If
        End If
    End Sub

    Private Sub CustomTextBox_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        Try
            If Me.NumberOnly Then
                ' WinForms raises Leave before Validated, so this setter formatting runs first,
                ' and a parse failure is caught here.
                Me.Text = Me.Text
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Protected Sub CustomTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Dim keychar As Integer

        Try
            keychar = Asc(e.KeyChar)

            If Me._numberOnly Then
                ' Turning off the IME keeps composed input from entering text without passing
                ' through this key filter.
                Me.ImeMode = Windows.Forms.ImeMode.Disable

                Select Case keychar
                    ' Digits, Backspace (8) and Enter (13) pass through unchanged.
                    Case 48 To 57, 8, 13
                    Case 45
                        ' A minus sign is accepted only if the text has none yet and the caret is
                        ' at position 0. For example, with "12" and the caret at 0, "-" is kept,
                        ' but with the caret at 2 it is rejected.
                        If Not InStr(Me.Text, "-") = 0 Then
                            keychar = 0
                        End If
                        If Not Me.SelectionStart = 0 Then
                            keychar = 0
                        End If
                    Case 46
                        ' Only one decimal point is allowed, checked against the text as the
                        ' getter returns it.
                        If Not InStr(Me.Text, ".") = 0 Then
                            keychar = 0
                        End If
                    Case Else
                        keychar = 0
                End Select

                If (keychar = 0) Then
                    ' Setting Handled keeps the TextBox from inserting the rejected character.
                    e.Handled = True
                Else
                    e.Handled = False
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim graphic As Graphics
        Dim rectangle As Rectangle

        ' The base control paints first, so the border drawn below stays on top of the text box's
        ' own drawing.
        MyBase.WndProc(m)

        If m.Msg = WM_PAINT Then
            graphic = Me.CreateGraphics()
            ' Width - 1 and Height - 1 are used because DrawRectangle covers one pixel more than
            ' its size, which keeps the right and bottom edges inside the control.
            rectangle = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)
            Using pen As New Pen(Me._borderColor)
                graphic.DrawRectangle(pen, rectangle)
            End Using
            graphic.Dispose()
        End If
    End Sub

End Class
