Imports System.IO
Imports System.Runtime.ExceptionServices
Imports Newtonsoft.Json.Linq
Imports Xunit
Imports TALMEBEX.Food.FoodPackage
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services

''' <summary>
''' The documentation popup's actions from the Food Package screen (open, browse, add, edit, delete,
''' the Doc ID column, import from HIE), then the document rules and the HIE response handling.
''' Sample participants: 0 Maria (no HIE record), 1 Sofia (document 1, used by her formula; two HIE
''' records), 2 Diego (the HIE provider answers with an error).
''' </summary>
Public Class DocumentationTests

#Region " Helpers "

    ''' <summary>
    ''' Opens the screen on the participant's package, in edit (the popup is then editable) when asked.
    ''' </summary>
    Private Shared Function OpenScreen(shell As ShellHarness, participant As Integer, package As Integer, edit As Boolean) As FoodPackageView
        ' The participant and the package are chosen by list position, so these indexes follow the
        ' order of the sample data: participant 0 Maria, 1 Sofia, 2 Diego. The participant is
        ' positioned before the package.
        Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
        CType(ShellHarness.Member(view, "bsParticipant"), BindingSource).Position = participant
        CType(ShellHarness.Member(view, "bsParticipantRX"), BindingSource).Position = package
        ' Lets the messages queued by the two position changes run before the caller acts on the
        ' screen.
        Application.DoEvents()
        ' Edit is clicked on the screen's navigator, and any message box shown meanwhile is
        ' answered OK. Without it the popup opens with Add and Edit disabled, as the first test
        ' checks.
        If edit Then shell.Answering(DialogResult.OK, Sub() Click(CType(ShellHarness.Member(view, "baseNavigatorUserControl"), Control), "btnEdit"))
        Return view
    End Function

    ''' <summary>
    ''' Runs run; once a window titled title is shown, act runs on it (from a timer, as the window is
    ''' modal), and the window is closed when act leaves it open.
    ''' </summary>
    Private Shared Sub OnWindow(title As String, act As Action(Of Form), run As Action)
        ' Holds an exception thrown by act inside the Tick handler, where it would surface in the
        ' modal loop instead of the test. It is rethrown once run returns.
        Dim failure As Exception = Nothing
        ' A WinForms timer ticks on the UI thread's message loop, so it keeps firing while run is
        ' blocked in a modal window. It polls every 50 ms.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   ' A window matches only when it is visible and its Text equals
                                   ' title exactly. The first such open form is used.
                                   Dim window As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = title AndAlso f.Visible)
                                   If window Is Nothing Then Return
                                   ' The timer is stopped before act, so act runs once even if it
                                   ' pumps messages itself, for instance by opening another modal
                                   ' window that a nested OnWindow waits for.
                                   timer.Stop()
                                   Try
                                       act(window)
                                   Catch ex As Exception
                                       failure = ex
                                   Finally
                                       ' A window act left open without a DialogResult is closed
                                       ' so that run can return and the test cannot hang. The
                                       ' handler added last resets Cancel to False after any
                                       ' earlier FormClosing handler has cancelled, so a popup
                                       ' that refuses to close while invalid is still closed.
                                       If window.Visible AndAlso window.DialogResult = DialogResult.None Then
                                           AddHandler window.FormClosing, Sub(sender, e) e.Cancel = False
                                           window.Close()
                                       End If
                                   End Try
                               End Sub
        timer.Start()
        Try
            run()
        Finally
            ' Disposed even when run throws, so its ticks cannot reach a later test.
            timer.Dispose()
        End Try
        ' ExceptionDispatchInfo rethrows act's exception with its original stack trace, so an
        ' assertion that fails inside the popup fails the test with its own message.
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>
    ''' Clicks Documentation on the screen and runs act in the popup; message boxes get answer.
    ''' </summary>
    Private Shared Sub InPopup(shell As ShellHarness, view As FoodPackageView, act As Action(Of FPDocumentationPopup), Optional answer As DialogResult = DialogResult.Yes)
        ' LinkLabel has no public PerformClick, so the protected OnClick is invoked through
        ' reflection.
        Dim link As LinkLabel = ShellHarness.Find(Of LinkLabel)(view, "btnDocumentation")
        ' The popup control must sit directly on the window titled Food Package Documentation;
        ' Single fails the test if it is missing or duplicated. The click runs inside
        ' shell.Answering, so message boxes raised while the popup is open, such as the delete
        ' confirmation, get answer.
        OnWindow("Food Package Documentation", Sub(window) act(window.Controls.OfType(Of FPDocumentationPopup)().Single()),
                 Sub() shell.Answering(answer, Sub() GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(link, {EventArgs.Empty})))
    End Sub

    Private Shared Function Field(parent As Control, name As String) As Control
        ' Searches every descendant. Single makes a missing or repeated name fail the test at once
        ' rather than act on the wrong control.
        Return parent.Controls.Find(name, True).Single()
    End Function

    Private Shared Sub Click(parent As Control, name As String)
        Dim control As Control = Field(parent, name)
        ' Any control that is not a radio button is cast to Button, so naming another kind of
        ' control throws InvalidCastException.
        If TypeOf control Is RadioButton Then CType(control, RadioButton).PerformClick() Else CType(control, Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Enters a value as the user does: the binding writes it when the field is left.
    ''' </summary>
    Private Shared Sub Enter(popup As FPDocumentationPopup, name As String, value As Object)
        Dim control As Control = Field(popup, name)
        ' Each kind of field is set through the member its binding reads: the date picker through
        ' NullableDateOnly, and a combo through SelectedValue, which is the code (for example
        ' "ALLG") and not the text shown.
        If TypeOf control Is WICDateTimePicker Then
            CType(control, WICDateTimePicker).NullableDateOnly = CType(value, Date?)
        ElseIf TypeOf control Is ComboBox Then
            CType(control, ComboBox).SelectedValue = value
        Else
            control.Text = CStr(value)
        End If
        ' WriteValue pushes the value to the bound document at once, as leaving the field would.
        ' Only the control's first binding is written, so every field entered this way needs at
        ' least one binding.
        control.DataBindings(0).WriteValue()
    End Sub

    ''' <summary>
    ''' Fills a valid medical document with the Doc ID.
    ''' </summary>
    Private Shared Sub EnterMedical(popup As FPDocumentationPopup, docID As String)
        ' The Doc ID is entered last, so the status read right after shows that field's own
        ' message, such as the duplicate Doc ID 9511 in AddDocumentKeepsPopupOpenUntilValid.
        Enter(popup, "dtmRenewalDate", New Date(2027, 2, 3))
        Enter(popup, "cboMedicalDiagnosis", "ALLG")
        Enter(popup, "txtAuthority", "Dr. Marta Chen")
        Enter(popup, "txtDocID", docID)
    End Sub

    Private Shared Function Status(popup As FPDocumentationPopup) As String
        ' The status label shows the popup's current validation message ("9001 …" for the first
        ' missing field); it is empty when the document is valid.
        Return CType(ShellHarness.Member(popup, "lblBaseStatus"), Label).Text
    End Function

    Private Shared Function CurrentRx(shell As ShellHarness) As cParticipantRX
        ' The package as the data module service holds it, so assertions after the popup closes
        ' see what the popup wrote back.
        Return shell.Root.Services.Get(Of IClinicServicesDataModuleService)().CurrentParticipantRx
    End Function

    ''' <summary>
    ''' Gives Sofia's package a second document, religious, Doc ID 2, used by no food.
    ''' </summary>
    Private Shared Sub AddReligiousDocument(folder As String)
        ' Edits the sample Family.json in the folder it is given; it is passed to ShellHarness as
        ' AddressOf.
        Dim path As String = IO.Path.Combine(folder, "Family.json")
        Dim family As JObject = JObject.Parse(File.ReadAllText(path))
        ' The token path selects participant 1 (Sofia) and her first package. The new entry, with
        ' Doc ID 2, the religious flag set and the medical flag cleared, follows document 1 in
        ' that list.
        CType(family.SelectToken("AllParticipants[1].cParticipantRXList[0].cMedicalDocumentationList"), JArray).Add(JObject.FromObject(New With {
            .ID = "75000000-0000-0000-0000-000000000002", .PRx_ID = "70000000-0000-0000-0000-000000000003", .EffectiveDt = "2026-11-02T09:00:00+00:00",
            .DocumentationIDNr = 2, .MedicalDocumentationIn = False, .ReligiousNeedIn = True, .MedicalDetail = "Kosher diet"}))
        ' Writes the whole family back. Every other record in the file is left unchanged.
        File.WriteAllText(path, family.ToString())
    End Sub

