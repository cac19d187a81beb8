' Example host: one form, built in code, with each of the five controls and a few items of data.
Module Program

    ''' <summary>
    ''' Returns a 100x30 bitmap filled with one solid colour, the same size as the button below;
    ''' Using disposes the Graphics object, while the bitmap itself goes back to the caller.
    ''' </summary>
    Private Function StateImage(ByVal fill As Color) As Bitmap
        Dim bmp As New Bitmap(100, 30)
        Using g = Graphics.FromImage(bmp)
            g.Clear(fill)
        End Using
        Return bmp
    End Function

    Sub Main()
        ' Called before any form or control is created, so that visual styles apply to all of
        ' them.
        Application.EnableVisualStyles()
        Dim form As New Form With {.Text = "Example", .ClientSize = New Size(440, 330)}

        Dim picker As New CustomDateTimePicker.CustomDateTimePicker With {.Location = New Point(10, 10), .Width = 200}

        Dim list As New CustomListView.CustomListView With {.Location = New Point(10, 40), .Size = New Size(420, 130),
            .View = View.Details, .FullRowSelect = True, .SelectWithoutControl = True}
        ' Each column's Tag carries one gTypeSortArrange value, and the Note column gets NoSort.
        list.Columns.Add("ID", 50).Tag = CustomListView.CustomListView.gTypeSortArrange.ComparerSize
        list.Columns.Add("Name", 120).Tag = CustomListView.CustomListView.gTypeSortArrange.ComparerString
        list.Columns.Add("Date", 110).Tag = CustomListView.CustomListView.gTypeSortArrange.ComparerDate
        list.Columns.Add("Note", 120).Tag = CustomListView.CustomListView.gTypeSortArrange.NoSort
        ' Each string is split on "|" into four cells in column order, so
        ' "12|Apple|2023/11/20|green" gives ID 12 and Name Apple.
        For Each row In {"3|Cherry|2024/03/01|red", "12|Apple|2023/11/20|green", "7|Banana|2025/01/15|yellow"}
            Dim cells = row.Split("|"c)
            ' The item's Tag holds the ID converted to an integer, and CInt throws if the first
            ' cell is not numeric.
            list.Items.Add(New ListViewItem(cells) With {.Tag = CInt(cells(0))})
        Next
        list.Set_ListView()
        ' A click on a header passes that column's index to Sorter with DoSort.
        AddHandler list.ColumnClick, Sub(sender, e) list.Sorter(e.Column, CustomListView.CustomListView.gTypeSortAction.DoSort)
        ' A double-clicked item's first cell, its ID, becomes the form title.
        AddHandler list.ItemDoubleClicked, Sub(sender, e) form.Text = e.Item.Text

        Dim number As New ComTextBox.CustomTextBox With {.Location = New Point(10, 180), .Width = 200,
            .NumberOnly = True, .ThousandSeparator = True}
        number.Text = "1234567"

        Dim combo As New CustomComboBox.CustomComboBox With {.Location = New Point(10, 210), .Width = 200}
        combo.Items.AddRange(New Object() {"Tokyo", "Osaka", "Nagoya"})
        Dim comboList As New CustomComboBox.CustomComboBox With {.Location = New Point(220, 210), .Width = 200,
            .DropDownStyle = ComboBoxStyle.DropDownList}
        comboList.Items.AddRange(New Object() {"Small", "Medium", "Large"})
        ' With DropDownList no free text can be typed, so index 0 preselects "Small" instead of
        ' leaving the box empty.
        comboList.SelectedIndex = 0

        Dim button As New CustomImageButton.CustomImageButton With {.Location = New Point(10, 250), .Size = New Size(100, 30),
            .NormalImage = StateImage(Color.SteelBlue), .HoverImage = StateImage(Color.LightSkyBlue),
            .PressedImage = StateImage(Color.Navy), .DisabledImage = StateImage(Color.Gray)}

        ' Application.Run then shows the form and runs the message loop until the form closes.
        form.Controls.AddRange(New Control() {picker, list, number, combo, comboList, button})
        Application.Run(form)
    End Sub

End Module
