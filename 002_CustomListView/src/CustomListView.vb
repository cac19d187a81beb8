' Extends the Windows Forms ListView with record navigation, click-to-sort columns and an optional
' mode in which a plain click toggles selection. Sorter reads each column's Tag to choose one of
' the comparers at the end of the file, keeps one order per column in mColumnsSortMemory, marks
' the header with an arrow and then reselects the row whose Tag matches ListViewItemTag.
' StandardMoveRecord and Sorter both treat mCurrentCursor as the index of the current row.
' Set_ListView must run after the columns exist and before the first Sorter call. WndProc,
' SelectItem and the key and mouse handlers share LastSelectedItem and LastLastSelectedItem to
' build shift ranges.
Imports System.ComponentModel

Public Class CustomListView : Inherits ListView

    
    Protected mobjListView As ListView
    ''' <summary>
    ''' One slot per column, sized by Set_ListView. Nothing means the column has no remembered
    ''' order. Sorter sets a slot the first time its column is sorted and clears the previous
    ''' column's slot when the sort column changes.
    ''' </summary>
    Protected mColumnsSortMemory() As ListViewItemComparer.gOrderType?
    ''' <summary>
    ''' After each sort, Sorter compares this value with every item's Tag and selects the first item
    ''' that matches.
    ''' </summary>
    Private mListViewItemTag As Integer
    ''' <summary>
    ''' Index of the column sorted last, or Nothing before any sort. Sorter uses it to forget the
    ''' order of the previously sorted column.
    ''' </summary>
    Private mListViewCurrentColumn As Integer?
    ''' <summary>
    ''' Index of the row treated as current. StandardMoveRecord and Sorter deselect this row before
    ''' they select another, so it must stay within Items.
    ''' </summary>
    Private mCurrentCursor As Integer
    Private mSelectedRecord_ID As Integer
    Private mSelectWithoutControl As Boolean = False

    Public Class ItemDoubleClickedEventArgs
        Inherits EventArgs
        Public Item As ListViewItem = Nothing       ' The item that was double-clicked

        Sub New(ByVal Item As ListViewItem)
            Me.Item = Item
        End Sub
    End Class

    Public Delegate Sub ItemDoubleClickedEventHandler(ByVal sender As Object, ByVal e As ItemDoubleClickedEventArgs)

    Public Enum gTypeMoveCursor
        MoveNext = 0
        MovePrevious = 1
        MoveFirst = 2
        MoveEnd = 3
    End Enum
    Public Enum gTypeSortAction
        NoSort = 0
        DoSort = 1
    End Enum
    Public Enum gTypeSortArrange
        NoSort = 0
        ComparerSize = 1
        ComparerDate = 2
        ComparerString = 3
    End Enum

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        ' 通常の描画を行う
        MyBase.OnPaint(e)
    End Sub

    Public Sub New()
        InitializeComponent()
        ' A new control starts with no sort column and with row 0 as the current row.
        Me.mListViewCurrentColumn = Nothing
        Me.mCurrentCursor = 0
    End Sub
    Public Sub Set_ListView()
        ' Call this after the columns are added and again whenever their count changes. It also
        ' clears every remembered order and the current column.
        ReDim mColumnsSortMemory(0 To Me.Columns.Count - 1)
        Me.mListViewCurrentColumn = Nothing
    End Sub
    Public Property ListViewItemTag() As Integer
        Get
            Return mListViewItemTag
        End Get
        Set(ByVal value As Integer)
            mListViewItemTag = value
        End Set
    End Property
    Public Property ListViewCurrentColumn() As Integer?
        Get
            Return mListViewCurrentColumn
        End Get
        Set(ByVal value As Integer?)
            mListViewCurrentColumn = value
        End Set
    End Property
    Public Property CurrentCursor() As Integer
        Get
            Return mCurrentCursor
        End Get
        Set(ByVal Value As Integer)
            mCurrentCursor = Value
        End Set
    End Property
    Public Property SelectedRecord_ID() As Integer
        Get
            Return mSelectedRecord_ID
        End Get
        Set(ByVal Value As Integer)
            mSelectedRecord_ID = Value
        End Set
    End Property
    <Description("Ctrlキーを使わずに複数選択できるようにする場合は True")>
    Public Property SelectWithoutControl() As Boolean
        Get
            Return Me.mSelectWithoutControl
        End Get
        Set(ByVal value As Boolean)
            Me.mSelectWithoutControl = value
        End Set
    End Property
    ''' <summary>
    ''' MoveType takes a gTypeMoveCursor value. Any other number only clears the current row's
    ''' selection and scrolls to it. The list must not be empty, mCurrentCursor must be a valid
    ''' index, and column 0 of the target row must parse as an Integer, or an exception is thrown.
    ''' </summary>
    Public Sub StandardMoveRecord(ByVal MoveType As Integer)
        '
        '選択レコードの移動 TYP 0:次 1:前　2:初めRec 3:末尾Rec
        '
        Me.Focus()
        ' The old row is deselected first so that only the target row stays selected once a case
        ' has run.
        Me.Items(Me.mCurrentCursor).Selected = False
        Select Case MoveType
            Case Is = gTypeMoveCursor.MoveNext
                Dim ListEnd As Integer = Me.Items.Count - 1
                ' Moves are clamped at the ends. With 5 items and the cursor at 4, MoveNext
                ' selects row 4 again and the cursor stays at 4.
                If CurrentCursor = ListEnd Then
                    Me.Items(ListEnd).Selected = True
                    ' The record ID always comes from the text of the first column of the newly
                    ' selected row.
                    mSelectedRecord_ID = Integer.Parse(Me.Items.Item(ListEnd).SubItems.Item(0).Text)
                    Me.mCurrentCursor = ListEnd
                Else
                    Me.Items.Item(Me.mCurrentCursor + 1).Selected = True
                    mSelectedRecord_ID = Integer.Parse(Me.Items.Item(Me.mCurrentCursor + 1).SubItems.Item(0).Text)
                    Me.mCurrentCursor = Me.mCurrentCursor + 1
                End If
            Case Is = gTypeMoveCursor.MovePrevious
                ' Clamped at the top the same way. At row 0, MovePrevious selects row 0 again.
                If CurrentCursor = 0 Then
                    Me.Items(0).Selected = True
                    mSelectedRecord_ID = Integer.Parse(Me.Items.Item(0).SubItems.Item(0).Text)
                    Me.mCurrentCursor = 0
                Else
                    Me.Items.Item(Me.mCurrentCursor - 1).Selected = True
                    mSelectedRecord_ID = Integer.Parse(Me.Items.Item(Me.mCurrentCursor - 1).SubItems.Item(0).Text)
                    Me.mCurrentCursor = Me.mCurrentCursor - 1
                End If
            Case Is = gTypeMoveCursor.MoveFirst
                Me.Items(0).Selected = True
                mSelectedRecord_ID = Integer.Parse(Me.Items.Item(0).SubItems.Item(0).Text)
                Me.mCurrentCursor = 0
            Case Is = gTypeMoveCursor.MoveEnd
                Dim ListEnd As Integer = Me.Items.Count - 1
                Me.Items(ListEnd).Selected = True
                mSelectedRecord_ID = Integer.Parse(Me.Items.Item(ListEnd).SubItems.Item(0).Text)
                Me.mCurrentCursor = ListEnd
        End Select
        ' Scrolls so the new current row is on screen.
        Me.EnsureVisible(Me.mCurrentCursor)
    End Sub
    ''' <summary>
    ''' The column's Tag holds a gTypeSortArrange value that picks the comparer. In action, NoSort
    ''' keeps the remembered order and only redraws the arrow and reapplies the sorter, while DoSort
    ''' reverses the order. Any exception is shown in a message box rather than passed to the
    ''' caller.
    ''' </summary>
    Public Sub Sorter(ByVal actionColumn As Integer, ByVal action As gTypeSortAction)
        '
        ' タイトルクリックによる列での並び替え
        '
        Dim sUp As String = "▼"
        Dim sDown As String = "▲"
        Dim sAdd As String = ""
        Try
            ' Under late binding, a Tag of Nothing compares equal to 0, so a column with no Tag is
            ' treated like NoSort and clicking it does nothing.
            If Me.Columns(actionColumn).Tag = gTypeSortArrange.NoSort Then
                Exit Sub
            End If
            ' Before the first sort mListViewCurrentColumn is Nothing. The nullable comparison
            ' then yields Nothing, which If treats as False, so no slot is cleared.
            If mListViewCurrentColumn <> actionColumn Then
                mColumnsSortMemory(mListViewCurrentColumn) = Nothing
            End If
            mListViewCurrentColumn = actionColumn
            ' A column sorted for the first time, or again after another column was sorted, always
            ' starts descending with the ▼ mark, whatever action is.
            If mColumnsSortMemory(actionColumn) Is Nothing Then
                mColumnsSortMemory(actionColumn) = ListViewItemComparer.gOrderType.desc
                sAdd = sUp
            Else
                ' DoSort is 1 and therefore true, and NoSort is 0 and false. With a column at
                ' desc, a DoSort click switches it to asc and shows ▲.
                If action Then
                    Select Case mColumnsSortMemory(actionColumn)
                        Case ListViewItemComparer.gOrderType.desc
                            mColumnsSortMemory(actionColumn) = ListViewItemComparer.gOrderType.asc
                            sAdd = sDown
                        Case ListViewItemComparer.gOrderType.asc
                            mColumnsSortMemory(actionColumn) = ListViewItemComparer.gOrderType.desc
                            sAdd = sUp
                    End Select
                Else
                    Select Case mColumnsSortMemory(actionColumn)
                        Case ListViewItemComparer.gOrderType.desc
                            sAdd = sUp
                        Case ListViewItemComparer.gOrderType.asc
                            sAdd = sDown
                    End Select
                End If
            End If
            ' Both marks are stripped from every header so that only the sorted column keeps an
            ' arrow. The chosen mark is then put in front of that column's text.
            For i As Integer = 0 To Me.Columns.Count - 1
                Me.Columns(i).Text = Replace(Me.Columns(i).Text, sDown, "")
            Next
            For i As Integer = 0 To Me.Columns.Count - 1
                Me.Columns(i).Text = Replace(Me.Columns(i).Text, sUp, "")
            Next
            Me.Columns(actionColumn).Text = sAdd & Me.Columns(actionColumn).Text
            ' Setting ListViewItemSorter makes the ListView sort with the new comparer. The
            ' remembered order is passed in, and the comparer flips its sign for desc.
            Select Case Me.Columns(actionColumn).Tag
                Case Is = CustomListView.gTypeSortArrange.ComparerSize
                    Me.ListViewItemSorter = New ComparerSize(actionColumn, mColumnsSortMemory(actionColumn))
                Case Is = CustomListView.gTypeSortArrange.ComparerDate
                    Me.ListViewItemSorter = New ComparerDate(actionColumn, mColumnsSortMemory(actionColumn))
                Case Is = CustomListView.gTypeSortArrange.ComparerString
                    Me.ListViewItemSorter = New ComparerString(actionColumn, mColumnsSortMemory(actionColumn))
            End Select
            ' Once sorted, the row whose Tag equals ListViewItemTag is selected again and scrolled
            ' into view, and the cursor follows it to its new index.
            For i As Integer = 0 To Me.Items.Count - 1
                If Me.Items(i).Tag = mListViewItemTag Then
                    Me.Focus()
                    Me.Items(Me.mCurrentCursor).Selected = False
                    Me.Items(i).Selected = True
                    Me.EnsureVisible(i)
                    Me.mCurrentCursor = i
                    Exit For
                End If
            Next
        Catch e As Exception
            MsgBox(e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Raised only from WndProc, so it fires only while SelectWithoutControl is True.
    ''' </summary>
    Public Event ItemDoubleClicked As ItemDoubleClickedEventHandler
    ''' <summary>
    ''' The most recently selected item. It is the anchor for a shift-click range.
    ''' </summary>
    Public LastSelectedItem As ListViewItem = Nothing
    ''' <summary>
    ''' The item selected before LastSelectedItem. The MouseDown handler selects the range between
    ''' these two items.
    ''' </summary>
    Private LastLastSelectedItem As ListViewItem = Nothing

    ''' <summary>
    ''' While SelectWithoutControl is True, left button down and double-click messages are handled
    ''' here and not passed to the base ListView, so the default selection that replaces the current
    ''' one never runs. All other messages go to the base class.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_LBUTTONDOWN As Integer = &H201         ' Left mouse button down message. Not defined in .NET
        Const WM_LBUTTONDBLCLK As Integer = &H203       ' Left mouse button double-click message. Not defined in .NET

        Dim MouseLocation As Point = Nothing
        Dim inx_start As Integer = -1
        Dim inx_end As Integer = -1

        ' Override Window Messages

        ' Capture and interpret all mouse button events
        '   デフォルトの ListView の挙動をインターセプトする (横取りする) ことにより、
        '   Ctrl キーなしで複数選択できるようにする
        If mSelectWithoutControl Then
            Select Case m.Msg

                Case WM_LBUTTONDOWN
                    ' Retrieve X (low word) and Y (high word) from LPARAM
                    MouseLocation = New Point(m.LParam.ToInt32 And &HFFFF, m.LParam.ToInt32 >> 16)

                    ' Get the item that was clicked, if any
                    Dim clickedItem As ListViewItem = GetItemAt(MouseLocation.X, MouseLocation.Y)

                    ' Shift select ?
                    If Not (clickedItem Is Nothing) AndAlso Not (LastSelectedItem Is Nothing) AndAlso (ModifierKeys = Keys.Shift) Then
                        ' *** 要素の選択機能 ***
                        '     直前に選択された項目からシフト+クリックにより選択された項目までを選択する
                        inx_start = Math.Min(LastSelectedItem.Index, clickedItem.Index)
                        inx_end = Math.Max(LastSelectedItem.Index, clickedItem.Index)
                        ' 定義した範囲 (範囲) の要素をSHIFTキーを押しながらクリックしながら選択する
                        BeginUpdate()
                        For lpt As Integer = inx_start To inx_end
                            SelectedIndices.Add(lpt)
                        Next
                        EndUpdate()
                    Else
                        If Not (clickedItem Is Nothing) Then
                            ' *** 要素の選択機能　行の選択状態のセクション ***
                            ' トグル選択は、アイテムがクリックされるたびに行われなければなりません。
                            ' アイテムが現在選択されているかどうかをテストし、それに応じて動作する
                            If clickedItem.Selected Then
                                ' Deselect it
                                SelectedIndices.Remove(clickedItem.Index)
                                ' When the anchor item is deselected, the anchor is dropped, so
                                ' the next shift-click acts as a plain toggle.
                                If LastSelectedItem Is clickedItem Then LastSelectedItem = Nothing
                            Else
                                ' 選択
                                SelectedIndices.Add(clickedItem.Index)
                                ' Shifting the pair here keeps the two most recent selections for
                                ' the MouseDown range.
                                LastLastSelectedItem = LastSelectedItem
                                LastSelectedItem = clickedItem
                            End If
                        End If
                    End If
                    Me.Focus()
                    '
                Case WM_LBUTTONDBLCLK
                    MouseLocation = New Point(m.LParam.ToInt32 And &HFFFF, m.LParam.ToInt32 >> 16)
                    Dim clickedItem As ListViewItem = GetItemAt(MouseLocation.X, MouseLocation.Y)
                    If Not (clickedItem Is Nothing) Then
                        ' *** シングルクリック項目で現在選択されている項目を上書きする
                        SelectedIndices.Clear()
                        ' 単一選択モードの場合と同じように動作
                        LastLastSelectedItem = Nothing
                        LastSelectedItem = clickedItem
                        SelectedIndices.Add(clickedItem.Index)
                        RaiseEvent ItemDoubleClicked(Me, New ItemDoubleClickedEventArgs(clickedItem))
                    End If
                    Me.Focus()

                Case Else
                    MyBase.WndProc(m)
            End Select
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    ''' <summary>
    ''' Ctrl+A adds every row to the selection. The older anchor is cleared so that a later
    ''' shift-click cannot reuse a range from before the select-all.
    ''' </summary>
    Private Sub CustomListView_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.A AndAlso e.Control Then
            BeginUpdate()
            For lpt As Integer = 0 To Me.Items.Count - 1
                SelectedIndices.Add(lpt)
            Next
            LastLastSelectedItem = Nothing
            EndUpdate()
        End If
    End Sub

    ''' <summary>
    ''' When Shift is held and both recorded items exist, every row between the last two selected
    ''' items is added to the selection. For example, LastSelectedItem at 2 and LastLastSelectedItem
    ''' at 5 adds rows 2 to 5.
    ''' </summary>
    Private Sub CustomListView_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        ' 連続選択を強制する
        ' Simulate Mulitselect behavior (Win XP):
        ' - シフト + クリックで、最後に選択された 2 つのエントリの間を選択する。
        Dim inx_start As Integer = -1
        Dim inx_end As Integer = -1
        If ModifierKeys = Keys.Shift Then
            If Not LastSelectedItem Is Nothing AndAlso Not LastLastSelectedItem Is Nothing Then
                inx_start = Math.Min(LastSelectedItem.Index, LastLastSelectedItem.Index)
                inx_end = Math.Max(LastSelectedItem.Index, LastLastSelectedItem.Index)
                ' 定義した範囲 (範囲) の要素をSHIFTキーを押しながらクリックしながら選択する
                BeginUpdate()
                For lpt As Integer = inx_start To inx_end
                    SelectedIndices.Add(lpt)
                Next
                EndUpdate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selects the item in code and records it as the newest anchor, pushing the previous anchor
    ''' back. lvi must not be Nothing.
    ''' </summary>
    Public Sub SelectItem(ByVal lvi As ListViewItem)
        ' Save previous selection
        LastLastSelectedItem = LastSelectedItem
        LastSelectedItem = lvi
        lvi.Selected = True
    End Sub

End Class

''' <summary>
''' Shared base for the sort comparers. It holds the subitem index to compare and the order. Each
''' subclass negates its result when the order is desc, which is 1 and so true.
''' </summary>
Public MustInherit Class ListViewItemComparer
    Implements IComparer

    Protected column As Integer = 0
    Public MustOverride Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
    Public Enum gOrderType
        asc = 0
        desc = 1
    End Enum
    Public Sub New()
        column = 0
    End Sub
    Public Sub New(ByVal subitemIndex As Integer, ByVal order As gOrderType)
        column = subitemIndex
        _orderArrange = order
    End Sub
    ''' <summary>
    ''' Stays at asc, the enum's first value, when the parameterless constructor is used.
    ''' </summary>
    Private _orderArrange As gOrderType
    Public Property OrderArrange() As gOrderType
        Get
            Return _orderArrange
        End Get
        Set(ByVal value As gOrderType)
            _orderArrange = value
        End Set
    End Property

End Class

Public Class ComparerString : Inherits ListViewItemComparer

    Public Sub New(ByVal subitemIndex As Integer, ByVal order As gOrderType)
        MyBase.New(subitemIndex, order)
    End Sub

    Public Overrides Function Compare(ByVal x As Object, ByVal y As Object) As Integer
        Dim listviewX As ListViewItem = CType(x, ListViewItem)
        Dim listviewY As ListViewItem = CType(y, ListViewItem)
        ' Compares the subitem texts with the current culture's string rules. asc keeps the
        ' result, and desc negates it.
        Dim i As Integer = [String].Compare(listviewX.SubItems(column).Text, listviewY.SubItems(column).Text)
        If Me.OrderArrange Then
            i = i * -1
        End If
        Return (i)
    End Function

End Class
Public Class ComparerSize : Inherits ListViewItemComparer

    Public Sub New(ByVal subitemIndex As Integer, ByVal order As gOrderType)
        MyBase.New(subitemIndex, order)
    End Sub
    Public Overrides Function Compare(ByVal x As Object, ByVal y As Object) As Integer
        Dim listviewX As ListViewItem = CType(x, ListViewItem)
        Dim listviewY As ListViewItem = CType(y, ListViewItem)
        ' Text that does not fit a Long after removing commas counts as non-numeric, while
        ' "3,000,000,000" is a number. These early returns skip the order flip, so non-numeric rows
        ' stay after numeric rows in both orders.
        If Not (Long.TryParse(listviewX.SubItems(column).Text.Replace(",", ""), Nothing)) Then Return 1
        If Not (Long.TryParse(listviewY.SubItems(column).Text.Replace(",", ""), Nothing)) Then Return -1
        ' Math.Sign reduces the Long difference to -1, 0 or 1 before it is stored in an Integer.
        Dim i As Integer = Math.Sign(CLng(listviewX.SubItems(column).Text) - CLng(listviewY.SubItems(column).Text))
        If Me.OrderArrange Then
            i = i * -1
        End If
        Return (i)
    End Function

End Class
Public Class ComparerDate : Inherits ListViewItemComparer

    Public Sub New(ByVal subitemIndex As Integer, ByVal order As gOrderType)
        MyBase.New(subitemIndex, order)
    End Sub
    Public Overrides Function Compare(ByVal x As Object, ByVal y As Object) As Integer
        Dim listviewX As ListViewItem = CType(x, ListViewItem)
        Dim listviewY As ListViewItem = CType(y, ListViewItem)
        ' A row whose text does not parse as a date returns 1 before the order flip, so such rows
        ' sort after dated rows in both orders. Parsing uses the current culture.
        If Not (Date.TryParse(listviewX.SubItems(column).Text, Nothing)) Then Return 1
        If Not (Date.TryParse(listviewY.SubItems(column).Text, Nothing)) Then Return -1
        Dim i As Integer = Date.Compare(Date.Parse(listviewX.SubItems(column).Text), Date.Parse(listviewY.SubItems(column).Text))
        If Me.OrderArrange Then
            i = i * -1
        End If
        Return (i)
    End Function

End Class
''' <summary>
''' Stand-alone comparer that always sorts the chosen subitem's text in ascending order. It has no
''' order setting, and Sorter does not use it.
''' </summary>
Public Class ComparerName : Implements IComparer

    Private column As Integer = 0

    Public Sub New()
        column = 0
    End Sub
    Public Sub New(ByVal subitemIndex As Integer)
        column = subitemIndex
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim listviewX As ListViewItem = CType(x, ListViewItem)
        Dim listviewY As ListViewItem = CType(y, ListViewItem)
        Return [String].Compare(listviewX.SubItems(column).Text, listviewY.SubItems(column).Text)
    End Function


End Class