#End Region

#Region " Screen actions "

    <Fact>
    Public Sub DocumentationOpensModalPopupEditableWithTheScreen()
        Using shell As New ShellHarness()
            ' Sofia's first package is opened without edit.
            Dim view As FoodPackageView = OpenScreen(shell, 1, 0, False)
            InPopup(shell, view, Sub(p)
                                     Dim window As Form = p.ParentForm
                                     ' The popup is shown as a modal window over the screen.
                                     Assert.True(window.Modal)
                                     Assert.Equal({"1", "Dr. Elena Ruiz", "Gastroesophageal Reflux"}, {Field(p, "txtDocID").Text, Field(p, "txtAuthority").Text, Field(p, "cboMedicalDiagnosis").Text})
                                     ' Add and Edit are disabled while the screen itself is not in
                                     ' edit.
                                     Assert.False(Field(p, "btnAdd").Enabled)
                                     Assert.False(Field(p, "btnEdit").Enabled)
                                     Click(p, "btnClose")
                                     ' Close hides the window, which also ends InPopup's modal
                                     ' call.
                                     Assert.False(window.Visible)
                                 End Sub)
            ' Once the screen is put in edit, the reopened popup enables Add and Edit, but its
            ' fields stay read-only until one of them is clicked.
            shell.Answering(DialogResult.OK, Sub() Click(CType(ShellHarness.Member(view, "baseNavigatorUserControl"), Control), "btnEdit"))
            InPopup(shell, view, Sub(p)
                                     Assert.True(Field(p, "btnAdd").Enabled)
                                     Assert.True(Field(p, "btnEdit").Enabled)
                                     Assert.True(CType(Field(p, "txtAuthority"), TextBox).ReadOnly)
                                 End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub NavigatorBrowsesTheDocuments()
        Using shell As New ShellHarness(AddressOf AddReligiousDocument)
            InPopup(shell, OpenScreen(shell, 1, 0, False), Sub(p)
                                                               ' Next moves to the second document, the religious
                                                               ' one added by AddReligiousDocument.
                                                               Click(p, "btnNext")
                                                               Assert.Equal({"2", "Kosher diet"}, {Field(p, "txtDocID").Text, Field(p, "txtAdditionalDetails").Text})
                                                               Assert.True(CType(Field(p, "rdoReligiousReason"), RadioButton).Checked)
                                                               Click(p, "btnPrevious")
                                                               Assert.Equal("1", Field(p, "txtDocID").Text)
                                                               ' Choosing entry 1 in the navigator combo moves to
                                                               ' the same document as Next.
                                                               CType(Field(p, "cboNavigator"), ComboBox).SelectedIndex = 1
                                                               Assert.Equal("2", Field(p, "txtDocID").Text)
                                                           End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub AddDocumentKeepsPopupOpenUntilValid()
        Using shell As New ShellHarness()
            InPopup(shell, OpenScreen(shell, 1, 0, True), Sub(p)
                                                              Dim window As Form = p.ParentForm
                                                              ' A new document starts empty, so the first missing
                                                              ' required field is the Rx Expiration Date.
                                                              Click(p, "btnAdd")
                                                              Assert.Equal("9001 Rx Expiration Date is required.", Status(p))
                                                              ' Close stays disabled while the document is
                                                              ' invalid.
                                                              Assert.False(Field(p, "btnClose").Enabled)
                                                              ' Closing the window directly is refused as well,
                                                              ' and it stays visible.
                                                              window.Close()
                                                              Assert.True(window.Visible)
                                                              EnterMedical(p, "1")
                                                              ' Doc ID 1 is already taken by Sofia's existing
                                                              ' document.
                                                              Assert.Equal("9511 The Doc ID is already used on the Food Package. Enter a different value.", Status(p))
                                                              window.Close()
                                                              Assert.True(window.Visible)
                                                              Enter(p, "txtDocID", "2")
                                                              Assert.Equal("", Status(p))
                                                              ' Switching the reason to religious clears the three
                                                              ' medical-only fields, so Additional Details becomes
                                                              ' the first missing field.
                                                              Click(p, "rdoReligiousReason")
                                                              Assert.Equal({"", "", ""}, {Field(p, "txtAuthority").Text, Field(p, "txtDocID").Text, Field(p, "cboMedicalDiagnosis").Text})
                                                              Assert.Equal("9001 Additional Details is required.", Status(p))
                                                              Enter(p, "txtAdditionalDetails", "Halal diet")
                                                              ' The Doc ID is entered again because the switch to
                                                              ' religious cleared it.
                                                              Enter(p, "txtDocID", "2")
                                                              Click(p, "btnClose")
                                                              Assert.False(window.Visible)
                                                          End Sub)
            ' A document added in the popup is appended to the end of the package's list.
            Dim added As cMedicalDocumentation = CurrentRx(shell).cMedicalDocumentationList.Last()
            Assert.Equal({"2", "Halal diet", ""}, {added.DisplayMedDocNr, added.MedicalDetail, added.MedicalDiagCd & added.PrescribingAuthNm})
            ' A religious document keeps no renewal date.
            Assert.True(added.ReligiousNeedIn And Not added.MedicalDocumentationIn And Not added.SpclForRenewDt.HasValue)
        End Using
    End Sub

    <Fact>
    Public Sub EditDocument()
        Using shell As New ShellHarness()
            InPopup(shell, OpenScreen(shell, 1, 0, True), Sub(p)
                                                              ' Edit works on the current document, Doc ID 1,
                                                              ' rather than on a new one.
                                                              Click(p, "btnEdit")
                                                              Enter(p, "txtAuthority", "Dr. Ana Ruiz")
                                                              ' The diagnosis is entered as its code, MALA.
                                                              Enter(p, "cboMedicalDiagnosis", "MALA")
                                                              Assert.Equal("", Status(p))
                                                              Click(p, "btnClose")
                                                          End Sub)
            ' Single shows that editing changed the existing document and added none.
            Dim doc As cMedicalDocumentation = CurrentRx(shell).cMedicalDocumentationList.Single()
            Assert.Equal({"Dr. Ana Ruiz", "MALA"}, {doc.PrescribingAuthNm, doc.MedicalDiagCd})
        End Using
    End Sub

    <Fact>
    Public Sub DeleteDocumentAfterConfirming()
        Using shell As New ShellHarness(AddressOf AddReligiousDocument)
            InPopup(shell, OpenScreen(shell, 1, 0, True), Sub(p)
                                                              ' Moves to Doc ID 2, which no food uses, so it may
                                                              ' be deleted.
                                                              Click(p, "btnNext")
                                                              ' The confirmation is answered Yes by InPopup's
                                                              ' default answer.
                                                              Click(p, "btnDelete")
                                                              ' After the deletion the popup shows the remaining
                                                              ' document.
                                                              Assert.Equal("1", Field(p, "txtDocID").Text)
                                                          End Sub)
            Assert.Equal({"Delete Confirmation: Are you sure you want to delete this Food Package Documentation record?"}, shell.MessageBoxes)
            Dim rx As cParticipantRX = CurrentRx(shell)
            ' The deleted document leaves the live list and is kept in
            ' cMedicalDocumentationDeletedList.
            Assert.Equal({CByte(1)}, rx.cMedicalDocumentationList.Select(Function(d) d.DocumentationIDNr))
            Assert.Equal({CByte(2)}, rx.cMedicalDocumentationDeletedList.Select(Function(d) d.DocumentationIDNr))
        End Using
    End Sub

    <Fact>
    Public Sub DocIDColumnOffersTheDocumentsAndSpecialDietNeedsOne()
        Using shell As New ShellHarness()
            ' Maria's second package opens in edit; she starts with no document.
            Dim view As FoodPackageView = OpenScreen(shell, 0, 1, True)
            ' Checking Special Diet while the package has no document raises the required message
            ' in the shell's message list.
            shell.Answering(DialogResult.OK, Sub() CType(Field(view, "chkSpecialDiet"), CheckBox).Checked = True)
            Assert.Contains("Medical Documentation is required.", shell.Form.Messages.Items.Cast(Of String)())
            InPopup(shell, view, Sub(p)
                                     Click(p, "btnAdd")
                                     EnterMedical(p, "1")
                                     Click(p, "btnClose")
                                 End Sub)
            Dim column As DataGridViewComboBoxColumn = CType(CType(Field(view, "grdFoodPackage"), DataGridView).Columns("colMedDocID"), DataGridViewComboBoxColumn)
            ' The column offers a blank entry first, then each document by its Doc ID.
            Assert.Equal({"", "1"}, CType(column.DataSource, IEnumerable(Of cMedicalDocumentation)).Select(Function(d) d.DisplayMedDocNr))
            ' A row that was there before offers the new list too.
            Dim foods As DataGridView = Grid(view)
            ClickCell(foods, "colMedDocID", 1)
            Assert.True(foods.BeginEdit(True))
            Assert.Equal({"", "1"}, CType(foods.EditingControl, ComboBox).Items.Cast(Of cMedicalDocumentation)().Select(Function(d) d.DisplayMedDocNr))
            Assert.True(foods.EndEdit())
            ' Once another row's Doc ID is set, opening a row's editor shows its own value, and leaving it keeps it.
            Dim doc As Guid = CurrentRx(shell).cMedicalDocumentationList.Last().ID
            ' Row 0 is given the new document's ID before row 1's editor is opened.
            ScreenActions.Enter(foods, "colMedDocID", 0, doc)
            Dim blank As Object = foods.Rows(1).Cells("colMedDocID").Value
            ClickCell(foods, "colMedDocID", 1)
            Assert.True(foods.BeginEdit(True))
            ' Row 1's editor shows its own blank value, an empty Guid, and not the value just set
            ' on row 0.
            Assert.Equal(Guid.Empty, CType(foods.EditingControl, ComboBox).SelectedValue)
            Assert.True(foods.EndEdit())
            ' Leaving row 1's editor changes neither row.
            Assert.Equal({doc, blank}, {foods.Rows(0).Cells("colMedDocID").Value, foods.Rows(1).Cells("colMedDocID").Value})
            ' The required message is gone once a row references a document.
            Assert.DoesNotContain("Medical Documentation is required.", shell.Form.Messages.Items.Cast(Of String)())
        End Using
    End Sub

    <Fact>
    Public Sub ImportFromHIEFillsTheNewDocumentWithThePickedRecord()
        Using shell As New ShellHarness()
            InPopup(shell, OpenScreen(shell, 1, 0, True), Sub(p)
                                                              Click(p, "btnAdd")
                                                              ' This nested OnWindow starts a new timer, because
                                                              ' the popup's timer stopped before act ran. It waits
                                                              ' for the HIE Data dialog that Import opens.
                                                              OnWindow("HIE Data", Sub(dialog)
                                                                                        Dim grid As DataGridView = CType(Field(dialog, "grdHIEData"), DataGridView)
                                                                                        ' Sofia has two HIE records.
                                                                                        Assert.Equal(2, grid.Rows.Count)
                                                                                        ' Selecting a cell in row 1 picks the second record.
                                                                                        grid.CurrentCell = grid.Rows(1).Cells(0)
                                                                                        Click(dialog, "btnOK")
                                                                                    End Sub, Sub() Click(p, "btnImport"))
                                                              ' Import fills the document from the record but
                                                              ' leaves the Doc ID unset, so the status asks for
                                                              ' it.
                                                              Assert.Equal({"Dr. Paul Okafor", "Malabsorption Syndrome", "Elemental formula, 4 months", "9001 Doc ID is required."},
                                                                           {Field(p, "txtAuthority").Text, Field(p, "cboMedicalDiagnosis").Text, Field(p, "txtAdditionalDetails").Text, Status(p)})
                                                              Enter(p, "txtDocID", "2")
                                                              Click(p, "btnClose")
                                                          End Sub)
            Dim doc As cMedicalDocumentation = CurrentRx(shell).cMedicalDocumentationList.Last()
            ' The diagnosis is stored as the code MALA, while the combo shows its name.
            Assert.Equal({"2", "Dr. Paul Okafor", "MALA", "Elemental formula, 4 months"}, {doc.DisplayMedDocNr, doc.PrescribingAuthNm, doc.MedicalDiagCd, doc.MedicalDetail})
            Assert.Equal(New Date?(New Date(2027, 5, 2)), doc.SpclForRenewDtDate)
        End Using
    End Sub

#End Region

#Region " Rules "

    ''' <summary>
    ''' Required fields by type (the first missing one is shown), and a document a food uses
    ''' cannot be deleted (9012).
    ''' </summary>
    <Fact>
    Public Sub DocumentRules()
        Using shell As New ShellHarness()
            InPopup(shell, OpenScreen(shell, 1, 0, True), Sub(p)
                                                              ' The presenter is read from the popup so that
                                                              ' Validate can be called directly on documents the
                                                              ' popup is not showing.
                                                              Dim presenter As FPDocumentationPopupPresenter = CType(ShellHarness.Member(p, "_presenter"), FPDocumentationPopupPresenter)
                                                              ' Validate returns True only for a valid document,
                                                              ' and it also writes its message to the status
                                                              ' label, so both are checked against the same
                                                              ' expected text.
                                                              Dim check = Sub(expected As String, doc As cMedicalDocumentation)
                                                                              Assert.Equal(expected = "", presenter.Validate(doc))
                                                                              Assert.Equal(expected, Status(p))
                                                                          End Sub
                                                              ' A factory yields a new document on each call,
                                                              ' because Changed mutates the instance it is given.
                                                              Dim medical = Function() New cMedicalDocumentation(True, Guid.NewGuid) With {.SpclForRenewDtDate = Date.Today, .MedicalDiagCd = "PREM", .PrescribingAuthNm = "Dr. A", .DocumentationIDNr = 5}
                                                              check("", medical())
                                                              check("9001 Rx Expiration Date is required.", medical().Changed(Sub(d) d.SpclForRenewDt = Nothing))
                                                              ' A diagnosis of only whitespace counts as missing.
                                                              check("9001 Medical Diagnosis is required.", medical().Changed(Sub(d) d.MedicalDiagCd = " "))
                                                              check("9001 Prescribing Authority is required.", medical().Changed(Sub(d) d.PrescribingAuthNm = ""))
                                                              ' A Doc ID of 0 counts as missing.
                                                              check("9001 Doc ID is required.", medical().Changed(Sub(d) d.DocumentationIDNr = 0))
                                                              Dim religious = Function() New cMedicalDocumentation(True, Guid.NewGuid) With {.MedicalDocumentationIn = False, .ReligiousNeedIn = True, .MedicalDetail = "Kosher", .DocumentationIDNr = 5}
                                                              check("", religious())
                                                              check("9001 Additional Details is required.", religious().Changed(Sub(d) d.MedicalDetail = ""))
                                                              check("9001 Doc ID is required.", religious().Changed(Sub(d) d.DocumentationIDNr = 0))
                                                              ' Doc ID 1 is used by Sofia's formula, so the delete
                                                              ' is refused and the document stays.
                                                              Click(p, "btnDelete")
                                                              Assert.Equal("1", Field(p, "txtDocID").Text)
                                                          End Sub)
            ' The refusal is shown in place of the delete confirmation.
            Assert.Equal({"Delete Medical Documentation: This record's Doc ID cannot be removed because the record is referenced by a food on the package. Deletion may not occur until no package foods reference it."}, shell.MessageBoxes)
            Assert.Single(CurrentRx(shell).cMedicalDocumentationList)
        End Using
    End Sub

    ''' <summary>
    ''' The provider's error code shows its message, no record shows the no-record message, and
    ''' Import is hidden from a participant who may not import.
    ''' </summary>
    <Fact>
    Public Sub HIEResponseHandling()
        ' Diego's HIE provider answers with an error, and Maria has no HIE record. Each case runs
        ' in a new shell.
        For Each participant In {2, 0}
            Using shell As New ShellHarness()
                Dim view As FoodPackageView = OpenScreen(shell, participant, 1, True)
                InPopup(shell, view, Sub(p)
                                         Click(p, "btnAdd")
                                         ' Import with no usable record shows a message and fills
                                         ' nothing.
                                         Click(p, "btnImport")
                                         ' Concatenating with an empty string turns Nothing into
                                         ' "", so both an unset and an empty authority pass.
                                         Assert.Equal("", CurrentRx(shell).cMedicalDocumentationList.Last().PrescribingAuthNm & "")
                                     End Sub, DialogResult.OK)
                Assert.Equal(If(participant = 2, "HIE Data: The HIE provider is not available. Try again later.", "HIE Data: There is no Medical Documentation record availble from HIE provider"), shell.MessageBoxes.Single())
                If participant = 0 Then
                    ' Permission is removed from the current participant and the popup is reopened
                    ' on the same screen.
                    shell.Root.Services.Get(Of IClinicServicesDataModuleService)().CurrentParticipant.HasPermissionToImportFromHIE = False
                    ' Without permission the Import button is hidden.
                    InPopup(shell, view, Sub(p) Assert.False(Field(p, "btnImport").Visible))
                End If
            End Using
        Next
    End Sub

#End Region

End Class

''' <summary>
''' Lets a test build a document from a base and one change.
''' </summary>
Friend Module DocumentationTestExtensions

    ''' <summary>
    ''' Extension method, so a test can write a document's base and its one change in a single
    ''' expression.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Friend Function Changed(doc As cMedicalDocumentation, change As Action(Of cMedicalDocumentation)) As cMedicalDocumentation
        ' The change is applied to the instance passed in, and that same instance is returned;
        ' nothing is copied.
        change(doc)
        Return doc
    End Function

End Module
