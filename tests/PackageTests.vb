Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Xunit
Imports TALMEBEX.Food.FoodPackage
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities

''' <summary>
''' Add, date entry, model choice, edit, copy, delete, save, close, refresh and the
''' packages made on opening, through the Food Package screen as the shell joins it; then the
''' date chaining, the profile choice and the save round trip.
''' </summary>
Public Class PackageTests

#Region " Helpers "

    ''' <summary>Header positions of the sample participants.</summary>
    Private Const Maria As Integer = 0, Sofia As Integer = 1, Diego As Integer = 2
    ''' <summary>
    ''' The staff ID the tests expect on packages made automatically on opening; after a save, such
    ''' a package shows "System" as its creator.
    ''' </summary>
    Private Const SystemStaff As String = "00000000-0000-0000-0000-000000000001"

    Private Shared Function Profile(ByVal nr As Integer) As Guid?
        ' Appends nr to eleven zeros to form the last group, so Profile(2) ends in 000000000002.
        Return New Guid("40000000-0000-0000-0000-00000000000" & nr)
    End Function

    Private Shared Sub EditParticipant(ByVal folder As String, ByVal index As Integer, ByVal edit As Action(Of JToken))
        ' Runs edit on the participant at the given index inside Family.json in the data folder.
        EditJson(folder, "Family.json", Sub(j) edit(j("AllParticipants")(index)))
    End Sub

    ''' <summary>Signs in Luis Gomez, who has Update (not Admin) rights on "FD Food Package".</summary>
    Private Shared Sub NonAdmin(ByVal folder As String)
        ' Replaces the signed-in staff ID in Staff.json, so the shell starts as a staff member
        ' without Admin rights.
        EditJson(folder, "Staff.json", Sub(j) j("SignedInStaffID") = "90000000-0000-0000-0000-000000000002")
    End Sub

    ''' <summary>Opens the screen from the paper-only node and picks the participant in the header.</summary>
    Private Shared Function OpenOn(ByVal shell As ShellHarness, ByVal participant As Integer) As FoodPackageView
        Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
        ' The header navigator's combo index selects the participant by position.
        CType(ShellHarness.Member(view, "bngPrimary"), NavigatorUserControl).cboNavigator.SelectedIndex = participant
        Return view
    End Function

    Private Shared Function Nav(ByVal view As FoodPackageView) As NavigatorUserControl
        Return CType(ShellHarness.Member(view, "baseNavigatorUserControl"), NavigatorUserControl)
    End Function

    Private Shared Function Packages(ByVal view As FoodPackageView) As BindingSource
        Return CType(ShellHarness.Member(view, "bsParticipantRX"), BindingSource)
    End Function

    Private Shared Function Current(ByVal view As FoodPackageView) As cParticipantRX
        Return CType(Packages(view).Current, cParticipantRX)
    End Function

    Private Shared Function PresenterOf(ByVal view As FoodPackageView) As FoodPackageViewPresenter
        Return CType(ShellHarness.Member(view, "_presenter"), FoodPackageViewPresenter)
    End Function

    Private Shared Function Data(ByVal shell As ShellHarness) As IClinicServicesDataModuleService
        Return shell.Root.Services.Get(Of IClinicServicesDataModuleService)()
    End Function

    ''' <summary>Clicks a button of the navigator (or, with onView, of the screen).</summary>
    Private Shared Sub Click(ByVal shell As ShellHarness, ByVal view As FoodPackageView, ByVal name As String, Optional ByVal answer As DialogResult = DialogResult.OK, Optional ByVal onView As Boolean = False)
        ' The button is looked up under the navigator, or under the view when onView is set. The
        ' answer is queued for any message box that the click shows.
        shell.Answering(answer, Sub() ShellHarness.Find(Of Button)(If(onView, CType(view, Control), Nav(view)), name).PerformClick())
    End Sub

    ''' <summary>Types a date in the navigator's open date entry and confirms it.</summary>
    Private Shared Sub EnterDate(ByVal shell As ShellHarness, ByVal view As FoodPackageView, ByVal value As Date)
        ShellHarness.Find(Of DateTimePicker)(Nav(view), "dtpEntry").Value = value
        Click(shell, view, "btnDateOk")
    End Sub

    ''' <summary>Ticks or clears a check box as a click does (Mono raises CheckStateChanged only then).</summary>
    Private Shared Sub Tick(ByVal shell As ShellHarness, ByVal view As FoodPackageView, ByVal name As String, ByVal value As Boolean)
        ' Setting CheckState in code raises CheckStateChanged. OK is queued for any dialog this
        ' raises.
        shell.Answering(DialogResult.OK, Sub() ShellHarness.Find(Of CheckBox)(view, name).CheckState = If(value, CheckState.Checked, CheckState.Unchecked))
    End Sub

    ''' <summary>Types text in a bound text box and leaves it.</summary>
    Private Shared Sub TypeText(ByVal view As FoodPackageView, ByVal name As String, ByVal text As String)
        Dim box As TextBox = ShellHarness.Find(Of TextBox)(view, name)
        box.Text = text
        ' WriteValue pushes the text into the bound property, as leaving the box would.
        box.DataBindings("Text").WriteValue()
    End Sub

    Private Shared Function Selector(ByVal view As FoodPackageView) As ComboBox
        Return ShellHarness.Find(Of ComboBox)(view, "cboModelFoodPackageSelector")
    End Function

    Private Shared Function Rows(ByVal ds As DataSet) As List(Of DataRow)
        ' Deleted rows are skipped, because reading fields of a deleted DataRow throws.
        Return ds.Tables(0).Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted).ToList()
    End Function

    ''' <summary>Starts the shell again on the same data folder and opens the screen there.</summary>
    Private Shared Function Reopen(ByVal shell As ShellHarness, ByVal form As Global.Shell.ShellForm, ByVal participant As Integer) As FoodPackageView
        ' A second form is started on the same data folder, so the package lists come from what
        ' was saved and not from objects held in memory.
        form.Show()
        Global.Shell.ShellApplication.CreateRootWorkItem(shell.DataFolder, form)
        shell.Answering(DialogResult.OK, Sub() form.Fire(EventTopicNames.PaperOnlyFoodPackage))
        Dim view As FoodPackageView = CType(form.MainWorkspace.ActiveSmartPart, FoodPackageView)
        ' After the screen opens, the participant is chosen by position as in OpenOn.
        CType(ShellHarness.Member(view, "bngPrimary"), NavigatorUserControl).cboNavigator.SelectedIndex = participant
        Return view
    End Function

#End Region

#Region " Screen actions "

    <Fact>
    Public Sub AddCreatesPackageWithProfileDefaultModel()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = OpenOn(shell, Maria)
            ' Before Add, the saved package at position 1 is the latest one, and Add should end
            ' it.
            Dim previous As cParticipantRX = CType(Packages(view)(1), cParticipantRX)
            Click(shell, view, "btnAdd")
            Dim rx As cParticipantRX = Current(view)
            Assert.Equal(3, Packages(view).Count)
            Assert.True(rx.isNew)
            ' The added package begins today and stays open, while the previous one now ends
            ' yesterday.
            Assert.Equal(Today, rx.EffectiveBegDt.Date)
            Assert.Null(rx.EffectiveEndDt)
            Assert.Equal(Today.AddDays(-1), previous.EffectiveEndDt.Value.Date)
            ' Profile 2 brings its default model, with the level description and package name that
            ' go with it.
            Assert.Equal(Profile(2), rx.PPro_ID)
            Assert.Equal("Fully Breastfeeding", rx.BFLevelDescription)
            Assert.Equal("Fully Breastfeeding Standard", rx.Name)
            ' The model gives one container per non-deleted row, in row order, each keyed by the
            ' row's item ID.
            Assert.Equal(Rows(rx.RxFoodPackage).Select(Function(r) CType(r("ItemID"), Guid)), rx.cParticipantRxProdContainerList.Select(Function(c) c.PCon_ID))
            Assert.True(Nav(view).CurrentlyAdding)
            Assert.False(ShellHarness.Find(Of DataGridView)(view, "grdFoodPackage").ReadOnly)
            ' Add raises no message box and leaves the grid editable.
            Assert.Empty(shell.MessageBoxes)
        End Using
    End Sub

    <Fact>
    Public Sub DateEntryChainsDatesAndDeterminesProfileAgain()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = OpenOn(shell, Sofia)
            Dim first As cParticipantRX = Current(view)
            Click(shell, view, "btnAdd")
            Dim rx As cParticipantRX = Current(view)
            ' The lock is set before the date, so the next step can show that a profile change
            ' clears it.
            Tick(shell, view, "chkLockPackageUse", True)
            EnterDate(shell, view, New Date(2026, 12, 28))
            ' Same profile (0-3 months): the package keeps its model.
            Assert.Equal(New Date(2026, 12, 27), first.EffectiveEndDt.Value.Date)
            Assert.Equal(Profile(3), rx.PPro_ID)
            Assert.Equal("Infant Formula Powder 0-3", rx.Name)
            Assert.True(rx.LockUseofPkgIn)
            ' Four months old in March: another profile clears name, lock and rows and reloads the models.
            Click(shell, view, "btnPen")
            ' The second date moves the earlier package's end date again, to the day before.
            EnterDate(shell, view, New Date(2027, 3, 1))
            Assert.Equal(New Date(2027, 2, 28), first.EffectiveEndDt.Value.Date)
            Assert.Equal(Profile(4), rx.PPro_ID)
            Assert.Equal(String.Empty, rx.Name)
            Assert.False(rx.LockUseofPkgIn)
            Assert.Empty(Rows(rx.RxFoodPackage))
            ' The selector is reloaded with the models of the new profile.
            Assert.Contains("Infant 6-11 Standard", Selector(view).Items.Cast(Of cModelForProfile)().Select(Function(m) m.Name))
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingModelCopiesItIntoPackage()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = OpenOn(shell, Diego)
            Click(shell, view, "btnAdd")
            Dim rx As cParticipantRX = Current(view)
            Assert.Equal("Child Standard", rx.Name)
            Dim lowfat As cModelForProfile = Selector(view).Items.Cast(Of cModelForProfile)().Single(Function(m) m.Name = "Child Lowfat")
            ' Selecting the model in the combo copies it into the package; OK is queued for any
            ' dialog.
            shell.Answering(DialogResult.OK, Sub() Selector(view).SelectedItem = lowfat)
            Assert.Equal("Child Lowfat", rx.Name)
            Assert.Equal("Child Lowfat", ShellHarness.Find(Of Label)(view, "lblFoodPackagenameData").Text)
            ' The package gets its own dataset and not the model's, so editing it cannot change
            ' the model.
            Assert.NotSame(lowfat.FullRxDataset, rx.RxFoodPackage)
            For Each pair In {({lowfat.FullRxDataset, rx.RxFoodPackage}), ({lowfat.TwoThirdRxDataset, rx.TwoThirdRxFoodPackage}), ({lowfat.OneThirdRxDataset, rx.OneThirdRxFoodPackage})}
                ' Totals match row by row in the full, 2/3 and 1/3 tables.
                Assert.Equal(Rows(pair(0)).Select(Function(r) r("Total")), Rows(pair(1)).Select(Function(r) r("Total")))
            Next
            Assert.Equal(Rows(lowfat.FullRxDataset).Select(Function(r) CType(r("ItemID"), Guid)), rx.cParticipantRxProdContainerList.Select(Function(c) c.PCon_ID))
            ' A package filled from a model counts as verified.
            Assert.True(rx.VerifiedIn)
        End Using
    End Sub

    <Fact>
    Public Sub EditKeepsChangesOnPackage()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = OpenOn(shell, Maria)
            ' Position 1 is the participant's latest package.
            Nav(view).cboNavigator.SelectedIndex = 1
            Click(shell, view, "btnEdit")
            Dim rx As cParticipantRX = Current(view)
            ' Edit turns off the view's read-only flag.
            Assert.False(CBool(ShellHarness.Member(view, "_readOnly")))
            Assert.Equal("Fully Breastfeeding Standard", Selector(view).Text)
            Tick(shell, view, "chkSelfReported", True)
            ' The message list is read from the shell form, where the screen shows its rule
            ' messages.
            Assert.Contains("Details is required.", shell.Form.Messages.Items.Cast(Of String)())
            TypeText(view, "txtDetails", "Reported by phone")
            TypeText(view, "txtComment", "Checked at clinic")
            Tick(shell, view, "chkLockPackageUse", True)
            Assert.True(rx.SelfReportingIn)
            Assert.Equal("Reported by phone", rx.SelfReportingDetail)
            Assert.Equal("Checked at clinic", rx.Comment)
            Assert.True(rx.LockUseofPkgIn)
            ' Special diet: no profile fits, so the rows go and only the blank model is left.
            Tick(shell, view, "chkSpecialDiet", True)
            Assert.True(rx.SpecialDietIn)
            Assert.Empty(Rows(rx.RxFoodPackage))
            ' With no profile found, the selector is left with a single entry.
            Assert.Equal(1, Selector(view).Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub EditAgainAfterSavingAPackageWithAnInvalidRow()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = OpenOn(shell, Diego)
            Nav(view).cboNavigator.SelectedIndex = 1
            Click(shell, view, "btnEdit")
            Tick(shell, view, "chkSpecialDiet", True)
            ' The package still fails the documentation rule, yet the save succeeds.
            shell.Answering(DialogResult.OK, Sub() shell.Form.Fire(CommandNames.Save))
            Assert.Equal("Saved", shell.Form.StatusLabel.Text)
            Click(shell, view, "btnEdit")
            Assert.False(CBool(ShellHarness.Member(view, "_readOnly")))
            ' Editing again brings the documentation rule back onto the message list.
            Assert.Contains("Medical Documentation is required.", shell.Form.Messages.Items.Cast(Of String)())
        End Using
    End Sub

    <Fact>
    Public Sub CopyClonesPackageAsNewEditablePackage()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = OpenOn(shell, Sofia)
            Dim source As cParticipantRX = Current(view)
            ' Copy belongs to the screen and not the navigator, hence onView.
            Click(shell, view, "btnCopy", onView:=True)
            Dim copy As cParticipantRX = Current(view)
            Assert.Equal(2, Packages(view).Count)
            Assert.True(copy.isNew)
            ' The copy gets a new ID, begins today and stays open; the source ends yesterday.
            Assert.NotEqual(source.ID, copy.ID)
            Assert.Equal(Today, copy.EffectiveBegDt.Date)
            Assert.Null(copy.EffectiveEndDt)
            Assert.Equal(Today.AddDays(-1), source.EffectiveEndDt.Value.Date)
            ' The copy holds its own datasets, with the same number of live rows.
            Assert.NotSame(source.RxFoodPackage, copy.RxFoodPackage)
            Assert.Equal(Rows(source.RxFoodPackage).Count, Rows(copy.RxFoodPackage).Count)
            ' The medical document is copied with a new ID, and both the container and the row's
            ' MedDocID point to that new ID.
            Dim doc As cMedicalDocumentation = copy.cMedicalDocumentationList.Single()
            Assert.NotEqual(source.cMedicalDocumentationList.Single().ID, doc.ID)
            Assert.Equal(doc.ID, copy.cParticipantRxProdContainerList.Single().MedDoc_ID)
            Assert.Equal(doc.ID, Rows(copy.RxFoodPackage).Single()("MedDocID"))
            Assert.False(CBool(ShellHarness.Member(view, "_readOnly")))
            ' The copy opens in edit mode and stays editable.
            Assert.True(Nav(view).CurrentlyEditing)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteAsksAndKeepsSavedPackageForSave()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = OpenOn(shell, Sofia)
            Dim saved As cParticipantRX = Current(view)
            ' Answering No keeps the package in the list.
            Click(shell, view, "btnDelete", DialogResult.No)
            Assert.Equal(1, Packages(view).Count)
            Click(shell, view, "btnDelete", DialogResult.Yes)
            Assert.Equal(0, Packages(view).Count)
            Dim deleted As ClientList(Of cParticipantRX) = Data(shell).CurrentParticipant.cParticipantRXDeletedList
            ' The deleted saved package moves to the participant's deleted list, so a save can
            ' remove it from the store.
            Assert.Equal({saved}, deleted)
            ' Both delete clicks asked the same confirmation.
            Assert.Equal(Enumerable.Repeat("Delete Confirmation: Are you sure you want to delete this Food Package?", 2), shell.MessageBoxes)
            ' An added package that was never saved is not kept.
            Click(shell, view, "btnAdd")
            Click(shell, view, "btnDelete", DialogResult.Yes)
            Assert.Equal(0, Packages(view).Count)
            ' The deleted list still holds only the saved package.
            Assert.Equal({saved}, deleted)
        End Using
    End Sub

    <Fact>
    Public Sub SaveWritesAddedAndDeletedPackages()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = OpenOn(shell, Sofia)
            Dim old As cParticipantRX = Current(view)
            Click(shell, view, "btnAdd")
            Dim added As cParticipantRX = Current(view)
            ' Position 0 is the old package; it is deleted before the save.
            Nav(view).cboNavigator.SelectedIndex = 0
            Click(shell, view, "btnDelete", DialogResult.Yes)
            shell.Answering(DialogResult.OK, Sub() shell.Form.Fire(CommandNames.Save))
            Assert.Equal("Saved", shell.Form.StatusLabel.Text)
            ' After the save the current package is no longer changed, and the labels show the
            ' signed-in staff member as creator and updater.
            Assert.False(Current(view).isChanged)
            Assert.Equal({"Ana Perez", "Ana Perez"}, {Ctl(Of Label)(view, "lblCreatedUserName").Text, Ctl(Of Label)(view, "lblUpdatedUserName").Text})
            Using form As New Global.Shell.ShellForm
                Dim reopened As cParticipantRX = Current(Reopen(shell, form, Sofia))
                ' The added package reads back with the same ID and values, and it is neither new
                ' nor changed.
                Assert.Equal(added.ID, reopened.ID)
                Assert.False(reopened.isNew OrElse reopened.isChanged)
                Assert.Equal(added.Name, reopened.Name)
                Assert.Equal(added.EffectiveBegDt, reopened.EffectiveBegDt)
                Assert.Equal(added.cParticipantRxProdContainerList.Count, reopened.cParticipantRxProdContainerList.Count)
                Assert.Equal({"90000000-0000-0000-0000-000000000001", "Ana Perez", "Ana Perez"}, {reopened.InsertStfpID.ToString(), reopened.CreatedUserName, reopened.UpdatedUserName})
                ' The deleted package no longer appears in the reopened list.
                Assert.DoesNotContain(old.ID, Packages(CType(form.MainWorkspace.ActiveSmartPart, FoodPackageView)).Cast(Of cParticipantRX)().Select(Function(r) r.ID))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CloseComparesPackagesAndLeavesWorkspace()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = OpenOn(shell, Maria)
            Click(shell, view, "btnAdd")
            ' After Add the new package is current; the earlier one sits at position 1 and had its
            ' end date set.
            Dim previous As cParticipantRX = CType(Packages(view)(1), cParticipantRX)
            shell.Answering(DialogResult.OK, Sub() shell.Form.Fire(CommandNames.Close))
            Assert.DoesNotContain(view, shell.Form.MainWorkspace.SmartParts.Cast(Of Object)())
            ' Closing removes the view from the workspace and releases its package binding source.
            Assert.Null(ShellHarness.Member(view, "bsParticipantRX"))
            ' Only its end date changed, so the package may be updated without an edit.
            Assert.True(previous.AutoEditIn)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshReadsFamilyFromStore()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = OpenOn(shell, Sofia)
            Click(shell, view, "btnAdd")
            shell.Answering(DialogResult.OK, Sub() shell.Form.Fire(CommandNames.Refresh))
            ' Refresh drops the unsaved package and reads the family again.
            Assert.Equal(1, Packages(view).Count)
            Assert.Same(Data(shell).CurrentParticipant, CType(ShellHarness.Member(view, "bsParticipant"), BindingSource).Current)
            ' The screen now binds to the objects the data service holds, and the remaining
            ' package is open again.
            Assert.Same(Data(shell).CurrentParticipant.cParticipantRXList.Single(), Current(view))
            Assert.Null(Current(view).EffectiveEndDt)
        End Using
    End Sub

    <Fact>
    Public Sub NonAdminOpenCreatesDuePackages()
        ' The second participant gets a birth date five months back, so a newer profile is due on
        ' opening.
        Dim olderSofia As Action(Of String) = Sub(folder) EditParticipant(folder, Sofia, Sub(p) p("BirthDt") = Today.AddMonths(-5).ToString("yyyy-MM-dd") & "T00:00:00+00:00")
        Using shell As New ShellHarness(Sub(folder)
                                            olderSofia(folder)
                                            NonAdmin(folder)
                                        End Sub)
            Dim view As FoodPackageView = OpenOn(shell, Sofia)
            ' The expected begin is the first of next month when the presenter allows an extra
            ' month, and today otherwise.
            Dim begin As Date = If(CBool(PresenterOf(view).canAddExtraMonth()), New Date(Today.Year, Today.Month, 1).AddMonths(1), Today)
            ' A single message box lists the participant with the begin date in short date format.
            Assert.Contains("Sofia Lopez: " & begin.ToString("d"), shell.MessageBoxes.Single())
            Assert.Equal(2, Packages(view).Count)
            Dim created As cParticipantRX = CType(Packages(view)(1), cParticipantRX)
            Assert.True(created.isNew)
            ' The package made on opening is inserted under SystemStaff, takes profile 4 with its
            ' default model, and gets one container per row.
            Assert.Equal(SystemStaff, created.InsertStfpID.ToString())
            Assert.Equal(begin, created.EffectiveBegDt.Date)
            Assert.Equal(Profile(4), created.PPro_ID)
            Assert.Equal("Infant 6-11 Standard", created.Name)
            Assert.Equal(Rows(created.RxFoodPackage).Count, created.cParticipantRxProdContainerList.Count)
            ' The package before it ends the day before the new begin.
            Assert.Equal(begin.AddDays(-1), CType(Packages(view)(0), cParticipantRX).EffectiveEndDt.Value.Date)
            shell.Answering(DialogResult.OK, Sub() shell.Form.Fire(CommandNames.Save))
            ' After the save, SystemStaff stays as the creator and shows as "System", while the
            ' signed-in staff member shows as the updater.
            Assert.Equal({SystemStaff, "System", "Luis Gomez"}, {created.InsertStfpID.ToString(), created.CreatedUserName, created.UpdatedUserName})
        End Using
        ' Here the shell starts without NonAdmin, so opening creates no package and shows no
        ' message box.
        Using shell As New ShellHarness(olderSofia)
            Assert.Equal(1, Packages(OpenOn(shell, Sofia)).Count)
            Assert.Empty(shell.MessageBoxes)
        End Using
    End Sub

#End Region

#Region " Rules "

    <Fact>
    Public Sub NewPackageStartDates()
        ' Not yet allowed food: the first period the infant is six months old, with message 4826.
        Using shell As New ShellHarness(Sub(folder) EditParticipant(folder, Sofia, Sub(p) p("isAllowedRxIn") = False))
            Dim view As FoodPackageView = OpenOn(shell, Sofia)
            Click(shell, view, "btnAdd")
            Assert.Equal(New Date(2027, 5, 1), Current(view).EffectiveBegDt.Date)
            Assert.Equal(Profile(4), Current(view).PPro_ID)
            Assert.StartsWith("Food Available Date: Food is not available", shell.MessageBoxes.Single())
        End Using
        ' Online delivery: the day after the latest package ends.
        Using shell As New ShellHarness(Sub(folder)
                                            ' The delivery method becomes Online, and the latest
                                            ' package now ends ten days ahead.
                                            EditJson(folder, "SystemParameters.json", Sub(j) j.Single(Function(p) CStr(p("Name")) = "EBT.EBTDeliveryMethod")("CharacterValue") = "Online")
                                            EditParticipant(folder, Maria, Sub(p) p("cParticipantRXList")(1)("EffectiveEndDt") = Today.AddDays(10).ToString("yyyy-MM-dd") & "T00:00:00+00:00")
                                        End Sub)
            Dim view As FoodPackageView = OpenOn(shell, Maria)
            Click(shell, view, "btnAdd")
            ' The new package begins the day after that end, 10 + 1 = 11 days ahead.
            Assert.Equal(Today.AddDays(11), Current(view).EffectiveBegDt.Date)
        End Using
    End Sub

    <Fact>
    Public Sub DatesChainByBeginDate()
        Using shell As New ShellHarness()
            Dim presenter As FoodPackageViewPresenter = PresenterOf(OpenOn(shell, Maria))
            Dim rxs As ClientList(Of cParticipantRX) = Data(shell).CurrentParticipant.cParticipantRXList
            ' LastRxEndDate: now while the latest package is open or ended before today, else the day after its end.
            Assert.Equal(Today, presenter.LastRxEndDate().Date)
            ' An end five days ahead gives six days ahead as LastRxEndDate; an end five days back
            ' gives today.
            rxs(1).EffectiveEndDt = New DateTimeOffset(Today.AddDays(5))
            Assert.Equal(Today.AddDays(6), presenter.LastRxEndDate().Date)
            rxs(1).EffectiveEndDt = New DateTimeOffset(Today.AddDays(-5))
            Assert.Equal(Today, presenter.LastRxEndDate().Date)
            ' AdjustDates: each package ends the day before the next begins, the latest is open and duplicates are left out.
            Dim later As New cParticipantRX(rxs(0).Part_ID) With {.EffectiveBegDt = New DateTimeOffset(Today.AddDays(30))}
            ' The new packages join the list after the two saved ones, so rxs(0) and rxs(1) keep
            ' their positions.
            Dim duplicate As New cParticipantRX(rxs(0).Part_ID) With {.EffectiveBegDt = New DateTimeOffset(Today.AddDays(60)), .DuplicateIn = True, .EffectiveEndDt = New DateTimeOffset(Today.AddDays(90))}
            rxs.AddRange({duplicate, later})
            ' AdjustDates sorts by begin date and leaves out the duplicate. The first package ends
            ' the day before the second begins, the second ends the day before the package thirty
            ' days out (day 29), and that package stays open.
            presenter.AdjustDates()
            Assert.Equal(New Date(2026, 10, 31), rxs(0).EffectiveEndDt.Value.Date)
            Assert.Equal(Today.AddDays(29), rxs(1).EffectiveEndDt.Value.Date)
            Assert.Null(later.EffectiveEndDt)
            ' The duplicate keeps the end date it was given.
            Assert.Equal(Today.AddDays(90), duplicate.EffectiveEndDt.Value.Date)
        End Using
    End Sub

    <Fact>
    Public Sub ProfileFollowsTypeAgeLevelAndDiet()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = OpenOn(shell, Sofia)
            Dim presenter As FoodPackageViewPresenter = PresenterOf(view)
            ' Builds a throwaway package with only a begin date and the diet flag, then asks the
            ' presenter for its profile.
            Dim profileOn = Function(begin As Date, specialDiet As Boolean) CType(presenter.GetParticipantProfileID(New cParticipantRX(Guid.Empty) With {.EffectiveBegDt = New DateTimeOffset(begin), .SpecialDietIn = specialDiet}), Guid?)
            ' Infant on formula by age; from 12 months as a child.
            Assert.Equal(Profile(3), profileOn(Today, False))
            Assert.Equal(Profile(4), profileOn(New Date(2027, 3, 1), False))
            ' By the later date the infant counts as a child, and a special diet gives a profile
            ' of its own.
            Assert.Equal(Profile(5), profileOn(New Date(2027, 11, 1), False))
            Assert.Equal(Profile(6), profileOn(New Date(2027, 11, 1), True))
            ' Breastfeeding level for women; none fits a special diet.
            CType(ShellHarness.Member(view, "bngPrimary"), NavigatorUserControl).cboNavigator.SelectedIndex = Maria
            Assert.Equal(Profile(2), profileOn(Today, False))
            ' A special diet gives Guid.Empty here, meaning no profile.
            Assert.Equal(New Guid?(Guid.Empty), profileOn(Today, True))
            ' Packages due on a profile change: a locked latest package is reported, not switched.
            Dim sofiaRxs As ClientList(Of cParticipantRX) = Data(shell).BenefitFamily.AllParticipants(Sofia).cParticipantRXList
            sofiaRxs(0).PPro_ID = Profile(4)
            ' The participant's only package gets profile 4 and the lock, so a profile change is
            ' due but the lock blocks it.
            sofiaRxs(0).LockUseofPkgIn = True
            ' The result maps each participant's name to the due begin dates with a flag; the
            ' locked package is reported under today with False.
            Dim changes As Dictionary(Of String, Dictionary(Of Date, Boolean)) = Data(shell).CreateParticipantRxs(False)
            Assert.Equal({"Sofia Lopez"}, changes.Keys)
            Assert.Equal({New KeyValuePair(Of Date, Boolean)(Today, False)}, changes("Sofia Lopez"))
            Assert.Equal(1, sofiaRxs.Count)
            ' No package is added, and the locked one stays open.
            Assert.Null(sofiaRxs(0).EffectiveEndDt)
        End Using
    End Sub

    <Fact>
    Public Sub SavedPackagesReadBackWithTablesAndDocuments()
        Using shell As New ShellHarness(AddressOf NonAdmin)
            Dim view As FoodPackageView = OpenOn(shell, Sofia)
            Dim source As cParticipantRX = Current(view)
            Click(shell, view, "btnCopy", onView:=True)
            Dim copy As cParticipantRX = Current(view)
            shell.Answering(DialogResult.OK, Sub() shell.Form.Fire(CommandNames.Save))
            ' Saving the copy ends the source; it does not delete it.
            Assert.Empty(Data(shell).CurrentParticipant.cParticipantRXDeletedList)
            ' The copy is Luis's; the source he ended keeps its creator; Maria's untouched package keeps its names.
            Dim untouched As cParticipantRX = Data(shell).BenefitFamily.AllParticipants(Maria).cParticipantRXList.First()
            ' The copy shows the signed-in staff member as creator and updater. The source keeps
            ' its creator but takes the new updater, and the other participant's package keeps
            ' both names.
            Assert.Equal({"Luis Gomez", "Luis Gomez", "Ana Perez", "Luis Gomez", "Ana Perez", "Ana Perez"},
                         {copy.CreatedUserName, copy.UpdatedUserName, source.CreatedUserName, source.UpdatedUserName, untouched.CreatedUserName, untouched.UpdatedUserName})
            Using form As New Global.Shell.ShellForm
                Dim reopened As cParticipantRX = Packages(Reopen(shell, form, Sofia)).Cast(Of cParticipantRX)().Single(Function(r) r.ID = copy.ID)
                Assert.Equal({"90000000-0000-0000-0000-000000000002", "Luis Gomez", "Luis Gomez"}, {reopened.InsertStfpID.ToString(), reopened.CreatedUserName, reopened.UpdatedUserName})
                Dim table As DataTable = reopened.RxFoodPackage.Tables(0)
                ' The read-back table has typed columns again: Guid, Decimal and Boolean. Its
                ' Total expression is restored, and it computes 9 for row 0.
                Assert.Equal({GetType(Guid), GetType(Decimal), GetType(Boolean)}, {"CategoryID", "F1", "CVV"}.Select(Function(c) table.Columns(c).DataType))
                Assert.NotEmpty(table.Columns("Total").Expression)
                Assert.Equal(9D, table.Rows(0)("Total"))
                Dim doc As cMedicalDocumentation = reopened.cMedicalDocumentationList.Single()
                ' The copied document keeps its ID through the save, and the container and row
                ' still point to it.
                Assert.Equal(copy.cMedicalDocumentationList.Single().ID, doc.ID)
                Assert.Equal(doc.ID, reopened.cParticipantRxProdContainerList.Single().MedDoc_ID)
                Assert.Equal(doc.ID, table.Rows(0)("MedDocID"))
                Assert.NotNull(reopened.TwoThirdRxFoodPackage)
            End Using
        End Using
    End Sub

#End Region

End Class
