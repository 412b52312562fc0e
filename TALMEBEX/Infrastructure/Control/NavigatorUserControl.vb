Imports System.ComponentModel
Imports TALMEBEX.Infrastructure.Interface

Namespace TALMEBEX.Infrastructure.Control

    ''' <summary>
    ''' A record navigator over a BindingSource: a caption, a combo listing the records, previous
    ''' and next, add, edit, a pen that changes the current record's date, delete, and a date
    ''' entry shown while a date is entered. The combo follows the source's list and position.
    ''' A move button only raises its event when the host handles it (the host then moves by
    ''' calling the matching On... method); with no handler the navigator moves itself.
    ''' </summary>
    Public Class NavigatorUserControl
        Inherits UserControl

#Region " Controls "

        Public lblNavigatorLeft As Label
        ''' <summary>
        ''' Holds only display texts, one for each record of the source and in the same order, so a
        ''' combo index is also a source position.
        ''' </summary>
        Public WithEvents cboNavigator As ComboBox
        Private WithEvents btnPrevious As Button
        Private WithEvents btnNext As Button
        ''' <summary>
        ''' Stays hidden, together with btnDateOk, until ShowDateEntry shows both; EndDateEntry
        ''' hides both again.
        ''' </summary>
        Private WithEvents dtpEntry As DateTimePicker
        Private WithEvents btnDateOk As Button
        Private WithEvents btnAdd As Button
        Private WithEvents btnEdit As Button
        Private WithEvents btnPen As Button
        Private WithEvents btnDelete As Button

#End Region

#Region " Events "

        ''' <summary>
        ''' Add, edit and delete are raised on every click, while the two move events replace the
        ''' navigator's own move whenever a handler is attached.
        ''' </summary>
        Public Event AddNewItemClick As EventHandler
        Public Event EditItemClick As EventHandler
        Public Event DeleteItemClick As EventHandler
        Public Event MoveNextItemClick As EventHandler
        Public Event MovePreviousItemClick As EventHandler
        ''' <summary>
        ''' Raised only for selections made by the user, after the source has already moved; fills
        ''' and repositions done by the navigator itself are skipped through _syncing.
        ''' </summary>
        Public Event cboNavigatorSelectedIndexChanged As EventHandler
        ''' <summary>
        ''' Carries the accepted date and is raised after that date has been written to the current
        ''' record and the combo has been filled again.
        ''' </summary>
        Public Event DateEntered As EventHandler(Of EventArgs(Of Date))

#End Region

#Region " Member Variables "

        ''' <summary>
        ''' WithEvents makes ListChanged and PositionChanged reach the handlers below; assigning
        ''' another source moves those handlers to it.
        ''' </summary>
        Private WithEvents _bindingSource As System.Windows.Forms.BindingSource
        ''' <summary>
        ''' When empty, DisplayText converts the record itself to text.
        ''' </summary>
        Private _displayMember As String = String.Empty
        Private _valueMember As String = String.Empty
        Private _useDateTimeOffset As Boolean
        ''' <summary>
        ''' Whether each button is shown (Control.Visible reads False until the form is shown).
        ''' </summary>
        Private _addIsUsed As Boolean = True
        Private _editIsUsed As Boolean = True
        Private _deleteIsUsed As Boolean = True
        ''' <summary>
        ''' Starts False to match the constructor, which hides btnPen.
        ''' </summary>
        Private _penVisible As Boolean
        ''' <summary>
        ''' These flags are only half of each button's state; UpdateButtons combines them with
        ''' whether there is a current record.
        ''' </summary>
        Private _addIsEnabled As Boolean = True
        Private _editIsEnabled As Boolean = True
        Private _deleteIsEnabled As Boolean = True
        Private _penEnabled As Boolean = True
        Private _enableNavigation As Boolean = True
        Private _childNavigator As NavigatorUserControl
        ''' <summary>
        ''' True while the combo is filled or positioned from the source.
        ''' </summary>
        Private _syncing As Boolean

#End Region

        ''' <summary>
        ''' Builds every control in code and lays them out left to right in one non-wrapping
        ''' FlowLayoutPanel, so the date picker and its OK button appear just after the combo. The
        ''' closing UpdateButtons runs while there is no source: the count is 0 and the position -1,
        ''' so previous, next, edit, delete and pen start disabled, and Add follows its flag.
        ''' </summary>
        Public Sub New()
            lblNavigatorLeft = New Label() With {.Name = "lblNavigatorLeft", .AutoSize = False, .Size = New Size(100, 23), .TextAlign = ContentAlignment.MiddleRight, .Margin = New Padding(0, 1, 3, 1), .UseMnemonic = False}
            cboNavigator = New ComboBox() With {.Name = "cboNavigator", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120, .Margin = New Padding(0, 2, 3, 0)}
            dtpEntry = New DateTimePicker() With {.Name = "dtpEntry", .Format = DateTimePickerFormat.Short, .Width = 95, .Margin = New Padding(0, 2, 1, 0), .Visible = False}
            btnDateOk = NewButton("btnDateOk", "OK", 35)
            btnDateOk.Visible = False
            btnPrevious = NewButton("btnPrevious", "<", 25)
            btnNext = NewButton("btnNext", ">", 25)
            btnAdd = NewButton("btnAdd", "Add", 50)
            btnEdit = NewButton("btnEdit", "Edit", 50)
            btnPen = NewButton("btnPen", "Date", 50)
            btnPen.Visible = False
            btnDelete = NewButton("btnDelete", "Delete", 55)
            Dim row As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .Margin = Padding.Empty}
            row.Controls.AddRange(New System.Windows.Forms.Control() {lblNavigatorLeft, cboNavigator, dtpEntry, btnDateOk, btnPrevious, btnNext, btnAdd, btnEdit, btnPen, btnDelete})
            Controls.Add(row)
            Size = New Size(600, 25)
            UpdateButtons()
        End Sub

        ''' <summary>
        ''' Gives every button the same height, margin and visual style; only the name, caption and
        ''' width differ.
        ''' </summary>
        Private Shared Function NewButton(ByVal name As String, ByVal text As String, ByVal width As Integer) As Button
            Return New Button() With {.Name = name, .Text = text, .Size = New Size(width, 23), .Margin = New Padding(1, 1, 1, 0), .UseVisualStyleBackColor = True}
        End Function

#Region " Properties "

        Public Property BindingSource() As System.Windows.Forms.BindingSource
            Get
                Return _bindingSource
            End Get
            Set(ByVal value As System.Windows.Forms.BindingSource)
                ' Any assignment, Nothing included, refills the combo, so clearing the source
                ' empties it.
                _bindingSource = value
                RefreshList()
            End Set
        End Property

        Public Property DisplayMember() As String
            Get
                Return _displayMember
            End Get
            Set(ByVal value As String)
                ' Nothing is stored as an empty string so that DisplayText can test Length without
                ' a null check.
                _displayMember = If(value, String.Empty)
                RefreshList()
            End Set
        End Property

        ''' <summary>
        ''' The record's date property, written when a date is entered.
        ''' </summary>
        Public Property ValueMember() As String
            Get
                Return _valueMember
            End Get
            Set(ByVal value As String)
                ' Nothing is refilled because ValueMember is only read by the date entry, never
                ' for display.
                _valueMember = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Shows Date and DateTimeOffset display values as short dates.
        ''' </summary>
        Public Property UseDateTimeOffset() As Boolean
            Get
                Return _useDateTimeOffset
            End Get
            Set(ByVal value As Boolean)
                _useDateTimeOffset = value
                RefreshList()
            End Set
        End Property

        Public Property NavigatorLabelText() As String
            Get
                Return lblNavigatorLeft.Text
            End Get
            Set(ByVal value As String)
                lblNavigatorLeft.Text = value
            End Set
        End Property

        Public Property NavigatorAddIsUsed() As Boolean
            Get
                Return _addIsUsed
            End Get
            Set(ByVal value As Boolean)
                _addIsUsed = value
                ' Only visibility changes here; whether the button is enabled stays with
                ' UpdateButtons.
                btnAdd.Visible = value
            End Set
        End Property

        Public Property NavigatorEditIsUsed() As Boolean
            Get
                Return _editIsUsed
            End Get
            Set(ByVal value As Boolean)
                _editIsUsed = value
                btnEdit.Visible = value
            End Set
        End Property

        Public Property NavigatorDeleteIsUsed() As Boolean
            Get
                Return _deleteIsUsed
            End Get
            Set(ByVal value As Boolean)
                _deleteIsUsed = value
                btnDelete.Visible = value
            End Set
        End Property

        Public Property PenVisible() As Boolean
            Get
                Return _penVisible
            End Get
            Set(ByVal value As Boolean)
                _penVisible = value
                btnPen.Visible = value
            End Set
        End Property

        Public Property NavigatorAddIsEnabled() As Boolean
            Get
                Return _addIsEnabled
            End Get
            Set(ByVal value As Boolean)
                _addIsEnabled = value
                ' Goes through UpdateButtons so that edit, delete and pen stay disabled while
                ' there is no current record, whatever the flag says.
                UpdateButtons()
            End Set
        End Property

        Public Property NavigatorEditIsEnabled() As Boolean
            Get
                Return _editIsEnabled
            End Get
            Set(ByVal value As Boolean)
                _editIsEnabled = value
                UpdateButtons()
            End Set
        End Property

        Public Property NavigatorDeleteIsEnabled() As Boolean
            Get
                Return _deleteIsEnabled
            End Get
            Set(ByVal value As Boolean)
                _deleteIsEnabled = value
                UpdateButtons()
            End Set
        End Property

        Public Property PenEnabled() As Boolean
            Get
                Return _penEnabled
            End Get
            Set(ByVal value As Boolean)
                _penEnabled = value
                UpdateButtons()
            End Set
        End Property

        ''' <summary>
        ''' Enables the combo and the previous/next buttons.
        ''' </summary>
        Public Property EnableNavigation() As Boolean
            Get
                Return _enableNavigation
            End Get
            Set(ByVal value As Boolean)
                _enableNavigation = value
                UpdateButtons()
            End Set
        End Property

        ''' <summary>
        ''' A navigator over a detail list of this one's records; it is reset whenever this one
        ''' moves to another record.
        ''' </summary>
        Public Property MychildNavigator() As NavigatorUserControl
            Get
                Return _childNavigator
            End Get
            Set(ByVal value As NavigatorUserControl)
                _childNavigator = value
                ' Links the child back to this navigator; assigning Nothing leaves the old child's
                ' MyParentNavigator as it was.
                If value IsNot Nothing Then value.MyParentNavigator = Me
            End Set
        End Property

        Public Property MyParentNavigator As NavigatorUserControl
        Public Property CurrentlyAdding As Boolean
        Public Property CurrentlyEditing As Boolean

        ''' <summary>
        ''' The last date entered.
        ''' </summary>
        Public Property DateValue As Date

        ' Kept for the designer code; it has no effect here.
        Public Property AnyError As Boolean

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Sets all three flags and then recomputes the buttons only once; the pen keeps its own
        ''' flag.
        ''' </summary>
        Public Sub SetSecurity(ByVal canAdd As Boolean, ByVal canEdit As Boolean, ByVal canDelete As Boolean)
            _addIsEnabled = canAdd
            _editIsEnabled = canEdit
            _deleteIsEnabled = canDelete
            UpdateButtons()
        End Sub

        ''' <summary>
        ''' Ends any add, edit or date entry and fills the combo again from the source, as after
        ''' the source was rebound.
        ''' </summary>
        Public Sub ResetCurrent()
            ' Clears only the two flags; the navigator undoes no pending change in the source.
            CurrentlyAdding = False
            CurrentlyEditing = False
            EndDateEntry()
            RefreshList()
        End Sub

        Public Sub OnMoveNextItemClick()
            ' The BindingSource does not move past its last record. A move raises PositionChanged,
            ' which resyncs the combo and resets any child navigator.
            If _bindingSource IsNot Nothing Then _bindingSource.MoveNext()
        End Sub

        Public Sub OnMovePreviousItemClick()
            If _bindingSource IsNot Nothing Then _bindingSource.MovePrevious()
        End Sub

        ''' <summary>
        ''' Moves the source to the record selected in the combo.
        ''' </summary>
        Public Sub OnCboNavigatorSelectedIndexChanged()
            ' A SelectedIndex of -1 means an empty or cleared combo and moves nothing. Skipping a
            ' position equal to the current one avoids a PositionChanged event that would reset
            ' the child navigator for no reason.
            If _bindingSource IsNot Nothing AndAlso cboNavigator.SelectedIndex >= 0 AndAlso _bindingSource.Position <> cboNavigator.SelectedIndex Then
                _bindingSource.Position = cboNavigator.SelectedIndex
            End If
        End Sub

        ''' <summary>
        ''' Shows the date entry with the current record's date (else DateValue, else today).
        ''' </summary>
        Friend Sub ShowDateEntry()
            ' MemberValue gives Nothing when there is no current record, no ValueMember, or no
            ' such property, and the code then falls back to DateValue.
            Dim value As Object = MemberValue(If(_bindingSource Is Nothing, Nothing, _bindingSource.Current), _valueMember)
            ' A DateTimeOffset contributes the date part of its own clock time, whatever its
            ' offset.
            Dim entry As Date = If(TypeOf value Is DateTimeOffset, CType(value, DateTimeOffset).Date, If(TypeOf value Is Date, CDate(value).Date, DateValue))
            ' DateTimePicker.Value throws outside MinDate..MaxDate. A DateValue never set is
            ' Date.MinValue, which lies below MinDate, so the picker shows today instead.
            dtpEntry.Value = If(entry < dtpEntry.MinDate OrElse entry > dtpEntry.MaxDate, Today, entry)
            dtpEntry.Visible = True
            btnDateOk.Visible = True
            dtpEntry.Focus()
        End Sub

        Friend Sub EndDateEntry()
            dtpEntry.Visible = False
            btnDateOk.Visible = False
        End Sub

#End Region

#Region " Source and Combo "

        Private Sub _bindingSource_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs) Handles _bindingSource.ListChanged
            ' Every kind of list change (add, remove, item change or reset) rebuilds the whole
            ' combo rather than patching one entry.
            RefreshList()
        End Sub

        Private Sub _bindingSource_PositionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _bindingSource.PositionChanged
            SyncPosition()
            ' The child navigator ends its add, edit and date entry and refills from its own
            ' source.
            If _childNavigator IsNot Nothing Then _childNavigator.ResetCurrent()
        End Sub

        Private Sub RefreshList()
            ' Items.Clear resets SelectedIndex, which would fire SelectedIndexChanged; _syncing
            ' keeps that from moving the source or reaching the host.
            _syncing = True
            cboNavigator.BeginUpdate()
            cboNavigator.Items.Clear()
            If _bindingSource IsNot Nothing Then
                For i As Integer = 0 To _bindingSource.Count - 1
                    ' Uses the source's item indexer, so the combo follows the source's current
                    ' sort and filter order.
                    cboNavigator.Items.Add(DisplayText(_bindingSource(i)))
                Next
            End If
            cboNavigator.EndUpdate()
            _syncing = False
            SyncPosition()
        End Sub

        Private Sub SyncPosition()
            Dim position As Integer = If(_bindingSource Is Nothing, -1, _bindingSource.Position)
            _syncing = True
            ' Setting an index outside the items throws, so a position the combo doesn't hold yet
            ' falls back to -1. For example, 2 items with a source position of 2 gives -1, and
            ' position 1 selects the second entry.
            cboNavigator.SelectedIndex = If(position < cboNavigator.Items.Count, Math.Max(position, -1), -1)
            _syncing = False
            ' Runs after every resync so that the enabled buttons always match the new position.
            UpdateButtons()
        End Sub

        Private Function DisplayText(ByVal item As Object) As String
            ' A missing property gives Nothing, and Convert.ToString turns that into an empty
            ' entry.
            Dim value As Object = If(_displayMember.Length = 0, item, MemberValue(item, _displayMember))
            ' Dates are shown as short dates in the current culture, and a DateTimeOffset as the
            ' date part of its own clock time.
            If _useDateTimeOffset AndAlso TypeOf value Is DateTimeOffset Then Return CType(value, DateTimeOffset).Date.ToShortDateString()
            If _useDateTimeOffset AndAlso TypeOf value Is Date Then Return CDate(value).ToShortDateString()
            Return Convert.ToString(value)
        End Function

        Private Shared Function MemberValue(ByVal item As Object, ByVal member As String) As Object
            If item Is Nothing OrElse String.IsNullOrEmpty(member) Then Return Nothing
            ' The name is matched case-insensitively. TypeDescriptor also finds properties
            ' supplied through custom type descriptors, such as the columns of a DataRowView.
            Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(item).Find(member, True)
            Return If(prop Is Nothing, Nothing, prop.GetValue(item))
        End Function

        ''' <summary>
        ''' Writes an entered date to a record's Date or DateTimeOffset property (nullable or
        ''' not); other or read-only properties are left alone.
        ''' </summary>
        Private Shared Sub SetMemberDate(ByVal item As Object, ByVal member As String, ByVal value As Date)
            Dim prop As PropertyDescriptor = If(String.IsNullOrEmpty(member), Nothing, TypeDescriptor.GetProperties(item).Find(member, True))
            If prop Is Nothing OrElse prop.IsReadOnly Then Return
            ' GetUnderlyingType returns Nothing for a non-nullable type, so Date? and Date, and
            ' likewise DateTimeOffset? and DateTimeOffset, end up with the same target.
            Dim target As Type = If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            If target Is GetType(DateTimeOffset) Then
                ' The DateTimeOffset constructor takes its offset from the Date's Kind, so a local
                ' or unspecified date gets the local time zone's offset for that day.
                prop.SetValue(item, New DateTimeOffset(value))
            ElseIf target Is GetType(Date) Then
                prop.SetValue(item, value)
            End If
        End Sub

        Private Sub UpdateButtons()
            Dim count As Integer = If(_bindingSource Is Nothing, 0, _bindingSource.Count)
            ' For example, with 3 records and position 0, previous is disabled and next enabled (0
            ' < 2); at position 2 next is disabled. With no records every button that needs a
            ' record is disabled.
            Dim position As Integer = If(count = 0, -1, _bindingSource.Position)
            cboNavigator.Enabled = _enableNavigation
            btnPrevious.Enabled = _enableNavigation AndAlso position > 0
            btnNext.Enabled = _enableNavigation AndAlso position >= 0 AndAlso position < count - 1
            btnAdd.Enabled = _addIsEnabled
            btnEdit.Enabled = _editIsEnabled AndAlso position >= 0
            btnDelete.Enabled = _deleteIsEnabled AndAlso position >= 0
            btnPen.Enabled = _penEnabled AndAlso position >= 0
        End Sub

        ''' <summary>
        ''' Moves the source, then tells the host.
        ''' </summary>
        Private Sub cboNavigator_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboNavigator.SelectedIndexChanged
            ' Ignores the index changes made by RefreshList and SyncPosition.
            If _syncing Then Return
            OnCboNavigatorSelectedIndexChanged()
            RaiseEvent cboNavigatorSelectedIndexChanged(Me, System.EventArgs.Empty)
        End Sub

