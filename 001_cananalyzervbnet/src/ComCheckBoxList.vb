' A ComboBox that keeps its own parallel lists of item texts and checked flags and shows one
' summary entry as its only base item. A left click, Alt+Down or F4 opens a ToolStripDropDown that
' hosts a CheckedListBox: row 0 is "(Select All)" and row i+1 mirrors item i. Ticks in the popup
' write straight into checkedState and raise ItemClick with the item's own index. UpdateSummary
' rebuilds the displayed text when items are added or cleared, when SetItemChecked is called and
' when the popup closes.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Public Class ComCheckBoxList
    Inherits ComboBox

    ''' <summary>
    ''' Exposes Add, Clear, Count and the indexer over the owner's lists, in place of the base
    ''' ComboBox item list.
    ''' </summary>
    Public Class ItemCollection
        Private ReadOnly owner As ComCheckBoxList

        Public Sub New(owner As ComCheckBoxList)
            Me.owner = owner
        End Sub

        Public Sub Add(item As String)
            ' Text and flag are appended together, so both lists keep the same length and item i's
            ' flag is checkedState(i); each new item starts unchecked.
            owner.itemTexts.Add(item)
            owner.checkedState.Add(False)
            owner.UpdateSummary()
        End Sub

        Public Sub Clear()
            owner.itemTexts.Clear()
            owner.checkedState.Clear()
            owner.UpdateSummary()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return owner.itemTexts.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As String
            Get
                Return owner.itemTexts(index)
            End Get
        End Property
    End Class

    Public Event ItemClick As EventHandler(Of ItemCheckEventArgs)

    ''' <summary>
    ''' Holds the item texts; the base Items list holds only the summary string.
    ''' </summary>
    Private ReadOnly itemTexts As New List(Of String)

    Private ReadOnly checkedState As New List(Of Boolean)

    Private ReadOnly customItems As ItemCollection

    ''' <summary>
    ''' The popup now open, or Nothing; it is replaced on each open and released in
    ''' HandlePopupClosed.
    ''' </summary>
    Private popup As ToolStripDropDown

    Private Const SelectAllLabel As String = "(Select All)"

    Private Const NoneLabel As String = "(None)"

    Private Const AllSelectedLabel As String = "(All Selected)"

    Public Sub New()
        Me.customItems = New ItemCollection(Me)
        ' DropDownList stops typing into the box, so the only text shown is the summary entry
        ' added below.
        DropDownStyle = ComboBoxStyle.DropDownList
        MyBase.Items.Add(NoneLabel)
        SelectedIndex = 0

        AddHandler MouseDown, AddressOf OnComboMouseDown
        AddHandler KeyDown, AddressOf OnComboKeyDown
    End Sub

    ''' <summary>
    ''' Shadows the base Items, so callers add real items here while MyBase.Items keeps its single
    ''' summary entry.
    ''' </summary>
    Public Shadows ReadOnly Property Items As ItemCollection
        Get
            Return Me.customItems
        End Get
    End Property

    Public Function IsItemChecked(index As Integer) As Boolean
        ' An index outside the list reads as unchecked instead of throwing.
        If index < 0 OrElse index >= Me.checkedState.Count Then
            Return False
        End If

        Return Me.checkedState(index)
    End Function

    Public Sub SetItemChecked(index As Integer, isChecked As Boolean)
        ' An index outside the list is ignored; a valid change updates the summary but raises no
        ' ItemClick and does not touch a popup that is already open.
        If index < 0 OrElse index >= Me.checkedState.Count Then
            Return
        End If

        Me.checkedState(index) = isChecked
        UpdateSummary()
    End Sub

    Protected Overrides Sub WndProc(ByRef message As Message)
        ' Message &H14F with a nonzero WParam never reaches the base ComboBox; every other message
        ' is passed through unchanged.
        If message.Msg = &H14F AndAlso message.WParam <> IntPtr.Zero Then
            Return
        End If

        MyBase.WndProc(message)
    End Sub

    Private Sub OnComboMouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        ShowCheckedPopup()
    End Sub

    Private Sub OnComboKeyDown(sender As Object, e As KeyEventArgs)
        If (e.Alt AndAlso e.KeyCode = Keys.Down) OrElse e.KeyCode = Keys.F4 Then
            ShowCheckedPopup()
            ' Marking the key handled stops the base control from acting on it after the popup
            ' opens.
            e.Handled = True
        End If
    End Sub

    Private Sub ShowCheckedPopup()
        ' Nothing to check, so no popup opens.
        If itemTexts.Count = 0 Then
            Return
        End If

        Dim panelWidth As Integer = Math.Max(Me.Width, 200)
        Dim panelHeight As Integer = 260
        Dim listBox As New CheckedListBox With {
            .Font = Me.Font,
            .CheckOnClick = True,
            .IntegralHeight = False,
            .BorderStyle = BorderStyle.FixedSingle,
            .Size = New Size(panelWidth, panelHeight)
        }
        ' Creating the handle makes ClientSize account for the border, so frameHeight is the
        ' border's thickness.
        listBox.CreateControl()
        Dim frameHeight = listBox.Height - listBox.ClientSize.Height
        ' The height fits the rows, including Select All, capped to what 260 pixels holds. For
        ' example, with ItemHeight 15 and frameHeight 2 the cap is 258 \ 15 = 17 rows, so 5 items
        ' give Min(6, 17) * 15 + 2 = 92.
        panelHeight = Math.Min(itemTexts.Count + 1, Math.Max(1, (panelHeight - frameHeight) \ listBox.ItemHeight)) * listBox.ItemHeight + frameHeight
        listBox.Height = panelHeight

        listBox.Items.Add(SelectAllLabel, AllItemsChecked())
        For index As Integer = 0 To itemTexts.Count - 1
            listBox.Items.Add(itemTexts(index), checkedState(index))
        Next

        ' Set while the code itself sets check states, so the ItemCheck events those calls cause
        ' are ignored and do not write checkedState or raise ItemClick again.
        Dim isUnderInternalChange As Boolean = False
        AddHandler listBox.ItemCheck, Sub(sender As Object, e As ItemCheckEventArgs)
                                          If isUnderInternalChange Then
                                              Return
                                          End If

                                          If e.Index = 0 Then
                                              ' e.NewValue is the state row 0 is about to take,
                                              ' since ItemCheck fires before the change is
                                              ' applied.
                                              Dim shouldBeChecked As Boolean = (e.NewValue = CheckState.Checked)
                                              For index As Integer = 0 To checkedState.Count - 1
                                                  If checkedState(index) <> shouldBeChecked Then
                                                      checkedState(index) = shouldBeChecked
                                                      ' Only items whose flag actually changes raise
                                                      ' ItemClick, with the new state first and the old
                                                      ' state second.
                                                      RaiseEvent ItemClick(Me, New ItemCheckEventArgs(index, If(shouldBeChecked, CheckState.Checked, CheckState.Unchecked), If(shouldBeChecked, CheckState.Unchecked, CheckState.Checked)))
                                                  End If
                                              Next

                                              ' The visible item rows are set later, after this
                                              ' ItemCheck call returns; the model flags were
                                              ' already set above.
                                              listBox.BeginInvoke(New Action(Sub()
                                                                                 If listBox.IsDisposed Then
                                                                                     Return
                                                                                 End If

                                                                                 isUnderInternalChange = True
                                                                                 Try
                                                                                     For index As Integer = 1 To listBox.Items.Count - 1
                                                                                         listBox.SetItemChecked(index, shouldBeChecked)
                                                                                     Next
                                                                                 Finally
                                                                                     isUnderInternalChange = False
                                                                                 End Try
                                                                             End Sub))
                                              Return
                                          End If

                                          ' Row 0 is Select All, so popup row n is item n - 1.
                                          Dim itemIndex As Integer = e.Index - 1
                                          If itemIndex < 0 OrElse itemIndex >= checkedState.Count Then
                                              Return
                                          End If

                                          checkedState(itemIndex) = (e.NewValue = CheckState.Checked)
                                          RaiseEvent ItemClick(Me, New ItemCheckEventArgs(itemIndex, e.NewValue, e.CurrentValue))
                                          listBox.BeginInvoke(New Action(Sub()
                                                                             If listBox.IsDisposed Then
                                                                                 Return
                                                                             End If

                                                                             ' checkedState was already updated above, so this
                                                                             ' reflects the tick just made; row 0 is synced only
                                                                             ' when it differs.
                                                                             Dim allChecked As Boolean = AllItemsChecked()
                                                                             If listBox.GetItemChecked(0) <> allChecked Then
                                                                                 isUnderInternalChange = True
                                                                                 Try
                                                                                     listBox.SetItemChecked(0, allChecked)
                                                                                 Finally
                                                                                     isUnderInternalChange = False
                                                                                 End Try
                                                                             End If
                                                                         End Sub))
                                      End Sub

        Dim popupHost As New ToolStripControlHost(listBox) With {
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .AutoSize = False,
            .Size = New Size(panelWidth, panelHeight)
        }

        ' An earlier popup is detached and disposed before a new one is built, so only one is ever
        ' referenced.
        If popup IsNot Nothing Then
            RemoveHandler popup.Closed, AddressOf HandlePopupClosed
            popup.Dispose()
            popup = Nothing
        End If

        popup = New ToolStripDropDown With {.Padding = New Padding(0), .AutoSize = False, .Size = New Size(panelWidth, panelHeight)}
        popup.Items.Add(popupHost)
        AddHandler popup.Closed, AddressOf HandlePopupClosed
        ' Focus moves to the list once the popup shows, so keys act on the list.
        AddHandler popup.Opened, Sub(sender, e) listBox.Focus()

        Dim belowLocation As Point = PointToScreen(New Point(0, Me.Height))
        Dim aboveLocation As Point = PointToScreen(New Point(0, 0))
        aboveLocation.Y = aboveLocation.Y - panelHeight
        Dim targetScreen = Screen.FromPoint(belowLocation)
        Dim bottom As Integer = belowLocation.Y + panelHeight
        ' The popup opens below unless its bottom would pass the screen's working area. For
        ' example, a combo bottom at y 900 with a 92-pixel panel ends at 992, which fits under
        ' 1040, so it opens below.
        Dim popupLocation As Point = If(bottom > targetScreen.WorkingArea.Bottom, aboveLocation, belowLocation)
        popup.Show(popupLocation)
    End Sub

    Private Sub HandlePopupClosed(sender As Object, e As EventArgs)
        ' The summary is rebuilt from checkedState, which the popup has been editing directly.
        UpdateSummary()
        Dim popupToDispose As ToolStripDropDown = popup
        ' The field is cleared now, so a later ShowCheckedPopup does not dispose this popup a
        ' second time.
        popup = Nothing
        ' Disposal is queued, so the popup is not disposed while its own Closed event is still
        ' being raised.
        BeginInvoke(New Action(Sub()
                                   If popupToDispose IsNot Nothing Then
                                       RemoveHandler popupToDispose.Closed, AddressOf HandlePopupClosed
                                       popupToDispose.Dispose()
                                   End If
                               End Sub))
    End Sub

    Private Sub UpdateSummary()
        Dim summary As String
        If checkedState.Count = 0 Then
            summary = NoneLabel
        ElseIf AllItemsChecked() Then
            summary = AllSelectedLabel
        Else
            Dim selected As New List(Of String)
            For index = 0 To itemTexts.Count - 1
                If checkedState(index) Then
                    selected.Add(itemTexts(index))
                End If
            Next

            ' Checked texts are joined in item order. For example, A, B, C with A and C checked
            ' shows "A, C"; no checks shows "(None)".
            summary = If(selected.Count = 0, NoneLabel, String.Join(", ", selected.ToArray()))
        End If

        If MyBase.Items.Count = 0 Then
            MyBase.Items.Add(summary)
        Else
            ' Replacing entry 0 keeps the base list at one entry, and selecting it makes the
            ' summary the displayed text.
            MyBase.Items(0) = summary
        End If

        SelectedIndex = 0
    End Sub

    Private Function AllItemsChecked() As Boolean
        ' An empty list counts as not all checked, so the summary reads "(None)" rather than "(All
        ' Selected)".
        If checkedState.Count = 0 Then
            Return False
        End If

        For Each isChecked In checkedState
            If Not isChecked Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
