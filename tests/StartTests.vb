Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit
Imports TALMEBEX.Food.FoodPackage
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

''' <summary>
''' Start: the menu nodes open the Food Package screen on the sample data, and
''' the screen follows the participant and package navigators and the over-age toggle.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Reads a label's text by control name anywhere under the view. Find throws unless exactly one
    ''' control has that name, so a renamed or duplicated label fails the test at this call.
    ''' </summary>
    Private Shared Function Header(ByVal view As Control, ByVal name As String) As String
        Return ShellHarness.Find(Of Label)(view, name).Text
    End Function

    ''' <summary>
    ''' Returns the header texts of visible grid columns only, in the order of the Columns
    ''' collection rather than the on-screen display order.
    ''' </summary>
    Private Shared Function GridHeaders(ByVal view As Control) As String()
        Return ShellHarness.Find(Of DataGridView)(view, "grdFoodPackage").Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).Select(Function(c) c.HeaderText).ToArray()
    End Function

    ''' <summary>
    ''' Reads the view's non-public package BindingSource by reflection. Its list holds the current
    ''' participant's packages, and its Current is the package the screen shows.
    ''' </summary>
    Private Shared Function Packages(ByVal view As Control) As BindingSource
        Return CType(ShellHarness.Member(view, "bsParticipantRX"), BindingSource)
    End Function

    <Fact>
    Public Sub PaperOnlyNodeShowsCurrentParticipantAndPackage()
        ' Maria's packages stored latest first are listed by their begin dates.
        Using shell As New ShellHarness(Sub(folder) EditJson(folder, "Family.json", Sub(family)
                                                                                       ' Removing the first stored package and appending it
                                                                                       ' moves it to the end, so the file no longer lists
                                                                                       ' packages in date order. The navigator assertion
                                                                                       ' then shows the screen orders them by begin date
                                                                                       ' itself.
                                                                                       Dim packages As JArray = CType(family("AllParticipants")(0)("cParticipantRXList"), JArray)
                                                                                       Dim first As JToken = packages(0)
                                                                                       first.Remove()
                                                                                       packages.Add(first)
                                                                                   End Sub))
            Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
            Assert.Same(view, shell.Form.MainWorkspace.ActiveSmartPart)
            Assert.Equal("Breastfeeding", Header(view, "lblCategoryData"))
            Assert.Equal("04/12/1996", Header(view, "lblDOBData"))
            Dim navigator As NavigatorUserControl = ShellHarness.Find(Of NavigatorUserControl)(view, "baseNavigatorUserControl")
            ' GetItemText applies the combo's own formatting, so the begin dates are compared as
            ' the user sees them, not as raw objects.
            Assert.Equal({"06/01/2026", "11/01/2026"}, navigator.cboNavigator.Items.Cast(Of Object)().Select(Function(i) navigator.cboNavigator.GetItemText(i)).ToArray())
            Assert.Equal({"Category", "Item Description", "FI1", "FI2", "FI3", "Month", "Total", "Doc ID", "Direct"}, GridHeaders(view))
            Dim grid As DataGridView = ShellHarness.Find(Of DataGridView)(view, "grdFoodPackage")
            Assert.Equal(6, grid.Rows.Count)
            Assert.Equal("19 Fruits and Vegetables", grid.Rows(0).Cells(0).FormattedValue)
            Assert.Equal("Pregnant Standard", Header(view, "lblFoodPackagenameData"))
            Assert.Equal("10/31/2026", Header(view, "lblPackageEndDateData"))
            Assert.True(ShellHarness.Find(Of Label)(view, "lblFoodPackageStatusVerified").Visible)
            Assert.Equal("Monthly", ShellHarness.Find(Of ComboBox)(view, "cboFBIssuance").Text)
            Assert.Equal("Ready", shell.Form.StatusLabel.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ANodeChosenWhileTheScreenIsOpenClosesItFirst()
        Using shell As New ShellHarness()
            ' Keeps the paper screen's current package and captures its item descriptions, so the
            ' test can show that switching nodes closed that screen without altering the package.
            Dim rx As cParticipantRX = CType(Packages(shell.Open(EventTopicNames.PaperOnlyFoodPackage)).Current, cParticipantRX)
            Dim items As Func(Of Object()) = Function() rx.RxFoodPackage.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("ItemDescription")).ToArray()
            Dim before As Object() = items()
            Dim view As FoodPackageView = shell.Open(EventTopicNames.EBTOnlyFoodPackage)
            ' Comparing with a one-element array proves the workspace holds only the new view; the
            ' earlier screen was closed, not left behind.
            Assert.Equal({CObj(view)}, shell.Form.MainWorkspace.SmartParts)
            Assert.Equal(before, items())
            Assert.Equal("Pregnant Standard", rx.Name)
            ' Firing Save after the switch checks that the family still saves and that the package
            ' name is written to the copy's file as a JSON string.
            shell.Form.Fire(CommandNames.Save)
            Assert.Equal("Saved", shell.Form.StatusLabel.Text)
            Assert.Contains("""Pregnant Standard""", File.ReadAllText(Path.Combine(shell.DataFolder, "Family.json")))
        End Using
    End Sub

    <Fact>
    Public Sub EBTNodeShowsEBTLayoutWhenDeliveryIsNotFI()
        ' String.Replace switches every quoted FI token in the parameters file to EBT, not just
        ' one named parameter.
        Using shell As New ShellHarness(Sub(folder) ReplaceInFile(folder, "SystemParameters.json", """FI""", """EBT"""))
            Dim view As FoodPackageView = shell.Open(EventTopicNames.EBTOnlyFoodPackage)
            Dim headers As String() = GridHeaders(view)
            Assert.Equal({"Category", "Subcategory", "Qty"}, headers.Take(3).ToArray())
            Assert.Contains("UOM", headers)
            Assert.DoesNotContain("FI1", headers)
            Assert.False(ShellHarness.Find(Of Button)(view, "btnAddFI").Visible)
            Assert.False(ShellHarness.Find(Of Button)(view, "btnRemoveFI").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub NavigatorsRebindParticipantsAndPackages()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
            ' OnMoveNextItemClick on the participant navigator acts like its Next button. DoEvents
            ' lets queued rebinding run before the current participant is read.
            ShellHarness.Find(Of NavigatorUserControl)(view, "bngPrimary").OnMoveNextItemClick()
            Application.DoEvents()
            Assert.Equal("Sofia", CType(ShellHarness.Member(view, "CurrentParticipant"), cParticipant).FirstName)
            Assert.Equal({"Infant Formula Powder 0-3"}, Packages(view).Cast(Of cParticipantRX)().Select(Function(p) p.Name).ToArray())
            ShellHarness.Find(Of NavigatorUserControl)(view, "bngPrimary").OnMoveNextItemClick()
            Dim grid As DataGridView = ShellHarness.Find(Of DataGridView)(view, "grdFoodPackage")
            Dim firstRows As Integer = grid.Rows.Count
            ' The package navigator moves to the current participant's second package. The header,
            ' the BindingSource's Current and the grid's row count are then checked against that
            ' package.
            ShellHarness.Find(Of NavigatorUserControl)(view, "baseNavigatorUserControl").OnMoveNextItemClick()
            Application.DoEvents()
            Assert.Equal("Child Lowfat", Header(view, "lblFoodPackagenameData"))
            Assert.Same(Packages(view).Current, CType(ShellHarness.Member(view, "CurrentParticipant"), cParticipant).cParticipantRXList(1))
            Assert.Equal(CType(Packages(view).Current, cParticipantRX).RxFoodPackage.Tables(0).Rows.Count, grid.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub OverAgeToggleShowsOverAgeParticipants()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
            Dim rebinds As Integer = 0
            ' Counting ListChanged events on the participant BindingSource proves that the toggle
            ' rebinds the participant list.
            AddHandler CType(ShellHarness.Member(view, "bsParticipant"), BindingSource).ListChanged, Sub() rebinds += 1
            ShellHarness.Find(Of CheckBox)(view, "chkShowOverAgeDeceased").Checked = True
            Application.DoEvents()
            Assert.True(shell.Root.Services.Get(Of IClinicServicesDataModuleService)().ShowingOverAgeAndDeceased)
            Assert.True(rebinds > 0)
            ' Four participants with the toggle on and three with it off, so the sample data holds
            ' one participant that the default view hides.
            Assert.Equal(4, CType(ShellHarness.Member(view, "bsParticipant"), BindingSource).Count)
            ShellHarness.Find(Of CheckBox)(view, "chkShowOverAgeDeceased").Checked = False
            Assert.Equal(3, CType(ShellHarness.Member(view, "bsParticipant"), BindingSource).Count)
        End Using
    End Sub

    <Fact>
    Public Sub MissingReferenceDataShowsMessage9557AndKeepsScreenReadOnly()
        ' Deleting FoodRules.json removes reference data before the shell reads it. The harness
        ' records the resulting message box as caption, colon, text.
        Using shell As New ShellHarness(Sub(folder) File.Delete(Path.Combine(folder, "FoodRules.json")))
            Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
            Assert.Equal({"Wait State: Food data is not available yet. Please try again later."}, shell.MessageBoxes)
            Assert.False(ShellHarness.Find(Of NavigatorUserControl)(view, "baseNavigatorUserControl").Enabled)
            Assert.False(ShellHarness.Find(Of Button)(view, "btnAddFood").Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' Replaces every occurrence of oldText in a file of the copy, using ordinal String.Replace.
    ''' When the text is absent, the file is rewritten unchanged and no error is raised.
    ''' ScreenActions.Start also calls this for its parameter pairs.
    ''' </summary>
    Friend Shared Sub ReplaceInFile(ByVal folder As String, ByVal file As String, ByVal oldText As String, ByVal newText As String)
        Dim path As String = System.IO.Path.Combine(folder, file)
        System.IO.File.WriteAllText(path, System.IO.File.ReadAllText(path).Replace(oldText, newText))
    End Sub

End Class