#End Region

#Region " Buttons "

        Private Sub btnNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNext.Click
            ' MoveNextItemClickEvent is the event's handler delegate, and Nothing means no handler
            ' is attached, so the navigator moves itself; with a handler it only raises the event.
            If MoveNextItemClickEvent Is Nothing Then OnMoveNextItemClick() Else RaiseEvent MoveNextItemClick(Me, System.EventArgs.Empty)
        End Sub

        Private Sub btnPrevious_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrevious.Click
            If MovePreviousItemClickEvent Is Nothing Then OnMovePreviousItemClick() Else RaiseEvent MovePreviousItemClick(Me, System.EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Tells the host first, then adds the record through BindingSource.AddNew so the host's
        ''' AddingNew handler builds it (AllowNew is lifted for the call). A handler that adds
        ''' the record itself and also returns it is given it twice by a BindingSource that does
        ''' not check for that (Mono); the second copy is removed.
        ''' </summary>
        Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
            ' The event comes before the record exists, so handlers still see the source as it
            ' was.
            RaiseEvent AddNewItemClick(Me, System.EventArgs.Empty)
            If _bindingSource Is Nothing Then Return
            Dim allowNew As Boolean = _bindingSource.AllowNew
            Dim count As Integer = _bindingSource.Count
            ' BindingSource.AddNew throws while AllowNew is False, so the flag is lifted just for
            ' the call and restored afterwards.
            If Not allowNew Then _bindingSource.AllowNew = True
            Dim added As Object = _bindingSource.AddNew()
            ' For example, with 4 records before the click, a handler that adds the record itself
            ' and also returns it leaves 6 records, with the returned one at index 4. Since 4 < 5,
            ' the extra copy at index 5 is removed and the position goes back to index 4.
            If _bindingSource.Count > count + 1 AndAlso _bindingSource.IndexOf(added) < _bindingSource.Count - 1 Then
                _bindingSource.RemoveAt(_bindingSource.Count - 1)
                _bindingSource.Position = _bindingSource.IndexOf(added)
            End If
            If Not allowNew Then _bindingSource.AllowNew = False
            ' An open date entry is reloaded so that it shows the new record's date.
            If dtpEntry.Visible Then ShowDateEntry()
        End Sub

        Private Sub btnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEdit.Click
            ' Edit and delete only notify: the navigator changes no record and leaves
            ' CurrentlyEditing to the host.
            RaiseEvent EditItemClick(Me, System.EventArgs.Empty)
        End Sub

        Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
            RaiseEvent DeleteItemClick(Me, System.EventArgs.Empty)
        End Sub

        Private Sub btnPen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPen.Click
            ShowDateEntry()
        End Sub

#End Region

#Region " Date Entry "

        Private Sub btnDateOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDateOk.Click
            AcceptDate()
        End Sub

        Private Sub dtpEntry_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles dtpEntry.KeyDown
            If e.KeyCode = Keys.Enter Then
                ' Enter accepts the date; Escape closes the entry without writing anything and
                ' leaves DateValue unchanged.
                AcceptDate()
            ElseIf e.KeyCode = Keys.Escape Then
                EndDateEntry()
            End If
        End Sub

        ''' <summary>
        ''' Writes the date to the current record's ValueMember (and to its DisplayMember when
        ''' that is a date too), then raises DateEntered.
        ''' </summary>
        Private Sub AcceptDate()
            ' The time part is dropped, so every write in this method stores midnight of the
            ' chosen day.
            DateValue = dtpEntry.Value.Date
            EndDateEntry()
            If _bindingSource IsNot Nothing AndAlso _bindingSource.Current IsNot Nothing Then
                SetMemberDate(_bindingSource.Current, _valueMember, DateValue)
                ' Also writing the DisplayMember keeps the combo text in step when the display is
                ' the date itself; a display member that is not a date is left alone by
                ' SetMemberDate.
                SetMemberDate(_bindingSource.Current, _displayMember, DateValue)
                ' Refills by hand because writing through a property descriptor need not raise
                ' ListChanged on the source.
                RefreshList()
            End If
            ' Raised even when there is no current record, so the host still receives the chosen
            ' date.
            RaiseEvent DateEntered(Me, New EventArgs(Of Date)(DateValue))
        End Sub

#End Region

    End Class

End Namespace
