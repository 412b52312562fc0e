Imports System.ComponentModel
Imports System.Reflection

Namespace TALMEBEX.Infrastructure.Control

    ''' <summary>
    ''' A DataGridView that remembers the row being edited (RowEditing, -1 for none) and whether
    ''' it is valid (RowValid), applies edit rights, and gives the screens one plain style.
    ''' Columns are never generated from the data; the screens build their own.
    ''' </summary>
    Public Class WICDataGridView
        Inherits DataGridView

#Region " Properties "

        Private _rowValid As Boolean = True
        Private WithEvents _source As BindingSource
        ''' <summary>
        ''' The row last entered, -1 after rows were removed.
        ''' </summary>
        Private _rowEntered As Integer = -1

        Public Property RowEditing As Integer = -1

        ''' <summary>
        ''' Marking the row invalid also records the current row as the one being edited.
        ''' </summary>
        Public Property RowValid() As Boolean
            Get
                Return _rowValid
            End Get
            Set(ByVal value As Boolean)
                _rowValid = value
                If Not value AndAlso CurrentCell IsNot Nothing Then RowEditing = CurrentCell.RowIndex
            End Set
        End Property

        ''' <summary>
        ''' Optional buttons that add and remove rows; SetSecurity enables them.
        ''' </summary>
        Public Property AddRowButton As Button
        Public Property RemoveRowButton As Button

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' The data item of the current row (for a bound DataTable, its DataRowView).
        ''' </summary>
        Public Function CurrentEditItem(Of T)() As T
            If CurrentRow Is Nothing Then Return Nothing
            Return CType(CurrentRow.DataBoundItem, T)
        End Function

        Private _screenReadOnly As Boolean
        Private _noEditRights As Boolean

        ''' <summary>
        ''' The read-only state the screen chooses; the grid stays read-only while the edit right
        ''' given to SetSecurity is missing too.
        ''' </summary>
        Public Shadows Property [ReadOnly]() As Boolean
            Get
                Return MyBase.ReadOnly
            End Get
            Set(ByVal value As Boolean)
                _screenReadOnly = value
                MyBase.ReadOnly = _screenReadOnly OrElse _noEditRights
            End Set
        End Property

        ''' <summary>
        ''' Users never add or delete rows in the grid itself. Without edit rights the grid
        ''' becomes read-only; with them it keeps the read-only state the screen chose.
        ''' </summary>
        Public Sub SetSecurity(ByVal canAdd As Boolean, ByVal canEdit As Boolean, ByVal canDelete As Boolean)
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            _noEditRights = Not canEdit
            MyBase.ReadOnly = _screenReadOnly OrElse _noEditRights
            If AddRowButton IsNot Nothing Then AddRowButton.Enabled = canAdd
            If RemoveRowButton IsNot Nothing Then RemoveRowButton.Enabled = canDelete
        End Sub

        Public Sub SetGridStyle()
            AutoGenerateColumns = False
            SelectionMode = DataGridViewSelectionMode.CellSelect
            MultiSelect = False
            AllowUserToResizeRows = False
            RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
            ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            BackgroundColor = SystemColors.Window
        End Sub

#End Region

#Region " Overrides "

        ''' <summary>
        ''' The bound item of the row is put in edit (IEditableObject) as .NET's grid does, so
        ''' the values written while the cell is edited stay proposed until the edit ends.
        ''' </summary>
        Protected Overrides Sub OnCellBeginEdit(ByVal e As DataGridViewCellCancelEventArgs)
            MyBase.OnCellBeginEdit(e)
            If e.Cancel Then Return
            RowEditing = e.RowIndex
            Dim item As IEditableObject = TryCast(Rows(e.RowIndex).DataBoundItem, IEditableObject)
            If item IsNot Nothing Then item.BeginEdit()
        End Sub

        ''' <summary>
        ''' The edited value is committed (so computed columns such as a total follow) before the
        ''' screen handles the end of the edit; what the screen then writes to the row is
        ''' committed after it. The list does not announce these commits (Mono's BindingSource
        ''' would pass them on to the handlers that are still writing the row).
        ''' </summary>
        Protected Overrides Sub OnCellEndEdit(ByVal e As DataGridViewCellEventArgs)
            Dim item As IEditableObject = If(e.RowIndex >= 0 AndAlso e.RowIndex < Rows.Count, TryCast(Rows(e.RowIndex).DataBoundItem, IEditableObject), Nothing)
            CommitSilently(item)
            If item IsNot Nothing Then item.BeginEdit()
            MyBase.OnCellEndEdit(e)
            CommitSilently(item)
            If e.RowIndex >= 0 AndAlso e.RowIndex < Rows.Count Then InvalidateRow(e.RowIndex)
        End Sub

        Private Sub CommitSilently(ByVal item As IEditableObject)
            If item Is Nothing Then Return
            Dim source As BindingSource = TryCast(DataSource, BindingSource)
            If source IsNot Nothing Then source.RaiseListChangedEvents = False
            Try
                item.EndEdit()
            Finally
                If source IsNot Nothing Then source.RaiseListChangedEvents = True
            End Try
        End Sub

        ''' <summary>
        ''' A combo box column shows its DisplayMember for the cell's value (Mono's cells show the
        ''' value itself).
        ''' </summary>
        Protected Overrides Sub OnCellFormatting(ByVal e As DataGridViewCellFormattingEventArgs)
            Dim column As DataGridViewComboBoxColumn = TryCast(Columns(e.ColumnIndex), DataGridViewComboBoxColumn)
            Dim items As IList = If(column Is Nothing, Nothing, TryCast(column.DataSource, IList))
            If items IsNot Nothing AndAlso Not String.IsNullOrEmpty(column.ValueMember) AndAlso e.Value IsNot Nothing Then
                For Each item As Object In items
                    If Object.Equals(CallByName(item, column.ValueMember, CallType.Get), e.Value) Then
                        e.Value = CallByName(item, column.DisplayMember, CallType.Get)
                        e.FormattingApplied = True
                        Exit For
                    End If
                Next
            End If
            MyBase.OnCellFormatting(e)
        End Sub

        ''' <summary>
        ''' Text box and combo box columns get the cells below, which parse edited values as
        ''' .NET's cells do (Mono's convert the shown text itself to the value's type).
        ''' </summary>
        Protected Overrides Sub OnColumnAdded(ByVal e As DataGridViewColumnEventArgs)
            Dim template As DataGridViewCell = e.Column.CellTemplate
            Dim cell As DataGridViewCell = Nothing
            If template IsNot Nothing AndAlso template.GetType() Is GetType(DataGridViewComboBoxCell) Then cell = New ComboBoxValueCell
            If template IsNot Nothing AndAlso template.GetType() Is GetType(DataGridViewTextBoxCell) Then cell = New TextBoxValueCell
            If cell IsNot Nothing Then
                For Each prop As PropertyInfo In template.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    If prop.CanWrite AndAlso prop.GetIndexParameters().Length = 0 Then prop.SetValue(cell, prop.GetValue(template, Nothing), Nothing)
                Next
                e.Column.CellTemplate = cell
            End If
            MyBase.OnColumnAdded(e)
        End Sub

        ''' <summary>
        ''' RowEnter is raised only when another row is entered (Mono's grid raises it again for
        ''' each cell of the same row).
        ''' </summary>
        Protected Overrides Sub OnRowEnter(ByVal e As DataGridViewCellEventArgs)
            If e.RowIndex = _rowEntered Then Return
            _rowEntered = e.RowIndex
            MyBase.OnRowEnter(e)
        End Sub

        Protected Overrides Sub OnRowsRemoved(ByVal e As DataGridViewRowsRemovedEventArgs)
            _rowEntered = -1
            MyBase.OnRowsRemoved(e)
        End Sub

        ''' <summary>
        ''' A freshly bound grid has no half-entered row.
        ''' </summary>
        Protected Overrides Sub OnDataSourceChanged(ByVal e As EventArgs)
            RowEditing = -1
            _rowValid = True
            _source = TryCast(DataSource, BindingSource)
            MyBase.OnDataSourceChanged(e)
        End Sub

        ''' <summary>
        ''' A new list in the grid's BindingSource (e.g. with an added quantity column) binds the
        ''' columns to its fields again (Mono's grid binds them only when its own DataSource or
        ''' BindingContext changes).
        ''' </summary>
        Private Sub _source_DataSourceChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _source.DataSourceChanged, _source.DataMemberChanged
            MyBase.OnBindingContextChanged(EventArgs.Empty)
        End Sub

#End Region

#Region " Cells "

        ''' <summary>
        ''' An empty text stores the style's DataSourceNullValue (DBNull for a DataTable).
        ''' </summary>
        Private Class TextBoxValueCell
            Inherits DataGridViewTextBoxCell

            Public Overrides Function ParseFormattedValue(ByVal formattedValue As Object, ByVal cellStyle As DataGridViewCellStyle, ByVal formattedValueTypeConverter As TypeConverter, ByVal valueTypeConverter As TypeConverter) As Object
                If String.IsNullOrEmpty(TryCast(formattedValue, String)) AndAlso String.IsNullOrEmpty(TryCast(cellStyle.NullValue, String)) Then Return cellStyle.DataSourceNullValue
                Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
            End Function
        End Class

        ''' <summary>
        ''' The ValueMember of the item chosen in the editor is stored; the cell offers its column's
        ''' current list (Mono's column gives a new list to its template cell only), and its editor
        ''' opens on the cell's own value (Mono's follows the list's position, shared by the column).
        ''' </summary>
        Private Class ComboBoxValueCell
            Inherits DataGridViewComboBoxCell

            Public Overrides Property DataSource As Object
                Get
                    Dim column As DataGridViewComboBoxColumn = TryCast(OwningColumn, DataGridViewComboBoxColumn)
                    Return If(column Is Nothing OrElse column.CellTemplate Is Me, MyBase.DataSource, column.DataSource)
                End Get
                Set(ByVal value As Object)
                    MyBase.DataSource = value
                End Set
            End Property

            Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)
                MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
                Dim editor As ComboBox = TryCast(DataGridView.EditingControl, ComboBox)
                If editor IsNot Nothing AndAlso DataSource IsNot Nothing AndAlso Not String.IsNullOrEmpty(ValueMember) Then editor.SelectedValue = GetValue(rowIndex)
            End Sub

            Public Overrides Function ParseFormattedValue(ByVal formattedValue As Object, ByVal cellStyle As DataGridViewCellStyle, ByVal formattedValueTypeConverter As TypeConverter, ByVal valueTypeConverter As TypeConverter) As Object
                Dim editor As ComboBox = TryCast(DataGridView?.EditingControl, ComboBox)
                If IsInEditMode AndAlso editor IsNot Nothing AndAlso editor.SelectedItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(ValueMember) Then
                    Return CallByName(editor.SelectedItem, ValueMember, CallType.Get)
                End If
                Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
            End Function
        End Class

#End Region

    End Class

End Namespace
