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

        ''' <summary>
        ''' Users never add or delete rows in the grid itself. Without edit rights the grid
        ''' becomes read-only; with them it keeps the read-only state the screen chose.
        ''' </summary>
        Public Sub SetSecurity(ByVal canAdd As Boolean, ByVal canEdit As Boolean, ByVal canDelete As Boolean)
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            If Not canEdit Then [ReadOnly] = True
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

        Protected Overrides Sub OnCellBeginEdit(ByVal e As DataGridViewCellCancelEventArgs)
            MyBase.OnCellBeginEdit(e)
            If Not e.Cancel Then RowEditing = e.RowIndex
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

        Protected Overrides Sub OnDataSourceChanged(ByVal e As EventArgs)
            RowEditing = -1
            MyBase.OnDataSourceChanged(e)
        End Sub

#End Region

    End Class

End Namespace
