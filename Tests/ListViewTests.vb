' The Shift branches (Shift-click in WndProc, Shift in MouseDown) are left untested: ModifierKeys can't be set from a test.
Public Class ListViewTests

    ' Under Mono a real click lands on the list's inner rows control, so the messages are handed to the control's own WndProc.
    Class TestListView : Inherits CustomListView.CustomListView
        ''' <summary>
        ''' The point is 5 by 3 pixels inside the item, packed with y in the high 16 bits and x in
        ''' the low ones, so (25, 40) becomes (40 &lt;&lt; 16) Or 25 = 2621465.
        ''' </summary>
        Public Sub Send(ByVal msg As Integer, ByVal item As ListViewItem)
            Dim p = item.Bounds.Location + New Size(5, 3)
            Dim m = Message.Create(Handle, msg, IntPtr.Zero, New IntPtr((p.Y << 16) Or p.X))
            WndProc(m)
        End Sub
        ''' <summary>
        ''' A combined value such as Keys.A Or Keys.Control carries the modifier inside the
        ''' KeyEventArgs.
        ''' </summary>
        Public Sub PressKey(ByVal keyData As Keys)
            OnKeyDown(New KeyEventArgs(keyData))
        End Sub
    End Class

    Private Function NewList(Optional ByVal rows As String() = Nothing) As TestListView
        Dim list As New TestListView With {.View = View.Details, .Size = New Size(260, 160)}
        list.Columns.Add("ID", 50).Tag = CustomListView.CustomListView.gTypeSortArrange.ComparerSize
        list.Columns.Add("Name", 60).Tag = CustomListView.CustomListView.gTypeSortArrange.ComparerString
        list.Columns.Add("Date", 80).Tag = CustomListView.CustomListView.gTypeSortArrange.ComparerDate
        list.Columns.Add("Note", 60).Tag = CustomListView.CustomListView.gTypeSortArrange.NoSort
        ' Each row's ID also goes into Tag as an Integer, which ListViewItemTag and
        ' SelectedRecord_ID are compared against; CInt throws if the first cell is not numeric.
        For Each row In If(rows, {"3|Cherry|2024/03/01", "12|Apple|2023/11/20", "7|Banana|2025/01/15", "5|Date|2022/06/30"})
            Dim cells = row.Split("|"c)
            list.Items.Add(New ListViewItem(cells) With {.Tag = CInt(cells(0))})
        Next
        list.Set_ListView()
        Return list
    End Function

    Private Function Column(ByVal list As ListView, Optional ByVal index As Integer = 0) As String
        ' Joining one column in item order makes a sort readable as one string, though IDs with
        ' commas, such as "1,200", blend into the separators.
        Return String.Join(",", list.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(index).Text))
    End Function

    <Fact>
    Sub SorterSortsByTheColumnsComparerWithArrows()
        Dim list = NewList()
        ' With ListViewItemTag set to 7, the row tagged 7 is selected after each sort and
        ' CurrentCursor follows it: index 1 in 12,7,5,3 and index 2 in 3,5,7,12.
        list.ListViewItemTag = 7
        Using form = Host(list)
            ' The first DoSort on a column sorts descending by number and puts ▼ before the header
            ' text, and a second one reverses to ascending with ▲.
            list.Sorter(0, CustomListView.CustomListView.gTypeSortAction.DoSort)
            Assert.Equal("12,7,5,3", Column(list))
            Assert.Equal("▼ID", list.Columns(0).Text)
            Assert.Equal(1, list.CurrentCursor)
            Assert.True(list.Items(1).Selected)
            list.Sorter(0, CustomListView.CustomListView.gTypeSortAction.DoSort)
            Assert.Equal("3,5,7,12", Column(list))
            Assert.Equal("▲ID", list.Columns(0).Text)
            Assert.Equal(2, list.CurrentCursor)

            ' Sorting another column removes the arrow from the old header; dates descending are
            ' 2025, 2024, 2023, 2022, which gives IDs 7, 3, 12, 5.
            list.Sorter(2, CustomListView.CustomListView.gTypeSortAction.DoSort)
            Assert.Equal("7,3,12,5", Column(list))
            Assert.Equal("ID", list.Columns(0).Text)
            Assert.Equal("▼Date", list.Columns(2).Text)
            list.Items.Add(New ListViewItem({"9", "Fig", "2026/01/01"}) With {.Tag = 9})
            ' NoSort sorts again in the current direction without toggling, so the new 2026 row
            ' goes first and the header keeps ▼.
            list.Sorter(2, CustomListView.CustomListView.gTypeSortAction.NoSort)
            Assert.Equal("9,7,3,12,5", Column(list))
            Assert.Equal("▼Date", list.Columns(2).Text)

            ' Two DoSort calls on Name give descending, then ascending.
            list.Sorter(1, CustomListView.CustomListView.gTypeSortAction.DoSort)
            list.Sorter(1, CustomListView.CustomListView.gTypeSortAction.DoSort)
            Assert.Equal("Apple,Banana,Cherry,Date,Fig", Column(list, 1))
            ' A NoSort-tagged column leaves the order and the ▲ on Name unchanged and gets no
            ' arrow itself.
            list.Sorter(3, CustomListView.CustomListView.gTypeSortAction.DoSort)
            Assert.Equal("Note", list.Columns(3).Text)
            Assert.Equal("▲Name", list.Columns(1).Text)
            Assert.Equal("Apple,Banana,Cherry,Date,Fig", Column(list, 1))

            ' Set_ListView after columns go forgets the sorted column (asserted first: a stale one stops in Sorter's message box).
            list.Sorter(2, CustomListView.CustomListView.gTypeSortAction.DoSort)
            ' Removing from the end, index 3 and then 2, keeps the second index valid.
            list.Columns.RemoveAt(3)
            list.Columns.RemoveAt(2)
            list.Set_ListView()
            Assert.Null(list.ListViewCurrentColumn)
            list.Sorter(0, CustomListView.CustomListView.gTypeSortAction.DoSort)
            Assert.Equal("▼ID", list.Columns(0).Text)
        End Using
    End Sub

    <Fact>
    Sub StandardMoveRecordMovesTheCursorAndStopsAtTheEnds()
        Dim list = NewList()
        Using form = Host(list)
            ' Each tuple is (argument, expected cursor, expected ID) for the rows 3, 12, 7, 5; the
            ' expectations make 0 next, 1 previous, 2 first and 3 last, and at either end the
            ' cursor stays put.
            Dim moves = {(0, 1, 12), (3, 3, 5), (0, 3, 5), (1, 2, 7), (2, 0, 3), (1, 0, 3)}
            For Each move In moves
                list.StandardMoveRecord(move.Item1)
                Assert.Equal(move.Item2, list.CurrentCursor)
                Assert.Equal(move.Item3, list.SelectedRecord_ID)
                ' After each move exactly one row is selected, the cursor row.
                Assert.Equal({move.Item2}, list.SelectedIndices.Cast(Of Integer))
            Next
        End Using
    End Sub

    <Fact>
    Sub ClicksToggleRowsAndDoubleClickKeepsOne()
        ' Win32 message codes for a left-button press and a left-button double-click.
        Const WM_LBUTTONDOWN = &H201, WM_LBUTTONDBLCLK = &H203
        Dim list = NewList()
        ' With SelectWithoutControl, plain clicks toggle rows as Ctrl-clicks would: rows 0 and 2
        ' end up selected together, and clicking 0 again drops it.
        list.SelectWithoutControl = True
        Dim clicked As ListViewItem = Nothing
        AddHandler list.ItemDoubleClicked, Sub(sender, e) clicked = e.Item
        Using form = Host(list)
            list.Send(WM_LBUTTONDOWN, list.Items(0))
            list.Send(WM_LBUTTONDOWN, list.Items(2))
            Assert.Equal({0, 2}, list.SelectedIndices.Cast(Of Integer))
            Assert.Same(list.Items(2), list.LastSelectedItem)
            list.Send(WM_LBUTTONDOWN, list.Items(0))
            Assert.Equal({2}, list.SelectedIndices.Cast(Of Integer))
            list.Send(WM_LBUTTONDOWN, list.Items(1))
            ' A double-click leaves only its own row selected, even after row 1 was toggled on,
            ' and raises ItemDoubleClicked with that item.
            list.Send(WM_LBUTTONDBLCLK, list.Items(3))
            Assert.Equal({3}, list.SelectedIndices.Cast(Of Integer))
            Assert.Same(list.Items(3), clicked)
        End Using
    End Sub

    <Fact>
    Sub CtrlASelectsEveryRow()
        Dim list = NewList()
        Using form = Host(list)
            list.PressKey(Keys.A Or Keys.Control)
            Assert.Equal(4, list.SelectedIndices.Count)
        End Using
    End Sub

    <Fact>
    Sub SelectItemSelectsAndAnchorsTheRow()
        Dim list = NewList()
        Using form = Host(list)
            ' SelectItem both selects the row and sets LastSelectedItem, as a click does.
            list.SelectItem(list.Items(2))
            Assert.True(list.Items(2).Selected)
            Assert.Same(list.Items(2), list.LastSelectedItem)
        End Using
    End Sub

    <Fact>
    Sub ComparersSortAnyListViewWithTextLast()
        ' A plain ListView is used, so the comparers are shown to work as ListViewItemSorter on
        ' any list.
        Dim list As New ListView With {.View = View.Details, .Size = New Size(260, 160)}
        list.Columns.Add("Size")
        list.Columns.Add("Date")
        For Each row In {"3,000,000,000|2024/03/01", "n/a|unknown", "1,200|2023/11/20", "30|2025/01/15"}
            list.Items.Add(New ListViewItem(row.Split("|"c)))
        Next
        Using form = Host(list)
            ' ComparerSize reads numbers with thousands commas, including 3,000,000,000, which is
            ' beyond Integer range, and keeps the non-numeric "n/a" last in both directions.
            list.ListViewItemSorter = New CustomListView.ComparerSize(0, CustomListView.ListViewItemComparer.gOrderType.asc)
            Assert.Equal("30,1,200,3,000,000,000,n/a", Column(list))
            list.ListViewItemSorter = New CustomListView.ComparerSize(0, CustomListView.ListViewItemComparer.gOrderType.desc)
            Assert.Equal("3,000,000,000,1,200,30,n/a", Column(list))
            ' ComparerDate likewise keeps the unparsable "unknown" last whether ascending or
            ' descending.
            list.ListViewItemSorter = New CustomListView.ComparerDate(1, CustomListView.ListViewItemComparer.gOrderType.asc)
            Assert.Equal("2023/11/20,2024/03/01,2025/01/15,unknown", Column(list, 1))
            list.ListViewItemSorter = New CustomListView.ComparerDate(1, CustomListView.ListViewItemComparer.gOrderType.desc)
            Assert.Equal("2025/01/15,2024/03/01,2023/11/20,unknown", Column(list, 1))
            ' ComparerString compares plain text, so in descending order "unknown" comes first,
            ' before the digit-led dates.
            list.ListViewItemSorter = New CustomListView.ComparerString(1, CustomListView.ListViewItemComparer.gOrderType.desc)
            Assert.Equal("unknown,2025/01/15,2024/03/01,2023/11/20", Column(list, 1))
            ' ComparerName takes only the column and is expected to sort ascending here.
            list.ListViewItemSorter = New CustomListView.ComparerName(1)
            Assert.Equal("2023/11/20,2024/03/01,2025/01/15,unknown", Column(list, 1))
        End Using
    End Sub

End Class
