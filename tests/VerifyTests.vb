Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Xunit
Imports TALMEBEX.Food.FoodPackage
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services

''' <summary>
''' Verify a food package (FI, Smart Card and Online), its alerts, the contract label, the extra
''' month and the profile fallback; then the verification, card and issuance-date rules.
''' </summary>
Public Class VerifyTests

#Region " Screen actions "

    ''' <summary>
    ''' A passing verify sets VerifiedIn and shows the verified label with no alerts. Any later grid
    ''' edit must clear the mark and switch to the unverified label.
    ''' </summary>
    <Fact>
    Public Sub VerifyMarksAPassingPackageAndAnEditDropsTheMark()
        ' BeginToday makes the first participant's second package start today, unverified; that is
        ' the package EditPackage moves to.
        Using shell As New ShellHarness(Sub(f) EditFamily(f, Sub(family) BeginToday(family, 0, 1)))
            Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
            Dim rx As cParticipantRX = EditPackage(shell, view)
            Verify(shell, view)
            Assert.True(rx.VerifiedIn)
            Assert.True(ShellHarness.Find(Of Label)(view, "lblFoodPackageStatusVerified").Visible)
            Assert.Empty(shell.Form.Alerts.Items)

            Dim grid As DataGridView = ShellHarness.Find(Of DataGridView)(view, "grdFoodPackage")
            ' A plain user edit of column F2 in grid row 1. No save follows, so the edit alone
            ' must drop VerifiedIn.
            grid.CurrentCell = grid.Rows(1).Cells("F2")
            grid.BeginEdit(True)
            grid.EditingControl.Text = "2"
            grid.EndEdit()
            Assert.False(rx.VerifiedIn)
            Assert.True(ShellHarness.Find(Of Label)(view, "lblFoodPackageStatusUnVerified").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub VerifyShowsTheAlertsOfAFailingPackage()
        Using shell As New ShellHarness(Sub(f) EditFamily(f, Sub(family)
                                                                 BeginToday(family, 0, 1)
                                                                 Rows(family, 0, 1)(1)("F2") = 5                 ' lowfat milk 5 + 3
                                                                 ' Only the ItemID changes, so the row keeps its
                                                                 ' stored description. The alert below still names
                                                                 ' Cheese, 16 oz: the check judges the row by its ID
                                                                 ' but names it by the row's text.
                                                                 Rows(family, 0, 1)(2)("ItemID") = InfantCereal
                                                             End Sub))
            Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
            Dim rx As cParticipantRX = EditPackage(shell, view)
            Verify(shell, view)
            Assert.False(rx.VerifiedIn)
            Assert.True(ShellHarness.Find(Of Label)(view, "lblFoodPackageStatusUnVerified").Visible)
            ' Each alert is shown as title, number and text. Here they appear in row order: the
            ' milk row's quantity alert, then the item outside the model package.
            Assert.Equal({"Food Package Verification Results 4833: Milk, Lowfat, Gallon: the quantity 8 is more than the 6 allowed by the Fully Breastfeeding profile.",
                          "Food Package Verification Results 4832: Cheese, 16 oz is not in a model food package of the Fully Breastfeeding profile."},
                         shell.Form.Alerts.Items.Cast(Of String)().ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' In Smart Card mode, Verify opens a Read Card prompt. ReadingCard records the number it shows
    ''' and accepts it, while Answering records the insert-card message box.
    ''' </summary>
    <Fact>
    Public Sub SmartCardVerifyReadsTheCardThroughTheBroker()
        Using shell As New ShellHarness(Sub(f)
                                            EbtMode(f, "Smart Card")
                                            EditFamily(f, Sub(family) EbtPackage(family))
                                        End Sub)
            Dim view As FoodPackageView = shell.Open(EventTopicNames.EBTOnlyFoodPackage)
            Dim rx As cParticipantRX = EditPackage(shell, view)
            Dim prompts As List(Of String) = ReadingCard(shell, Sub() Verify(shell, view))
            ' The prompt comes prefilled with exactly one number, the same one that keys
            ' CardBalances.json.
            Assert.Equal({"6001000000000001"}, prompts)
            Assert.Contains("Insert Card: Please insert card to verify foods as infant turning one year old", shell.MessageBoxes)
            Assert.True(rx.VerifiedIn)
            Assert.Empty(shell.Form.Alerts.Items)
        End Using
    End Sub

    <Fact>
    Public Sub OnlineVerifyReadsBenefitsWithoutAskingForTheCard()
        Using shell As New ShellHarness(Sub(f)
                                            EbtMode(f, "Online")
                                            EditFamily(f, Sub(family) EbtPackage(family))
                                            ' Written before start-up: 599 hundredths of milk
                                            ' against the 6 gallons (600) issued, so the
                                            ' comparison fails.
                                            Balances(f, 599)
                                        End Sub)
            Dim view As FoodPackageView = shell.Open(EventTopicNames.EBTOnlyFoodPackage)
            Dim rx As cParticipantRX = EditPackage(shell, view)
            Dim prompts As List(Of String) = ReadingCard(shell, Sub() Verify(shell, view))
            ' Online mode reads balances with no Read Card prompt and no message box, yet still
            ' fails on the short balance.
            Assert.Empty(prompts)
            Assert.Empty(shell.MessageBoxes)
            Assert.False(rx.VerifiedIn)
            Assert.Equal({"Food Package Verification Results 4835: The card holds fewer benefits than were issued on this food package."}, shell.Form.Alerts.Items.Cast(Of String)().ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ContractLabelFollowsTheFormulaRebates()
        ' Diego's first package gets the non-contract concentrate, which has no FI rebate.
        Using shell As New ShellHarness(Sub(f) EditFamily(f, Sub(family)
                                                                 ' Row 1 of the third participant's first package is
                                                                 ' given the category and item that the test's
                                                                 ' opening comment calls the non-contract
                                                                 ' concentrate.
                                                                 Rows(family, 2, 0)(1)("CategoryID") = "10000000-0000-0000-0000-000000000021"
                                                                 Rows(family, 2, 0)(1)("ItemID") = "30000000-0000-0000-0000-000000000011"
                                                             End Sub))
            Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
            Dim label As Label = ShellHarness.Find(Of Label)(view, "lblContract")
            ' The label starts empty for the first participant. It is recomputed on each
            ' participant move, giving Contract and then Non-Contract.
            Assert.Equal(String.Empty, label.Text)
            Participants(view).OnMoveNextItemClick()
            Application.DoEvents()
            Assert.Equal(" (Contract)", label.Text)
            Participants(view).OnMoveNextItemClick()
            Application.DoEvents()
            Assert.Equal(" (Non-Contract)", label.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ExtraMonthMovesTheSwitchToTheNextPeriod()
        ' Sofia is 3 months old today and 4 on the next period's first day (another profile). A
        ' non-admin opening the screen gets the package switches. Calendar periods begin on day 1
        ' whatever the family's floating day.
        Dim nextPeriod As Date = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(1)
        ' Runs twice. When issued, the current issuance's first use falls on this calendar
        ' period's first day (one month before the next); otherwise it falls in the previous
        ' period, and the extra month must be refused.
        For Each issued As Boolean In {True, False}
            Using shell As New ShellHarness(Sub(f)
                                                StaffSignedIn(f, "90000000-0000-0000-0000-000000000002")
                                                EditFamily(f, Sub(family)
                                                                  family("FloatingDayNr") = 20
                                                                  ' Birth is four months before the next period's
                                                                  ' first day. For example, with the next period
                                                                  ' starting in month M, birth is day 1 of month M
                                                                  ' minus 4.
                                                                  family("AllParticipants")(1)("BirthDt") = Iso(nextPeriod.AddMonths(-4))
                                                                  For Each issuance As JToken In family.SelectTokens("AllParticipants[*].cParticipantEBTIssuanceList[*]")
                                                                      issuance("FirstUseDtAsSaved") = Iso(If(issued, nextPeriod.AddMonths(-1), nextPeriod.AddMonths(-2)))
                                                                      ' Created yesterday, so the rule that refuses an
                                                                      ' issuance created today does not decide the
                                                                      ' outcome.
                                                                      issuance("CreateDtAsSaved") = Iso(Date.Today.AddDays(-1))
                                                                  Next
                                                              End Sub)
                                            End Sub)
                Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
                ' canAddExtraMonth is called late-bound on the presenter object, and its result
                ' must equal issued.
                Assert.Equal(issued, CBool(Presenter(view).canAddExtraMonth()))
                Dim sofia As cParticipant = shell.Root.Services.Get(Of IClinicServicesDataModuleService)().BenefitFamily.AllParticipants(1)
                If issued Then
                    ' When allowed, the last package begins on the next period's first day. A
                    ' message box lists the participant's name, a colon and that date in short
                    ' date format.
                    Assert.Equal(nextPeriod, sofia.cParticipantRXList.Last().EffectiveBegDt.Date)
                    Assert.Contains("Sofia Lopez: " & nextPeriod.ToString("d"), String.Join("|", shell.MessageBoxes))
                Else
                    ' Without the extra month, no switch package is added.
                    Assert.Single(sofia.cParticipantRXList)
                End If
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ProfileFallbackLetsASpecialDietChildHaveInfantFormula()
        Using shell As New ShellHarness(Sub(f) EditFamily(f, AddressOf SpecialDietFormulaForDiego))
            Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
            Participants(view).OnMoveNextItemClick()
            ' Two participant moves reach the third participant, whose current package was
            ' rewritten as special-diet formula.
            Participants(view).OnMoveNextItemClick()
            Application.DoEvents()
            Dim rx As cParticipantRX = EditPackage(shell, view)
            Verify(shell, view)
            ' After Verify, the package records the (4, 11) age band it fell back to, and it
            ' passes with no alerts.
            Assert.Equal((4, 11), rx.AgeForProfileFallback)
            Assert.True(rx.VerifiedIn)
            Assert.Empty(shell.Form.Alerts.Items)
        End Using
    End Sub

#End Region

#Region " Rules "

    <Fact>
    Public Sub VerificationRules()
        Using shell As New ShellHarness(Sub(f) EditFamily(f, AddressOf SpecialDietFormulaForDiego))
            Dim family As cBenefitFamily = shell.Root.Services.Get(Of IClinicServicesDataModuleService)().BenefitFamily
            Dim maria As cParticipant = family.AllParticipants(0)
            Dim rx As cParticipantRX = maria.cParticipantRXList(1)
            ' Check calls VerifyExistingFoodPackage directly, without the screen. The first
            ' participant's second package passes as loaded.
            Assert.Empty(Check(rx, maria))

            Dim table As DataTable = rx.RxFoodPackage.Tables(0)
            table.Rows(1)("F1") = 1                                       ' lowfat milk 7 > 6
            table.Rows(2)("ItemID") = New Guid(InfantCereal)
            table.Rows(3).Delete()                                        ' deleted rows do not count
            ' The 4833 parameters are item, quantity, limit and profile; the 4832 parameters are
            ' item and profile. The deleted row adds no alert.
            Assert.Equal({"4833 Milk, Lowfat, Gallon|7|6|Fully Breastfeeding", "4832 Cheese, 16 oz|Fully Breastfeeding"}, Check(rx, maria))

            ' A random profile ID matches no profile. Verification then gives a single 4800 alert
            ' with no parameters, which Check renders as the number and a trailing space.
            rx.PPro_ID = Guid.NewGuid()
            Assert.Equal({"4800 "}, Check(rx, maria))

            ' Sofia's 0-3 months profile, six months after her birth.
            Dim sofia As cParticipant = family.AllParticipants(1)
            ' asOf moves the verification date six months past birth. The 0-3 months profile then
            ' yields 4834 with the parameters 6 and the profile name.
            Assert.Equal({"4834 6|Infant Fully Formula 0-3 Months"}, Check(sofia.cParticipantRXList(0), sofia, sofia.BirthDtDate.Value.AddMonths(6)))

            ' Diego's special-diet formula is allowed only through the fallback, and only while
            ' every row is formula (21, 31, 41).
            Dim diego As cParticipant = family.AllParticipants(2)
            Dim formula As cParticipantRX = diego.cParticipantRXList(1)
            ' AgeForProfileFallback is a tuple. (4, 11) lets the check fall back, (-1, -1) stops
            ' it, and fallback:=False disables it for one call; each case gives one 4832 alert or
            ' none.
            formula.AgeForProfileFallback = (4, 11)
            Assert.Empty(Check(formula, diego))
            Assert.Equal({"4832 Contract Formula Powder, 12.4 oz|Child Special Diet"}, Check(formula, diego, fallback:=False))
            formula.AgeForProfileFallback = (-1, -1)
            Assert.Single(Check(formula, diego))
            formula.AgeForProfileFallback = (4, 11)
            ' One added non-formula row makes the fallback fail for the whole package. Both rows
            ' then get a 4832 alert, the formula row included.
            Dim milk As DataRow = formula.RxFoodPackage.Tables(0).Rows.Add()
            milk("CategoryID") = New Guid("10000000-0000-0000-0000-000000000001")
            milk("ItemID") = New Guid("30000000-0000-0000-0000-000000000002")
            milk("ItemDescription") = "Milk"
            Assert.Equal({"4832 Contract Formula Powder, 12.4 oz|Child Special Diet", "4832 Milk|Child Special Diet"}, Check(formula, diego))
        End Using
    End Sub

    <Fact>
    Public Sub CardReadFailsOnAShortBalanceAnUnknownCardOrACancel()
        Using shell As New ShellHarness(Sub(f)
                                            EbtMode(f, "Smart Card")
                                            EditFamily(f, Sub(family) EbtPackage(family))
                                        End Sub)
            Dim view As FoodPackageView = shell.Open(EventTopicNames.EBTOnlyFoodPackage)
            Dim rx As cParticipantRX = EditPackage(shell, view)
            ' Maria was issued 6 gallons of lowfat milk; the card holds hundredths.
            Balances(shell.DataFolder, 599)
            ' The balances are rewritten after start-up and alert 4835 still appears, so the card
            ' read takes balances from the file at verify time.
            ReadingCard(shell, Sub() Verify(shell, view))
            Assert.False(rx.VerifiedIn)
            Assert.Equal({"Food Package Verification Results 4835: The card holds fewer benefits than were issued on this food package."}, shell.Form.Alerts.Items.Cast(Of String)().ToArray())
            ' An unknown card and a cancelled prompt drop the mark a passing read gave.
            rx.VerifiedIn = True
            ' cardNr types an unknown number into the prompt, and cancel closes it with Cancel.
            ' Both clear the mark set by hand. The final Empty check shows that these verifies
            ' leave no alerts behind.
            ReadingCard(shell, Sub() Verify(shell, view), cardNr:="6001000000000999")
            Assert.False(rx.VerifiedIn)
            rx.VerifiedIn = True
            ReadingCard(shell, Sub() Verify(shell, view), cancel:=True)
            Assert.False(rx.VerifiedIn)
            Assert.Empty(shell.Form.Alerts.Items)
        End Using
    End Sub

    <Fact>
    Public Sub IssuanceDateRules()
        Dim firstOfMonth As New Date(Date.Today.Year, Date.Today.Month, 1)
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
            Dim family As cBenefitFamily = shell.Root.Services.Get(Of IClinicServicesDataModuleService)().BenefitFamily
            Dim issuance As cParticipantEBTIssuance = OnlyIssuance(family)
            ' On the default cycle, the current period's issuance date is the first of the month.
            Assert.Equal(firstOfMonth, CDate(Presenter(view).CurrentPeriodIssuanceDate))
            issuance.FirstUseDtAsSaved = firstOfMonth
            ' Baseline that passes: first use on the period's first day, created three days before
            ' it. Each later step breaks one condition and restores it before the next.
            issuance.CreateDtAsSaved = firstOfMonth.AddDays(-3)
            Assert.True(CBool(Presenter(view).canAddExtraMonth()))
            issuance.FirstUseDtAsSaved = firstOfMonth.AddDays(-1)                ' used before this period
            Assert.False(CBool(Presenter(view).canAddExtraMonth()))
            issuance.FirstUseDtAsSaved = firstOfMonth
            issuance.CreateDtAsSaved = DateTimeOffset.Now                         ' issued today
            Assert.False(CBool(Presenter(view).canAddExtraMonth()))
            issuance.CreateDtAsSaved = firstOfMonth.AddDays(-3)
            ' An issue type of REMO fails the check, while ISSU passes.
            issuance.EBTIssueTypeCd = "REMO"
            Assert.False(CBool(Presenter(view).canAddExtraMonth()))
            issuance.EBTIssueTypeCd = "ISSU"
            family.AllParticipants(0).CurrentParticipantIncFamily = New cParticipantIncFamily With {.IncF_ID = Guid.NewGuid()}
            Assert.False(CBool(Presenter(view).canAddExtraMonth()))               ' not in the income family
        End Using

        ' A floating-day cycle issues on the family's day, the month's last day when shorter, and
        ' on today without a day.
        Using shell As New ShellHarness(Sub(f) SetParameter(f, "FI.FoodIssuanceCycle", "ENDORSER"))
            Dim view As FoodPackageView = shell.Open(EventTopicNames.PaperOnlyFoodPackage)
            Dim family As cBenefitFamily = shell.Root.Services.Get(Of IClinicServicesDataModuleService)().BenefitFamily
            ' 31 is clamped to the month's last day, for example 30 in a 30-day month. Then 0,
            ' meaning no day, gives today.
            family.FloatingDayNr = 31
            Dim lastDay As New Date(Date.Today.Year, Date.Today.Month, Date.DaysInMonth(Date.Today.Year, Date.Today.Month))
            Assert.Equal(lastDay, CDate(Presenter(view).CurrentPeriodIssuanceDate))
            family.FloatingDayNr = 0
            Assert.Equal(Date.Today, CDate(Presenter(view).CurrentPeriodIssuanceDate))
            family.FloatingDayNr = 15
            Dim issuance As cParticipantEBTIssuance = OnlyIssuance(family)
            issuance.CreateDtAsSaved = firstOfMonth.AddDays(-3)
            ' With day 15 the period starts at firstOfMonth plus 14 days. First use on that day
            ' passes; one day earlier, still in the calendar month, counts as before the period.
            issuance.FirstUseDtAsSaved = firstOfMonth.AddDays(14)
            Assert.True(CBool(Presenter(view).canAddExtraMonth()))
            issuance.FirstUseDtAsSaved = firstOfMonth.AddDays(13)
            Assert.False(CBool(Presenter(view).canAddExtraMonth()))
        End Using
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>
    ''' An item ID put into a row to make it an item outside the profile's model package, which
    ''' alert 4832 reports.
    ''' </summary>
    Private Const InfantCereal As String = "30000000-0000-0000-0000-000000000007"

    ''' <summary>
    ''' Returns the view's private _presenter as Object. Members such as canAddExtraMonth and
    ''' CurrentPeriodIssuanceDate are therefore bound at run time, and a rename fails only when the
    ''' test runs.
    ''' </summary>
    Private Shared Function Presenter(ByVal view As FoodPackageView) As Object
        Return ShellHarness.Member(view, "_presenter")
    End Function

    ''' <summary>
    ''' bngPrimary moves between participants, while baseNavigatorUserControl moves between the
    ''' current participant's packages.
    ''' </summary>
    Private Shared Function Participants(ByVal view As FoodPackageView) As NavigatorUserControl
        Return ShellHarness.Find(Of NavigatorUserControl)(view, "bngPrimary")
    End Function

    ''' <summary>Moves to the current participant's second package, clicks Edit and returns the package.</summary>
    Private Shared Function EditPackage(ByVal shell As ShellHarness, ByVal view As FoodPackageView) As cParticipantRX
        ' The BindingSource is fetched first so that, after the Edit click, its Current is the
        ' package being edited.
        Dim packages As BindingSource = CType(ShellHarness.Member(view, "bsParticipantRX"), BindingSource)
        Dim navigator As NavigatorUserControl = ShellHarness.Find(Of NavigatorUserControl)(view, "baseNavigatorUserControl")
        navigator.OnMoveNextItemClick()
        Application.DoEvents()
        ' The Edit click runs under Answering, so any message box it shows is accepted with OK
        ' instead of blocking the test.
        shell.Answering(DialogResult.OK, Sub() ShellHarness.Find(Of Button)(navigator, "btnEdit").PerformClick())
        Return CType(packages.Current, cParticipantRX)
    End Function

    Private Shared Sub Verify(ByVal shell As ShellHarness, ByVal view As FoodPackageView)
        ' The Verify click runs under Answering because it can show message boxes, such as the
        ' insert-card notice.
        shell.Answering(DialogResult.OK, Sub() ShellHarness.Find(Of Button)(view, "btnVerify").PerformClick())
    End Sub

    ''' <summary>
    ''' Runs action answering the card reader's prompts (OK, with cardNr typed when given, or
    ''' Cancel); returns the card numbers the prompts showed.
    ''' </summary>
    Private Shared Function ReadingCard(ByVal shell As ShellHarness, ByVal action As Action, Optional ByVal cardNr As String = Nothing, Optional ByVal cancel As Boolean = False) As List(Of String)
        Dim shown As New List(Of String)
        ' A second 50 ms timer, next to the one Answering starts, handles only forms titled Read
        ' Card. Both tick on the UI thread while the dialog's modal loop pumps messages.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   ' ToList takes a snapshot, so closing forms through
                                   ' DialogResult cannot disturb the enumeration.
                                   For Each open As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Text = "Read Card").ToList()
                                       Dim number As TextBox = ShellHarness.Find(Of TextBox)(open, "txtCardNr")
                                       ' The number is recorded before any typing, so the result
                                       ' holds what each handled prompt showed, one entry per
                                       ' prompt.
                                       shown.Add(number.Text)
                                       If cardNr IsNot Nothing Then number.Text = cardNr
                                       open.DialogResult = If(cancel, DialogResult.Cancel, DialogResult.OK)
                                   Next
                               End Sub
        timer.Start()
        Try
            ' The action runs inside Answering, so ordinary message boxes during the read are
            ' still recorded and answered with OK.
            shell.Answering(DialogResult.OK, action)
        Finally
            timer.Dispose()
        End Try
        Return shown
    End Function

    ''' <summary>The alerts of VerifyExistingFoodPackage as "number parameters|…".</summary>
    Private Shared Function Check(ByVal rx As cParticipantRX, ByVal participant As cParticipant, Optional ByVal asOf As Date? = Nothing, Optional ByVal fallback As Boolean = True) As String()
        Dim alerts As New ClientList(Of Alert)
        Dim passed As Boolean = rx.VerifyExistingFoodPackage(participant, alerts, fallback, asOf, Nothing)
        ' A pass must coincide with an empty alert list, in both directions.
        Assert.Equal(alerts.Count = 0, passed)
        Assert.All(alerts, Sub(a)
                               Assert.Equal("Food Package Verification Results", a.Title)
                               Assert.Equal(rx.ID, a.EntityId)
                           End Sub)
        ' Each alert becomes its number, a space and its parameters joined by a bar. For example,
        ' 4834 with parameters 6 and a profile name gives 4834 6|name. An alert without parameters
        ' keeps the trailing space.
        Return alerts.Select(Function(a) a.Number & " " & String.Join("|", a.Parameters)).ToArray()
    End Function

    ''' <summary>Keeps Maria's issuance alone (ISSU) in the family.</summary>
    Private Shared Function OnlyIssuance(ByVal family As cBenefitFamily) As cParticipantEBTIssuance
        ' Clears every other participant's issuances. Single throws unless the first participant
        ' holds exactly one.
        For Each participant As cParticipant In family.AllParticipants.Skip(1)
            participant.cParticipantEBTIssuanceList.Clear()
        Next
        Return family.AllParticipants(0).cParticipantEBTIssuanceList.Single()
    End Function

#End Region

#Region " Data "

    Private Shared Function Iso(ByVal day As Date) As String
        ' Writes a day as midnight with a zero UTC offset, in the form yyyy-MM-ddT00:00:00+00:00.
        Return day.ToString("yyyy-MM-dd") & "T00:00:00+00:00"
    End Function

    Private Shared Function Load(ByVal folder As String, ByVal file As String) As JToken
        ' DateParseHandling.None keeps date strings as text, so writing the token back does not
        ' reformat dates the change did not touch.
        Using reader As New JsonTextReader(New StringReader(IO.File.ReadAllText(Path.Combine(folder, file)))) With {.DateParseHandling = DateParseHandling.None}
            Return JToken.ReadFrom(reader)
        End Using
    End Function

    ''' <summary>
    ''' Runs in the harness's setup hook, so Family.json is changed before the shell reads it.
    ''' </summary>
    Private Shared Sub EditFamily(ByVal folder As String, ByVal change As Action(Of JObject))
        Dim family As JObject = CType(Load(folder, "Family.json"), JObject)
        change(family)
        File.WriteAllText(Path.Combine(folder, "Family.json"), family.ToString())
    End Sub

    Private Shared Function Package(ByVal family As JObject, ByVal participant As Integer, ByVal rx As Integer) As JToken
        ' participant and rx are zero-based indexes into AllParticipants and that participant's
        ' cParticipantRXList.
        Return family("AllParticipants")(participant)("cParticipantRXList")(rx)
    End Function

    Private Shared Function Rows(ByVal family As JObject, ByVal participant As Integer, ByVal rx As Integer) As JArray
        ' The package's main food table is stored as an object whose Rows array holds one entry
        ' per grid row.
        Return CType(Package(family, participant, rx)("RxFoodPackage")("Rows"), JArray)
    End Function

    ''' <summary>The package begins today, not verified yet.</summary>
    Private Shared Sub BeginToday(ByVal family As JObject, ByVal participant As Integer, ByVal rx As Integer)
        Package(family, participant, rx)("EffectiveBegDt") = Iso(Date.Today)
        ' Resetting VerifiedIn means a later true result can only come from the verify itself.
        Package(family, participant, rx)("VerifiedIn") = False
    End Sub

    ''' <summary>
    ''' Diego's current package begins today as a documented special diet of 6 cans of contract
    ''' formula (the 4-11 months infant model's amount).
    ''' </summary>
    Private Shared Sub SpecialDietFormulaForDiego(ByVal family As JObject)
        BeginToday(family, 2, 1)
        Dim rx As JToken = Package(family, 2, 1)
        ' One documentation ID links the medical documentation entry to the formula row's
        ' MedDocID.
        Dim doc As String = "75000000-0000-0000-0000-000000000001"
        rx("SpecialDietIn") = True
        rx("PPro_ID") = "40000000-0000-0000-0000-000000000006"
        rx("cMedicalDocumentationList") = JArray.Parse("[{""ID"": """ & doc & """, ""PRx_ID"": """ & rx("ID").ToString() & """, ""DocumentationIDNr"": 1, ""MedicalDocumentationIn"": true}]")
        rx("cParticipantRxProdContainerList") = New JArray()
        Dim formula As String = "{""FIs"": 2, ""Rows"": [{""CategoryID"": ""10000000-0000-0000-0000-000000000021"", ""CategoryDescription"": ""21 Infant Formula"", ""ItemID"": ""30000000-0000-0000-0000-000000000010"", " &
                                """ItemDescription"": ""Contract Formula Powder, 12.4 oz"", ""Month"": ""ALL"", ""CVV"": false, ""CanDirect"": true, ""UOM"": """", ""ContainerSizeCd"": ""CAN"", ""MedDocID"": """ & doc & """, ""Direct"": false, ""ContainerDuplicationNr"": 0, ""F1"": 3, ""F2"": 3}]}"
        ' All three food tables get the same single formula row, F1 3 plus F2 3 over two FIs.
        For Each table As String In {"RxFoodPackage", "TwoThirdRxFoodPackage", "OneThirdRxFoodPackage"}
            rx(table) = JObject.Parse(formula)
        Next
    End Sub

    ''' <summary>Maria's second package begins today in the EBT form: one monthly quantity (F1).</summary>
    Private Shared Sub EbtPackage(ByVal family As JObject)
        BeginToday(family, 0, 1)
        For Each table As String In {"RxFoodPackage", "TwoThirdRxFoodPackage", "OneThirdRxFoodPackage"}
            Package(family, 0, 1)(table)("FIs") = 1
            For Each row As JObject In Package(family, 0, 1)(table)("Rows")
                ' Sums the three FI columns into F1, counting a missing column as 0; for example,
                ' F1 3, F2 3 and no F3 become F1 6. F2 and F3 are then removed.
                row("F1") = {"F1", "F2", "F3"}.Sum(Function(fi) If(row(fi), 0).Value(Of Decimal)())
                row.Remove("F2")
                row.Remove("F3")
            Next
        Next
    End Sub

    Private Shared Sub SetParameter(ByVal folder As String, ByVal name As String, ByVal value As String)
        Dim parameters As JArray = CType(Load(folder, "SystemParameters.json"), JArray)
        ' First throws when no parameter has that Name. Only CharacterValue is changed.
        parameters.Children().First(Function(p) p("Name").ToString() = name)("CharacterValue") = value
        File.WriteAllText(Path.Combine(folder, "SystemParameters.json"), parameters.ToString())
    End Sub

    Private Shared Sub EbtMode(ByVal folder As String, ByVal delivery As String)
        SetParameter(folder, "System.FoodBenefitDeliveryMethod", "EBT")
        SetParameter(folder, "EBT.EBTDeliveryMethod", delivery)
    End Sub

    ''' <summary>The family card's lowfat milk balance (hundredths); the other items hold enough.</summary>
    Private Shared Sub Balances(ByVal folder As String, ByVal milk As Integer)
        ' Replaces the whole balances file with one card. Only the 01002 entry takes the given
        ' value; the other entries are fixed.
        File.WriteAllText(Path.Combine(folder, "CardBalances.json"), "{""6001000000000001"": {""19001"": 200, ""01002"": " & milk & ", ""02001"": 300, ""03001"": 300, ""05001"": 200, ""06001"": 200}}")
    End Sub

    Private Shared Sub StaffSignedIn(ByVal folder As String, ByVal staffID As String)
        Dim staff As JObject = CType(Load(folder, "Staff.json"), JObject)
        ' Sets which staff ID counts as signed in when the shell starts.
        staff("SignedInStaffID") = staffID
        File.WriteAllText(Path.Combine(folder, "Staff.json"), staff.ToString())
    End Sub

#End Region

End Class
