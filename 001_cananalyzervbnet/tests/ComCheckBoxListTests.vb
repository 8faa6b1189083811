Imports System.Collections.Generic
Imports System.Drawing
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Parallel test runs are turned off for the assembly, so these tests, which show forms and pump
''' messages, run one at a time.
''' </summary>
Public Class ComCheckBoxListTests

    ''' <summary>
    ''' Opens the popup the way a user does, by key, and returns its list, or Nothing when no popup
    ''' is open.
    ''' </summary>
    Private Class KeyedList
        Inherits ComCheckBoxList

        Public Function PressForPopup(key As Keys) As CheckedListBox
            OnKeyDown(New KeyEventArgs(key))
            ' Reads the private popup field by reflection, so renaming that field breaks every
            ' test that opens the popup.
            Dim popup = CType(GetType(ComCheckBoxList).GetField("popup", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Me), ToolStripDropDown)
            If popup Is Nothing Then
                Return Nothing
            End If

            ' Assumes the popup's first item hosts the CheckedListBox.
            Return CType(CType(popup.Items(0), ToolStripControlHost).Control, CheckedListBox)
        End Function
    End Class

    Private Shared Function NewList(ParamArray entries As String()) As KeyedList
        Dim list As New KeyedList()
        ' Forces the control to be created without a parent form.
        list.CreateControl()
        For Each entry In entries
            list.Items.Add(entry)
        Next

        Return list
    End Function

    <Fact>
    Public Sub MainFormHoldsChannelList()
        Using form As New MainForm()
            Dim list = form.Controls.OfType(Of ComCheckBoxList)().Single()
            Assert.Equal(4, list.Items.Count)
            Assert.Equal("CH1", list.Items(0))
        End Using
    End Sub

    <Fact>
    Public Sub SummaryFollowsTicks()
        Dim list = NewList("A", "B", "C")
        Assert.Equal("(None)", list.Text)
        ' The summary is "(None)" when nothing is ticked, entries joined by ", " in item order for
        ' a subset, and "(All Selected)" when every entry is ticked.
        list.SetItemChecked(0, True)
        list.SetItemChecked(2, True)
        Assert.Equal("A, C", list.Text)
        list.SetItemChecked(1, True)
        Assert.Equal("(All Selected)", list.Text)

        ' Index 3 is past the three entries; it is ignored without an exception and reads back
        ' unticked.
        list.SetItemChecked(3, False)
        Assert.False(list.IsItemChecked(3))
        Assert.Equal("(All Selected)", list.Text)
        list.Items.Clear()
        Assert.Equal(0, list.Items.Count)
        Assert.Equal("(None)", list.Text)
    End Sub

    <Fact>
    Public Sub PopupListsSelectAllThenEntries()
        Dim list = NewList()
        ' An empty list opens no popup, so F4 yields Nothing.
        Assert.Null(list.PressForPopup(Keys.F4))

        list.Items.Add("A")
        list.Items.Add("B")
        list.SetItemChecked(1, True)
        Dim rows = list.PressForPopup(Keys.Alt Or Keys.Down)
        ' Row 0 is "(Select All)", so entry i sits at row i + 1; ticks are copied from the
        ' control.
        Assert.Equal({"(Select All)", "A", "B"}, rows.Items.Cast(Of String)())
        Assert.Equal({False, False, True}, Enumerable.Range(0, 3).Select(Function(row) rows.GetItemChecked(row)))
    End Sub

    <Fact>
    Public Sub PopupOpensAboveNearScreenBottom()
        Using form As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0)}
            Dim list = NewList("A")
            form.Controls.Add(list)
            form.Show()
            Dim below = list.PressForPopup(Keys.F4).Parent.Bounds
            Assert.True(below.Top >= list.PointToScreen(New Point(0, list.Height)).Y)

            ' Moving the list and the form to the bottom of the working area leaves no room below,
            ' so the popup must open above.
            list.Top = form.ClientSize.Height - list.Height
            form.Top = Screen.FromControl(form).WorkingArea.Bottom - form.Height
            Dim above = list.PressForPopup(Keys.F4).Parent.Bounds
            Assert.True(above.Bottom <= list.PointToScreen(Point.Empty).Y)
        End Using
    End Sub

    <Fact>
    Public Sub TickingRaisesItemClickAndClosingRefreshesSummary()
        Dim list = NewList("A", "B", "C")
        list.SetItemChecked(0, True)
        Dim clicks As New List(Of String)
        AddHandler list.ItemClick, Sub(sender, e) clicks.Add($"{e.Index}:{e.NewValue}:{e.CurrentValue}")
        Dim rows = list.PressForPopup(Keys.F4)

        rows.SetItemChecked(2, True)
        ' Pumps pending messages before the asserts run.
        Application.DoEvents()
        ' Row 2 is entry index 1, so events report entry indexes, not rows; "(Select All)" stays
        ' clear while C is unticked.
        Assert.Equal({"1:Checked:Unchecked"}, clicks)
        Assert.False(rows.GetItemChecked(0))
        ' The summary is still "A" until the popup closes.
        Assert.Equal("A", list.Text)

        clicks.Clear()
        rows.SetItemChecked(0, True)
        Application.DoEvents()
        ' Ticking "(Select All)" raises events only for entries that were still unticked, here
        ' just C.
        Assert.Equal({"2:Checked:Unchecked"}, clicks)
        Assert.True(rows.GetItemChecked(3))

        ' Unticking any entry clears "(Select All)", and ticking it again restores it.
        rows.SetItemChecked(1, False)
        Application.DoEvents()
        Assert.False(rows.GetItemChecked(0))
        rows.SetItemChecked(1, True)
        Application.DoEvents()
        Assert.True(rows.GetItemChecked(0))

        CType(rows.Parent, ToolStripDropDown).Close()
        Application.DoEvents()
        Assert.Equal("(All Selected)", list.Text)
    End Sub
End Class
