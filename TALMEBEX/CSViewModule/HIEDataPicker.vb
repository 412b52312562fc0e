Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

Namespace TALMEBEX.CSViewModule

    ''' <summary>
    ''' Answers "Show HIE Data": lists the imported records (root item "HIEData") in a small dialog
    ''' and writes the one the user picks into the document of root item "RxForMedDoc".
    ''' </summary>
    Public Class HIEDataPicker

        ''' <summary>
        ''' The injected work item; OnShowHIEData reads both of its items from this work item's
        ''' root, so it must be set before the topic fires.
        ''' </summary>
        Private _workItem As WorkItem

        <ServiceDependency()> _
        Public WriteOnly Property WorkItem() As WorkItem
            Set(ByVal value As WorkItem)
                _workItem = value
            End Set
        End Property

        <EventSubscription("Show HIE Data", Thread:=ThreadOption.UserInterface)> _
        Public Sub OnShowHIEData(ByVal sender As Object, ByVal e As System.EventArgs)
            ' Each item is looked up by name and cast with TryCast, so a missing item or one of
            ' another type gives Nothing.
            Dim data As DataTable = TryCast(_workItem.RootWorkItem.Items("HIEData"), DataTable)
            Dim doc As cMedicalDocumentation = TryCast(_workItem.RootWorkItem.Items("RxForMedDoc"), cMedicalDocumentation)
            ' Without both the table and the document, the handler returns without showing the
            ' dialog.
            If data Is Nothing OrElse doc Is Nothing Then Return
            ' The dialog is built in code each time; Using disposes it, with the controls it
            ' holds, once ShowDialog returns.
            Using dialog As New Form With {.Text = "HIE Data", .ClientSize = New Size(640, 240), .StartPosition = FormStartPosition.CenterParent,
                                           .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}
                Dim grid As New DataGridView With {.Name = "grdHIEData", .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                                                   .AllowUserToDeleteRows = False, .MultiSelect = False, .RowHeadersVisible = False,
                                                   .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
                Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 32, .FlowDirection = FlowDirection.RightToLeft}
                Dim btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
                Dim btnOK As New Button With {.Name = "btnOK", .Text = "Import", .DialogResult = DialogResult.OK}
                ' With RightToLeft flow the first control added, Cancel, sits at the right edge
                ' and Import to its left.
                buttons.Controls.AddRange({btnCancel, btnOK})
                dialog.Controls.AddRange({grid, buttons})
                ' Enter chooses Import and Escape cancels; each button's DialogResult closes the
                ' dialog with that result.
                dialog.AcceptButton = btnOK
                dialog.CancelButton = btnCancel
                grid.DataSource = data
                ' Columns are sized on Shown, once the grid has bound and laid out the table's
                ' rows.
                AddHandler dialog.Shown, Sub(s, args) grid.AutoResizeColumns()
                ' An empty table leaves CurrentRow Nothing, so Import then writes nothing.
                If dialog.ShowDialog() = DialogResult.OK AndAlso grid.CurrentRow IsNot Nothing Then
                    ' Rows bound from a DataTable carry a DataRowView, whose Row is the record
                    ' passed on.
                    WriteRecord(CType(grid.CurrentRow.DataBoundItem, DataRowView).Row, doc)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Fills the document from the record's Diagnosis (text; the popup maps it to its code),
        ''' Prescriber, RenewalDate and Details.
        ''' </summary>
        Private Shared Sub WriteRecord(ByVal record As DataRow, ByVal doc As cMedicalDocumentation)
            ' Returns Nothing for a column the table lacks or a DBNull value, so missing data
            ' clears a field instead of throwing.
            Dim field As Func(Of String, Object) = Function(name) If(record.Table.Columns.Contains(name) AndAlso Not record.IsNull(name), record(name), Nothing)
            doc.MedicalDiagnosis = CStr(field("Diagnosis"))
            doc.PrescribingAuthNm = CStr(field("Prescriber"))
            doc.MedicalDetail = CStr(field("Details"))
            ' An absent renewal date becomes an empty Date?; otherwise CDate converts the value.
            doc.SpclForRenewDtDate = If(field("RenewalDate") Is Nothing, CType(Nothing, Date?), CDate(field("RenewalDate")))
        End Sub

    End Class

End Namespace
