Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.CodeController.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.UserController.Interface.Services

Namespace TALMEBEX.ClinicServicesDataModule

    ''' <summary>
    ''' The clinic data module over the family data file (Family.json in the data folder): the
    ''' benefit family is read at construction and on RefreshFamily, and written back by
    ''' SaveBenefitFamily. Food package tables are kept with the FoodPackageDataSet converter.
    ''' </summary>
    Public Class ClinicServicesDataModuleService
        Implements IClinicServicesDataModuleService

#Region " Constants "

        Private Const FamilyFile As String = "Family.json"
        ''' <summary>Code table of the breastfeeding levels.</summary>
        Private Const BFLevelCodeTable As Integer = 34
        ''' <summary>The staff ID of packages the system creates.</summary>
        Private Shared ReadOnly SystemStaffID As New Guid("00000000-0000-0000-0000-000000000001")

#End Region

#Region " Member Variables "

        ''' <summary>Read and write alike: only properties with a public setter are kept.</summary>
        Private Shared ReadOnly _settings As New JsonSerializerSettings With {
            .Converters = {New FoodPackageDataSet()},
            .ContractResolver = New StoredPropertiesResolver(),
            .DateParseHandling = DateParseHandling.DateTimeOffset,
            .NullValueHandling = NullValueHandling.Ignore,
            .Formatting = Formatting.Indented}

        Private ReadOnly _familyPath As String
        Private ReadOnly _foodRuleService As IFoodRuleService
        Private ReadOnly _codeService As ICodeService
        Private ReadOnly _systemParameterService As ISystemParameterService
        Private ReadOnly _loginService As ILoginService
        Private ReadOnly _userService As IUserService
        ''' <summary>The packages NewSystemPackage made; they keep the System staff member as creator.</summary>
        Private ReadOnly _systemPackages As New HashSet(Of cParticipantRX)
        Private _benefitFamily As cBenefitFamily
        Private _currentParticipant As cParticipant
        Private _currentParticipantRx As cParticipantRX
        Private _showingOverAgeAndDeceased As Boolean

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Reads dataFolder\Family.json. The food rules are attached to every package; the code
        ''' service gives the breastfeeding level texts (table 34); the system parameters give the
        ''' issuance cycle and whether formula FIs may be mixed; the signed-in staff member and the
        ''' staff names are recorded on the packages that are saved.
        ''' </summary>
        Public Sub New(ByVal dataFolder As String, ByVal foodRuleService As IFoodRuleService, ByVal codeService As ICodeService, ByVal systemParameterService As ISystemParameterService, ByVal loginService As ILoginService, ByVal userService As IUserService)
            _familyPath = Path.Combine(dataFolder, FamilyFile)
            _foodRuleService = foodRuleService
            _codeService = codeService
            _systemParameterService = systemParameterService
            _loginService = loginService
            _userService = userService
            RefreshFamily()
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property BenefitFamily As cBenefitFamily Implements IClinicServicesDataModuleService.BenefitFamily
            Get
                Return _benefitFamily
            End Get
        End Property

        Public Property CurrentParticipant As cParticipant Implements IClinicServicesDataModuleService.CurrentParticipant
            Get
                Return _currentParticipant
            End Get
            Set(ByVal value As cParticipant)
                _currentParticipant = value
            End Set
        End Property

        Public Property CurrentParticipantRx As cParticipantRX Implements IClinicServicesDataModuleService.CurrentParticipantRx
            Get
                Return _currentParticipantRx
            End Get
            Set(ByVal value As cParticipantRX)
                _currentParticipantRx = value
                If value IsNot Nothing Then
                    _currentParticipant = If(_benefitFamily.AllParticipants.FirstOrDefault(Function(p) p.ID = value.Part_ID), _currentParticipant)
                End If
            End Set
        End Property

        ''' <summary>The income family of the current participant, Nothing when it has none.</summary>
        Public ReadOnly Property CurrentIncomeFamily As cIncomeFamily Implements IClinicServicesDataModuleService.CurrentIncomeFamily
            Get
                Dim membership As cParticipantIncFamily = _currentParticipant?.CurrentParticipantIncFamily
                Return If(membership Is Nothing, Nothing, _benefitFamily.GetIncomeFamily(membership.IncF_ID))
            End Get
        End Property

        Public ReadOnly Property FIFoodItems As ClientList(Of cFIFoodItem) Implements IClinicServicesDataModuleService.FIFoodItems
            Get
                Return New ClientList(Of cFIFoodItem)(_benefitFamily.AllParticipants.SelectMany(Function(p) p.cParticipantEBTIssuanceList).SelectMany(Function(i) i.cFIFoodItemList))
            End Get
        End Property

        ''' <summary>
        ''' Switches the family's current participants; a current participant no longer among them
        ''' gives way to the first one.
        ''' </summary>
        Public Property ShowingOverAgeAndDeceased As Boolean Implements IClinicServicesDataModuleService.ShowingOverAgeAndDeceased
            Get
                Return _showingOverAgeAndDeceased
            End Get
            Set(ByVal value As Boolean)
                _showingOverAgeAndDeceased = value
                _benefitFamily.ShowingOverAgeAndDeceased = value
                Dim current As ClientList(Of cParticipant) = _benefitFamily.CurrentParticipants
                If Not current.Contains(_currentParticipant) Then _currentParticipant = current.FirstOrDefault()
            End Set
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Sets each participant's current breastfeeding text and each package's level text.
        ''' </summary>
        Public Sub AssignBFLevelDescription() Implements IClinicServicesDataModuleService.AssignBFLevelDescription
            For Each participant As cParticipant In _benefitFamily.AllParticipants
                participant.BreastfeedingDescription = BFLevelText(participant.GetBFLevel(Date.Today, Date.Today, Date.Today))
                For Each rx As cParticipantRX In participant.cParticipantRXList
                    TryAssignBFLevelDescription(participant, rx)
                Next
            Next
        End Sub

        ''' <summary>
        ''' The package shows the breastfeeding level of its first issuance period; children have
        ''' none. Nothing is done without a participant or a package.
        ''' </summary>
        Public Sub TryAssignBFLevelDescription(ByVal participant As cParticipant, ByVal rx As cParticipantRX) Implements IClinicServicesDataModuleService.TryAssignBFLevelDescription
            If participant Is Nothing OrElse rx Is Nothing Then Return
            Dim periodStart, periodEnd As Date
            DetermineIssuanceDates(rx.EffectiveBegDt.DateTime, periodStart, periodEnd)
            Dim type As cParticipantType = If(participant.GetLatestParticipantType(periodEnd), participant.CurrentParticipantType)
            Dim isChild As Boolean = type IsNot Nothing AndAlso type.ParticipantTypeCD.Trim = "C"
            rx.BFLevelDescription = If(isChild, String.Empty, BFLevelText(participant.GetBFLevel(periodEnd, periodStart, periodEnd)))
        End Sub

        ''' <summary>
        ''' The issuance period holding referenceDate: the calendar month in the calendar cycle
        ''' (FI.FoodIssuanceCycle CALENDAR), else the month from the family's floating day (the
        ''' month's last day when shorter). Example: floating day 15 and 10 March give 15 February to
        ''' 14 March.
        ''' </summary>
        Public Sub DetermineIssuanceDates(ByVal referenceDate As Date, ByRef periodStart As Date, ByRef periodEnd As Date) Implements IClinicServicesDataModuleService.DetermineIssuanceDates
            Dim isCalendar As Boolean = UCase(_systemParameterService.GetSystemParameter("FI.FoodIssuanceCycle").CharacterValue) = "CALENDAR"
            Dim dayNr As Integer = If(isCalendar, 1, Math.Max(1, _benefitFamily.FamilyFloatingDayToUse()))
            Dim startIn As Func(Of Date, Date) = Function(d) New Date(d.Year, d.Month, Math.Min(dayNr, Date.DaysInMonth(d.Year, d.Month)))
            periodStart = startIn(referenceDate)
            If periodStart > referenceDate.Date Then periodStart = startIn(referenceDate.AddMonths(-1))
            periodEnd = startIn(periodStart.AddMonths(1)).AddDays(-1)
        End Sub

        ''' <summary>
        ''' Creates the packages the participants (not over age or deceased) are due because their
        ''' profile changed. The new package would begin today or, with addExtraMonth (this period is
        ''' already issued), on the next period's first day. A participant whose latest package
        ''' began before that and still runs, and whose profile for the new package's period differs
        ''' from that package's, gets a system-made package of the new profile's default model, and
        ''' the latest package ends the day before; a locked latest package (LockUseofPkgIn) is left
        ''' as it is. Result: participant name -> new package date -> True when created, False when
        ''' locked.
        ''' </summary>
        Public Function CreateParticipantRxs(ByVal addExtraMonth As Boolean) As Dictionary(Of String, Dictionary(Of Date, Boolean)) Implements IClinicServicesDataModuleService.CreateParticipantRxs
            Dim results As New Dictionary(Of String, Dictionary(Of Date, Boolean))
            Dim periodStart, periodEnd As Date
            DetermineIssuanceDates(Date.Today, periodStart, periodEnd)
            Dim begin As Date = If(addExtraMonth, periodEnd.AddDays(1), Date.Today)
            For Each participant As cParticipant In _benefitFamily.AllParticipants.Where(Function(p) Not (p.IsOverAge OrElse p.IsDeceased))
                Dim latest As cParticipantRX = participant.cParticipantRXList.Where(Function(r) Not r.DuplicateIn).OrderBy(Function(r) r.EffectiveBegDt).LastOrDefault()
                If latest Is Nothing OrElse latest.EffectiveBegDt.Date >= begin OrElse (latest.EffectiveEndDt.HasValue AndAlso latest.EffectiveEndDt.Value.Date < begin) Then Continue For
                Dim profile As cPProfileReadOnly = ProfileFor(participant, begin, latest.SpecialDietIn)
                If profile Is Nothing OrElse latest.PPro_ID.Equals(profile.ID) Then Continue For
                If Not latest.LockUseofPkgIn Then
                    participant.cParticipantRXList.Add(NewSystemPackage(participant, profile, begin))
                    latest.EffectiveEndDt = New DateTimeOffset(begin.AddDays(-1))
                End If
                results(participant.FullNameFirstNameFirst) = New Dictionary(Of Date, Boolean) From {{begin, Not latest.LockUseofPkgIn}}
            Next
            Return results
        End Function

        ''' <summary>
        ''' Gives newRx copies of oldRx's food containers and of the documents they reference (new
        ''' IDs, on newRx), and points newRx's food rows at the copied documents. doBeforeSave: the
        ''' copy is made before newRx is first saved, so every copy is a new record.
        ''' </summary>
        Public Sub CopyRXProdContainerMedDoc(ByVal newRx As cParticipantRX, ByVal oldRx As cParticipantRX, ByVal doBeforeSave As Boolean) Implements IClinicServicesDataModuleService.CopyRXProdContainerMedDoc
            Dim docIDs As New Dictionary(Of Guid, Guid)
            For Each container As cParticipantRXProdContainer In oldRx.cParticipantRxProdContainerList
                Dim copy As cParticipantRXProdContainer = container.Copy(newRx.ID)
                If copy.MedDoc_ID.HasValue AndAlso copy.MedDoc_ID.Value <> Guid.Empty Then
                    Dim oldDocID As Guid = copy.MedDoc_ID.Value
                    If Not docIDs.ContainsKey(oldDocID) Then
                        Dim doc As cMedicalDocumentation = oldRx.cMedicalDocumentationList.FirstOrDefault(Function(d) d.ID = oldDocID)
                        If doc IsNot Nothing Then
                            Dim newDoc As cMedicalDocumentation = doc.Copy(newRx.ID)
                            newRx.cMedicalDocumentationList.Add(newDoc)
                            docIDs(oldDocID) = newDoc.ID
                        End If
                    End If
                    If docIDs.ContainsKey(oldDocID) Then copy.MedDoc_ID = docIDs(oldDocID)
                End If
                newRx.cParticipantRxProdContainerList.Add(copy)
            Next
            For Each ds As DataSet In {newRx.RxFoodPackage, newRx.TwoThirdRxFoodPackage, newRx.OneThirdRxFoodPackage}
                If ds Is Nothing Then Continue For
                For Each row As DataRow In ds.Tables(0).Rows
                    If row.RowState <> DataRowState.Deleted AndAlso Not row.IsNull("MedDocID") AndAlso docIDs.ContainsKey(CType(row("MedDocID"), Guid)) Then
                        row("MedDocID") = docIDs(CType(row("MedDocID"), Guid))
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' When prorateOnly or when rx's columns changed (isRxSchemaChanged; CheckProratedPackages sets
        ''' it for a missing or broken prorated table), prorates the full package rxDataset into new
        ''' 2/3 and 1/3 tables of rx; otherwise the stored prorated tables, edited in their views, are
        ''' kept. The new tables are copies of rxDataset (the same rows in the same order, deleted ones
        ''' included, Total by its expression) whose FI
        ''' quantities come from FoodBenefitsProration; as in the presenter, formula and medical-food
        ''' rows are prorated without mixing (mixCheck False) when the package has more than one row
        ''' and Food.FormulaMixedFIs is not yes. Unless prorateOnly, the full table is then parsed
        ''' into rx's stored form: one container per live food row, keyed by ItemID and
        ''' ContainerDuplicationNr (the row's index when empty), with its Month, Direct and MedDocID;
        ''' containers without a row are dropped (saved ones to the deleted list); rx takes
        ''' modelName as Name when it is not empty and is marked DataSetChanged.
        ''' </summary>
        Public Sub ProrateAndParseRxDataset(ByVal rx As cParticipantRX, ByVal rxDataset As DataSet, ByVal modelName As String, ByVal prorateOnly As Boolean) Implements IClinicServicesDataModuleService.ProrateAndParseRxDataset
            Dim mixedParam = _systemParameterService.GetSystemParameter("Food.FormulaMixedFIs")
            Dim noMixIDs As New List(Of Guid)
            If mixedParam Is Nothing OrElse If(mixedParam.CharacterValue, String.Empty).Trim.ToLower <> "yes" Then
                noMixIDs = _foodRuleService.GetFoodCategories(False, False).Where(Function(c) c.FormulaIn OrElse c.MedicalFoodIn.GetValueOrDefault()).Select(Function(c) c.ID).ToList()
            End If
            If prorateOnly OrElse rx.isRxSchemaChanged Then
                rx.TwoThirdRxFoodPackage = ProratedPackage(rxDataset, 2, noMixIDs)
                rx.OneThirdRxFoodPackage = ProratedPackage(rxDataset, 1, noMixIDs)
            End If
            If prorateOnly Then Return

            If Not String.IsNullOrEmpty(modelName) Then rx.Name = modelName
            Dim kept As New List(Of cParticipantRXProdContainer)
            Dim rows As DataRowCollection = rxDataset.Tables(0).Rows
            For i As Integer = 0 To rows.Count - 1
                Dim row As DataRow = rows(i)
                If row.RowState = DataRowState.Deleted OrElse row.IsNull("ItemID") OrElse CType(row("ItemID"), Guid) = Guid.Empty Then Continue For
                Dim itemID As Guid = CType(row("ItemID"), Guid)
                Dim dupNr As Long = If(row.IsNull("ContainerDuplicationNr"), i, CLng(row("ContainerDuplicationNr")))
                Dim container As cParticipantRXProdContainer = rx.cParticipantRxProdContainerList.FirstOrDefault(Function(c) c.PCon_ID = itemID AndAlso c.ContainerDuplicationNr.GetValueOrDefault() = dupNr AndAlso Not kept.Contains(c))
                If container Is Nothing Then container = New cParticipantRXProdContainer(rx.ID, itemID) With {.ContainerDuplicationNr = dupNr}
                container.OddEvenCd = If(row.IsNull("Month"), String.Empty, CStr(row("Month")))
                container.DirectShipIn = Not row.IsNull("Direct") AndAlso CBool(row("Direct"))
                container.MedDoc_ID = If(row.IsNull("MedDocID") OrElse CType(row("MedDocID"), Guid) = Guid.Empty, CType(Nothing, Guid?), CType(row("MedDocID"), Guid))
                kept.Add(container)
            Next
            rx.cParticipantRxProdContainerDeletedList.AddRange(rx.cParticipantRxProdContainerList.Where(Function(c) Not c.isNew AndAlso Not kept.Contains(c)))
            rx.cParticipantRxProdContainerList.Clear()
            rx.cParticipantRxProdContainerList.AddRange(kept)
            rx.DataSetChanged = True
        End Sub

        ''' <summary>
        ''' The current participant's demographics for the HIE request:
        ''' &lt;ParticipantDemographics&gt; with FamilyID, ParticipantID, FirstName, LastName and
        ''' BirthDate (yyyy-MM-dd). "" without a current participant.
        ''' </summary>
        Public Function PrepareParticipantDemograhicsForHIE() As String Implements IClinicServicesDataModuleService.PrepareParticipantDemograhicsForHIE
            Dim participant As cParticipant = _currentParticipant
            If participant Is Nothing Then Return String.Empty
            Return New XElement("ParticipantDemographics",
                                New XElement("FamilyID", _benefitFamily.FFFamilyID),
                                New XElement("ParticipantID", participant.ID),
                                New XElement("FirstName", participant.FirstName),
                                New XElement("LastName", participant.LastName),
                                New XElement("BirthDate", If(participant.BirthDtDate.HasValue, participant.BirthDtDate.Value.ToString("yyyy-MM-dd"), String.Empty))).ToString()
        End Function

        ''' <summary>
        ''' Writes the whole family to the data file; the packages then count as saved (no longer
        ''' new or changed, deleted rows and records dropped). A new package gets its creator (the
        ''' signed-in staff member unless the system made it), and a new or changed one the
        ''' signed-in staff member as its last updater.
        ''' </summary>
        Public Function SaveBenefitFamily() As Boolean Implements IClinicServicesDataModuleService.SaveBenefitFamily
            Dim staffID As Guid = _loginService.GetStfpID()
            For Each rx As cParticipantRX In _benefitFamily.AllParticipants.SelectMany(Function(p) p.cParticipantRXList).Where(Function(r) r.isChanged)
                If rx.isNew Then
                    If Not _systemPackages.Contains(rx) Then rx.InsertStfpID = staffID
                    rx.CreatedUserName = _userService.GetStaffPerson(rx.InsertStfpID)?.Name
                End If
                rx.UpdatedUserName = _userService.GetStaffPerson(staffID)?.Name
            Next
            File.WriteAllText(_familyPath, JsonConvert.SerializeObject(_benefitFamily, _settings))
            For Each participant As cParticipant In _benefitFamily.AllParticipants
                participant.cParticipantRXDeletedList.Clear()
                For Each rx As cParticipantRX In participant.cParticipantRXList
                    rx.MarkSaved()
                    For Each ds As DataSet In {rx.RxFoodPackage, rx.TwoThirdRxFoodPackage, rx.OneThirdRxFoodPackage}
                        ds?.AcceptChanges()
                    Next
                Next
            Next
            Return True
        End Function

        ''' <summary>
        ''' Reads the family from the data file, keeping the current participant when still shown;
        ''' each participant's packages are kept in effective-date order.
        ''' </summary>
        Public Sub RefreshFamily() Implements IClinicServicesDataModuleService.RefreshFamily
            Dim currentID As Guid? = _currentParticipant?.ID
            _benefitFamily = JsonConvert.DeserializeObject(Of cBenefitFamily)(File.ReadAllText(_familyPath), _settings)
            _benefitFamily.ShowingOverAgeAndDeceased = _showingOverAgeAndDeceased
            For Each participant As cParticipant In _benefitFamily.AllParticipants
                participant.cParticipantRXList.SortList("EffectiveBegDt", ListSortDirection.Ascending)
                For Each rx As cParticipantRX In participant.cParticipantRXList
                    rx.FoodRuleService = _foodRuleService
                    rx.PartEBTIssuance = participant.cParticipantEBTIssuanceList.LastOrDefault(Function(i) i.PRx_ID = rx.ID)
                Next
            Next
            Dim current As ClientList(Of cParticipant) = _benefitFamily.CurrentParticipants
            _currentParticipant = If(current.FirstOrDefault(Function(p) currentID.HasValue AndAlso p.ID = currentID.Value), current.FirstOrDefault())
            _currentParticipantRx = Nothing
            AssignBFLevelDescription()
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' A copy of the full package with each live row's FI quantities prorated to level (2 or
        ''' 1 of 3); an FI prorated to nothing is left empty. Rows in a noMixIDs category are
        ''' prorated without mixing when the package has more than one row.
        ''' </summary>
        Private Function ProratedPackage(ByVal full As DataSet, ByVal level As Byte, ByVal noMixIDs As List(Of Guid)) As DataSet
            Dim result As DataSet = full.Copy()
            Dim table As DataTable = result.Tables(0)
            FoodPackageDataSet.SetTotalExpression(table)
            Dim firstFI As Integer = FoodPackageDataSet.FixedColumns.Length
            For Each row As DataRow In table.Rows
                If row.RowState = DataRowState.Deleted Then Continue For
                Dim proration As New Global.TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom.FoodBenefitsProration(level, _foodRuleService)
                Dim index As Integer = proration.PopulateProrationFoodItem(If(row.IsNull("ItemID"), Guid.Empty, CType(row("ItemID"), Guid)), CDec(row("Total")),
                                                                           Not row.IsNull("CVV") AndAlso CBool(row("CVV")), Not row.IsNull("Direct") AndAlso CBool(row("Direct")))
                For col As Integer = firstFI To table.Columns.Count - 1
                    proration.FoodItems(index).PopulateProrationFoodItemFI(col - firstFI + 1, If(row.IsNull(col), 0D, CDec(row(col))))
                Next
                Dim noMix As Boolean = table.Rows.Count > 1 AndAlso Not row.IsNull("CategoryID") AndAlso noMixIDs.Contains(CType(row("CategoryID"), Guid))
                proration.ProrateSingleRow(Not noMix)
                For col As Integer = firstFI To table.Columns.Count - 1
                    Dim qty As Decimal = proration.FoodItems(index).FisForItem(col - firstFI)._qtyOut
                    row(col) = If(qty > 0, CObj(qty), DBNull.Value)
                Next
            Next
            Return result
        End Function

        ''' <summary>The text of a breastfeeding level; the code itself when table 34 lacks it.</summary>
        Private Function BFLevelText(ByVal levelCd As String) As String
            If String.IsNullOrEmpty(levelCd) Then Return String.Empty
            Return If(_codeService.GetCodeDescription(BFLevelCodeTable, levelCd), levelCd)
        End Function

        ''' <summary>
        ''' The profile of a package beginning on begin, as the screen determines it: the type in
        ''' effect at the end of begin's period; for infants and children the age in months at the
        ''' period's start (an infant of 12 months or more counts as a child); the breastfeeding
        ''' level (not for children) and multiples (women only).
        ''' </summary>
        Private Function ProfileFor(ByVal participant As cParticipant, ByVal begin As Date, ByVal specialDiet As Boolean) As cPProfileReadOnly
            Dim periodStart, periodEnd As Date
            DetermineIssuanceDates(begin, periodStart, periodEnd)
            Dim type As cParticipantType = If(participant.GetLatestParticipantType(periodEnd), participant.CurrentParticipantType)
            If type Is Nothing Then Return Nothing
            Dim typeCd As String = type.ParticipantTypeCD.Trim
            Dim age As Byte? = Nothing
            If (typeCd = "I" OrElse typeCd = "C") AndAlso participant.BirthDtDate.HasValue Then
                Dim months As Integer = Math.Max(0, participant.CalculateAgeInMonths(participant.BirthDtDate.Value, periodStart))
                If months <= Byte.MaxValue Then age = CByte(months)
                If typeCd = "I" AndAlso months >= 12 Then typeCd = "C"
            End If
            Dim bfLevel As String = If(typeCd = "C", String.Empty, participant.GetBFLevel(If(type.RecordedDt.Date > periodStart, type.RecordedDt.Date, periodStart), periodStart, periodEnd))
            Return _foodRuleService.GetParticipantProfile(typeCd, bfLevel, specialDiet, (typeCd = "B" OrElse typeCd = "P") AndAlso participant.Multiples(), age)
        End Function

        ''' <summary>
        ''' A new package made by the system from begin, holding the profile's default model (its
        ''' three tables copied, a food container per row) or, without one, empty.
        ''' </summary>
        Private Function NewSystemPackage(ByVal participant As cParticipant, ByVal profile As cPProfileReadOnly, ByVal begin As Date) As cParticipantRX
            Dim rx As New cParticipantRX(participant.ID) With {.FoodRuleService = _foodRuleService, .PPro_ID = profile.ID, .EffectiveBegDt = New DateTimeOffset(begin),
                                                               .InsertStfpID = SystemStaffID, .SRx_ID = Guid.NewGuid, .SRX2_ID = Guid.NewGuid, .SRx1_ID = Guid.NewGuid}
            rx.EffectiveBegDtAsSaved = rx.EffectiveBegDt
            _systemPackages.Add(rx)
            Dim model As cModelForProfile = _foodRuleService.GetModelRxsForProfile(profile.ID, begin, False).FirstOrDefault(Function(m) m.DefaultModelIn)
            If model Is Nothing Then
                rx.CreateRXFoodPackageDataSets(Nothing)
            Else
                rx.Name = model.Name
                rx.RxFoodPackage = model.FullRxDataset.Copy()
                rx.TwoThirdRxFoodPackage = model.TwoThirdRxDataset.Copy()
                rx.OneThirdRxFoodPackage = model.OneThirdRxDataset.Copy()
                For Each row As DataRow In rx.RxFoodPackage.Tables(0).Rows
                    rx.cParticipantRxProdContainerList.Add(New cParticipantRXProdContainer(rx.ID, CType(row("ItemID"), Guid)) With {.OddEvenCd = CStr(row("Month")), .ContainerDuplicationNr = CLng(row("ContainerDuplicationNr"))})
                Next
            End If
            TryAssignBFLevelDescription(participant, rx)
            Return rx
        End Function

#End Region

#Region " Nested Types "

        ''' <summary>
        ''' Leaves out read-only (computed or working) properties, so the file holds only the
        ''' stored fields.
        ''' </summary>
        Private Class StoredPropertiesResolver
            Inherits DefaultContractResolver

            Protected Overrides Function CreateProperty(ByVal member As MemberInfo, ByVal memberSerialization As MemberSerialization) As JsonProperty
                Dim prop As JsonProperty = MyBase.CreateProperty(member, memberSerialization)
                If Not prop.Writable Then prop.ShouldSerialize = Function(o) False
                Return prop
            End Function
        End Class

#End Region

    End Class

End Namespace
