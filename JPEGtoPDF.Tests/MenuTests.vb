Imports JPEGtoPDF

Public Class MenuTests

    ' Lists name|folder pairs, selects the rows given, right-clicks the list and, in the menu that
    ' shows, clicks the item with that caption when it is enabled. Returns whether it was enabled.
    Private Shared Function RightClickAndChoose(ByVal caption As String, ByVal items() As String, ByVal ParamArray selectedRows() As Integer) As Boolean
        Dim form As frmMulti = FreshWindow()
        Dim itemEnabled As Boolean = False
        Dim chooser As New Timer() With {.Interval = 50}

        For Each nameAndFolder As String In items
            form.ListView1.Items.Add(nameAndFolder.Split("|"c)(0)).Tag = nameAndFolder.Split("|"c)(1)
        Next
        For Each row As Integer In selectedRows
            form.ListView1.Items(row).Selected = True
        Next
        AddHandler chooser.Tick, Sub()
                                     For Each shownMenu As ContextMenuStrip In modMenu.hMenu_Menus.Values.Where(Function(m) m.Visible).ToList()
                                         chooser.Stop()
                                         Dim item As ToolStripItem = shownMenu.Items.Cast(Of ToolStripItem).Single(Function(i) i.Text = caption)
                                         itemEnabled = item.Enabled
                                         If itemEnabled Then item.PerformClick()
                                         If shownMenu.Visible Then shownMenu.Close()
                                     Next
                                 End Sub
        chooser.Start()
        RaiseControlEvent(form.ListView1, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 20, 20, 0))
        chooser.Dispose()
        Return itemEnabled
    End Function

    Private Shared Function ListedRows() As String()
        Return MainWindow.ListView1.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & "|" & i.Tag.ToString & If(i.Selected, "*", "")).ToArray()
    End Function

    <Fact>
    Public Sub Move_Up_and_Down_move_the_selected_block_and_keep_the_end_rows_in_place()
        Dim abcd() As String = {"a|1", "b|2", "c|3", "d|4"}

        Assert.True(RightClickAndChoose("Move Selection Up", abcd, 1, 2))
        Assert.Equal(New String() {"b|2*", "c|3*", "a|1", "d|4"}, ListedRows())
        RightClickAndChoose("Move Selection Up", abcd, 0, 1)
        Assert.Equal(New String() {"a|1*", "b|2*", "c|3", "d|4"}, ListedRows())
        Assert.True(RightClickAndChoose("Move Selection Down", abcd, 0, 2))
        Assert.Equal(New String() {"b|2", "a|1*", "d|4", "c|3*"}, ListedRows())
        RightClickAndChoose("Move Selection Down", abcd, 3)
        Assert.Equal(New String() {"a|1", "b|2", "c|3", "d|4*"}, ListedRows())
    End Sub

    <Fact>
    Public Sub Sort_List_orders_the_names_A_to_Z_and_each_keeps_its_folder()
        RightClickAndChoose("Sort List A-Z", {"b.png|/x/", "C.jpg|/y/", "a.tif|/z/"}, 0)

        Assert.Equal(New String() {"a.tif|/z/", "b.png|/x/*", "C.jpg|/y/"}, ListedRows())
    End Sub

    <Fact>
    Public Sub Clear_List_empties_the_list()
        RightClickAndChoose("Clear List", {"a|1", "b|2"})

        Assert.Empty(ListedRows())
    End Sub

    <Fact>
    Public Sub The_moves_are_disabled_with_nothing_selected_and_an_empty_list_shows_no_menu()
        Assert.False(RightClickAndChoose("Move Selection Up", {"b|2", "a|1"}))
        Assert.Equal(New String() {"b|2", "a|1"}, ListedRows())
        Assert.False(RightClickAndChoose("Move Selection Down", {"b|2", "a|1"}))
        Assert.True(RightClickAndChoose("Sort List A-Z", {"b|2", "a|1"}))

        Assert.False(RightClickAndChoose("Clear List", {}))
    End Sub

End Class
