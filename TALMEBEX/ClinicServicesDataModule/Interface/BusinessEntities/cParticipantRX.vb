Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports Newtonsoft.Json
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' A food package (prescription) of a participant: the full, 2/3 and 1/3 food tables
    ''' (FoodPackageDataSet), its food containers and its documentation, effective from
    ''' EffectiveBegDt to EffectiveEndDt (open when Nothing).
    ''' </summary>
    Public Class cParticipantRX
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Raised by SetValue with the property's name, only for the properties backed by the
        ''' private fields below; setting the auto-implemented properties, such as ID, the DataSets
        ''' and the lists, raises nothing.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region " Member Variables "

        Private _name As String = String.Empty
        Private _comment As String = String.Empty
        Private _selfReportingDetail As String = String.Empty
        Private _selfReportingIn As Boolean
        Private _specialDietIn As Boolean
        Private _lockUseofPkgIn As Boolean
        Private _verifiedIn As Boolean
        ''' <summary>
        ''' Stays DateTimeOffset.MinValue until a value is set; the participant constructor sets no
        ''' begin date.
        ''' </summary>
        Private _effectiveBegDt As DateTimeOffset
        Private _effectiveEndDt As DateTimeOffset?
        Private _pproID As Guid?
        ''' <summary>
        ''' True from the participant constructor or from CloneMe until MarkSaved; the parameterless
        ''' constructor leaves it False.
        ''' </summary>
        Private _isNew As Boolean
        ''' <summary>
        ''' Set by SetValue when a field-backed property takes a different value (unless marksChange
        ''' is False), and cleared only by MarkSaved; edits of the food tables are kept apart in
        ''' DataSetChanged and isRxSchemaChanged.
        ''' </summary>
        Private _isChanged As Boolean
        Private _bfLevelDescription As String = String.Empty
        Private _partEBTIssuance As cParticipantEBTIssuance

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Leaves ID empty and the package not new and not changed; a package read from JSON is
        ''' then reset by OnDeserialized.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>A new, editable and empty package of the participant.</summary>
        Public Sub New(ByVal participantID As Guid)
            ' Each package gets a fresh ID; these assignments bypass SetValue, so no
            ' PropertyChanged is raised and only _isNew marks the package as unsaved.
            ID = Guid.NewGuid
            Part_ID = participantID
            EditableIn = True
            ' InsertDt is kept in UTC, unlike the DateTimeOffset effective dates.
            InsertDt = Date.UtcNow
            _isNew = True
        End Sub

#End Region

#Region " Stored Properties "

        Public Property ID As Guid
        Public Property Part_ID As Guid
        Public Property SRx_ID As Guid
        Public Property SRX2_ID As Guid
        Public Property SRx1_ID As Guid
        Public Property EditableIn As Boolean
        Public Property DuplicateIn As Boolean
        Public Property InsertDt As Date
        Public Property InsertStfpID As Guid
        Public Property CreatedUserName As String
        Public Property UpdatedUserName As String
        Public Property TailoredDt As Date?
        Public Property TailoredStfpID As Guid
        ''' <summary>
        ''' The full food table; its first table has one row per category and container, with a
        ''' Total column and FI columns F1, F2, and so on. Replacing it does not count as a change;
        ''' only DataSetChanged or isRxSchemaChanged bring food-table edits into isChanged.
        ''' </summary>
        Public Property RxFoodPackage As DataSet
        Public Property TwoThirdRxFoodPackage As DataSet
        Public Property OneThirdRxFoodPackage As DataSet
        ''' <summary>
        ''' Replacing these lists, as CloneMe does, raises no event and leaves isChanged as it was.
        ''' </summary>
        Public Property cParticipantRxProdContainerList As New ClientList(Of cParticipantRXProdContainer)
        Public Property cMedicalDocumentationList As New ClientList(Of cMedicalDocumentation)

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                ' Through SetValue: an equal value is ignored; a different one marks the package
                ' changed and raises PropertyChanged("Name"). The properties below follow the same
                ' pattern.
                SetValue(_name, value)
            End Set
        End Property

        Public Property PPro_ID As Guid?
            Get
                Return _pproID
            End Get
            Set(ByVal value As Guid?)
                SetValue(_pproID, value)
            End Set
        End Property

        Public Property EffectiveBegDt As DateTimeOffset
            Get
                Return _effectiveBegDt
            End Get
            Set(ByVal value As DateTimeOffset)
                ' The begin date is also the default check date of VerifyExistingFoodPackage and
                ' the rebate date of HasContractFormula; ShortDate writes through this setter, so
                ' its edits are tracked too.
                SetValue(_effectiveBegDt, value)
            End Set
        End Property

        Public Property EffectiveEndDt As DateTimeOffset?
            Get
                Return _effectiveEndDt
            End Get
            Set(ByVal value As DateTimeOffset?)
                ' Nothing means the package has no end; EndDate and EffectiveEndDtToUse then show
                ' none.
                SetValue(_effectiveEndDt, value)
            End Set
        End Property

        Public Property VerifiedIn As Boolean
            Get
                Return _verifiedIn
            End Get
            Set(ByVal value As Boolean)
                SetValue(_verifiedIn, value)
            End Set
        End Property

        Public Property Comment As String
            Get
                Return _comment
            End Get
            Set(ByVal value As String)
                SetValue(_comment, value)
            End Set
        End Property

        Public Property SelfReportingIn As Boolean
            Get
                Return _selfReportingIn
            End Get
            Set(ByVal value As Boolean)
                SetValue(_selfReportingIn, value)
            End Set
        End Property

        Public Property SelfReportingDetail As String
            Get
                Return _selfReportingDetail
            End Get
            Set(ByVal value As String)
                SetValue(_selfReportingDetail, value)
            End Set
        End Property

        Public Property SpecialDietIn As Boolean
            Get
                Return _specialDietIn
            End Get
            Set(ByVal value As Boolean)
                SetValue(_specialDietIn, value)
            End Set
        End Property

        Public Property LockUseofPkgIn As Boolean
            Get
                Return _lockUseofPkgIn
            End Get
            Set(ByVal value As Boolean)
                SetValue(_lockUseofPkgIn, value)
            End Set
        End Property

#End Region

#Region " Working Properties "

        ''' <summary>
        ''' Entries removed from the lists; as the properties are read-only, CloneMe writes the
        ''' copy's lists through the backing fields, and MarkSaved empties them.
        ''' </summary>
        Public ReadOnly Property cParticipantRxProdContainerDeletedList As New ClientList(Of cParticipantRXProdContainer)
        Public ReadOnly Property cMedicalDocumentationDeletedList As New ClientList(Of cMedicalDocumentation)
        ''' <summary>
        ''' Not serialized, so it is Nothing after reading from JSON until assigned; HasFormula and
        ''' HasContractFormula are then False, CreateRXFoodPackageDataSets finds no categories or
        ''' containers, and VerifyExistingFoodPackage reports 4800.
        ''' </summary>
        <JsonIgnore> Public Property FoodRuleService As IFoodRuleService
        <JsonIgnore> Public Property FIFoodItem As New ClientList(Of cFIFoodItem)
        <JsonIgnore> Public Property DataSetChanged As Boolean
        <JsonIgnore> Public Property isRxSchemaChanged As Boolean
        <JsonIgnore> Public Property AutoEditIn As Boolean
        <JsonIgnore> Public Property FullFormulaPackage As Boolean
        <JsonIgnore> Public Property OutOfRangePackage As Boolean
        <JsonIgnore> Public Property NoFoodBenefits As Boolean
        ''' <summary>
        ''' The begin date at the last MarkSaved or deserialization, so the saved value stays known
        ''' while EffectiveBegDt is edited.
        ''' </summary>
        <JsonIgnore> Public Property EffectiveBegDtAsSaved As DateTimeOffset
        ''' <summary>Months range of the profile fallback; (-1, -1) = none.</summary>
        <JsonIgnore> Public Property AgeForProfileFallback As (Integer, Integer) = (-1, -1)

        Public ReadOnly Property isNew As Boolean
            Get
                Return _isNew
            End Get
        End Property

        ''' <summary>New, or changed since it was read or saved (fields, food tables or their layout).</summary>
        Public ReadOnly Property isChanged As Boolean
            Get
                ' _isNew stays True until MarkSaved, so a new or cloned package counts as changed
                ' even without edits.
                Return _isNew OrElse _isChanged OrElse DataSetChanged OrElse isRxSchemaChanged
            End Get
        End Property

        ''' <summary>The begin date without time (the navigator's text); setting it moves the begin date to that day.</summary>
        <JsonIgnore>
        Public Property ShortDate As Date
            Get
                ' DateTimeOffset.Date is the day in the value's own offset, which can differ from
                ' the local day that EffectiveBegDtToUse gives.
                Return EffectiveBegDt.Date
            End Get
            Set(ByVal value As Date)
                ' Only a different day replaces the value, and then at midnight with the time
                ' dropped, the offset following value's Kind. E.g. a begin date at 14:30 set to
                ' the next day becomes that day at 00:00; setting the same day keeps 14:30.
                If value.Date <> EffectiveBegDt.Date Then EffectiveBegDt = New DateTimeOffset(value.Date)
            End Set
        End Property

        Public ReadOnly Property EffectiveBegDtToUse As DateTimeOffset
            Get
                ' Converts to the machine's local offset; the stored value keeps its own offset.
                Return EffectiveBegDt.ToLocalTime()
            End Get
        End Property

        Public ReadOnly Property EffectiveEndDtToUse As DateTimeOffset?
            Get
                ' The CType makes If yield a nullable, so an open end stays Nothing instead of
                ' becoming a default date.
                Return If(EffectiveEndDt.HasValue, EffectiveEndDt.Value.ToLocalTime(), CType(Nothing, DateTimeOffset?))
            End Get
        End Property

        ''' <summary>The end date as shown; "" while the package is open.</summary>
        Public ReadOnly Property EndDate As String
            Get
                ' A local date; the "/" in the pattern takes the current culture's date separator.
                Return If(EffectiveEndDt.HasValue, EffectiveEndDt.Value.ToLocalTime().ToString("MM/dd/yyyy"), String.Empty)
            End Get
        End Property

        ''' <summary>The breastfeeding level of the package period (code table 34 text), set by the data module.</summary>
        Public Property BFLevelDescription As String
            Get
                Return _bfLevelDescription
            End Get
            Friend Set(ByVal value As String)
                ' marksChange is False: the event is still raised, but isChanged stays as it was,
                ' so assigning the description does not make the package need saving.
                SetValue(_bfLevelDescription, value, False)
            End Set
        End Property

        ''' <summary>The participant's issuance made for this package, set by the data module.</summary>
        Public Property PartEBTIssuance As cParticipantEBTIssuance
            Get
                Return _partEBTIssuance
            End Get
            Friend Set(ByVal value As cParticipantEBTIssuance)
                ' Assigned directly: no PropertyChanged and no change flag.
                _partEBTIssuance = value
            End Set
        End Property

        ''' <summary>The package's documents, with a blank entry (empty ID) first when withBlank.</summary>
        Public ReadOnly Property DocumentIDNrList(ByVal withBlank As Boolean) As ClientList(Of cMedicalDocumentation)
            Get
                ' Each read builds a new list, so inserting the blank entry never touches
                ' cMedicalDocumentationList.
                Dim docs As New ClientList(Of cMedicalDocumentation)(cMedicalDocumentationList)
                If withBlank Then docs.Insert(0, New cMedicalDocumentation With {.ID = Guid.Empty})
                Return docs
            End Get
        End Property

        ''' <summary>True when a live food row is in a formula category.</summary>
        Public ReadOnly Property HasFormula As Boolean
            Get
                ' False when RxFoodPackage or FoodRuleService is Nothing, because FormulaRows then
                ' yields no rows.
                Return FormulaRows().Any()
            End Get
        End Property

        ''' <summary>True when a formula row's container has an FI rebate (contract) on the begin date.</summary>
        Public ReadOnly Property HasContractFormula As Boolean
            Get
                If FoodRuleService Is Nothing Then Return False
                ' The day of the begin date in its own offset; rebate dates are compared by day,
                ' and both ends are inclusive.
                Dim onDate As Date = EffectiveBegDt.Date
                ' All containers, active or not, fetched once and searched for every formula row.
                Dim containers As ClientList(Of cProdContainerReadOnly) = FoodRuleService.GetContainers(False, False)
                ' row("ItemID") is boxed, so Guid.Equals(Object) matches only a boxed Guid of the
                ' same value, and a DBNull item matches nothing. A rebate without EffectiveDt
                ' never counts; one without EndDt is open. E.g. a rebate ending on the begin day
                ' still counts, and one starting the day after does not.
                Return FormulaRows().Any(Function(row) containers.Any(Function(c) c.ID.Equals(row("ItemID")) AndAlso
                    c.cFIRebateRateROList.Any(Function(r) r.EffectiveDt.HasValue AndAlso r.EffectiveDt.Value.Date <= onDate AndAlso (Not r.EndDt.HasValue OrElse r.EndDt.Value.Date >= onDate))))
            End Get
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' A copy with its own lists and containers/documents; the food DataSets are copied too.
        ''' The copy is not in the store, so it counts as new.
        ''' </summary>
        Public Function CloneMe() As cParticipantRX
            ' MemberwiseClone copies every field, including ID, Part_ID, the flags and the event's
            ' handler list; the lines below give the copy its own handlers, DataSets and list
            ' objects.
            Dim copy As cParticipantRX = CType(MemberwiseClone(), cParticipantRX)
            ' The copy counts as new whatever the original was, so its isChanged is True.
            copy._isNew = True
            ' Drops the handlers copied from the original; otherwise changes on the copy would
            ' notify the original's listeners.
            copy.PropertyChangedEvent = Nothing
            ' DataSet.Copy copies schema and rows, so edits of the copy's food tables leave the
            ' original's tables alone; a Nothing DataSet stays Nothing.
            copy.RxFoodPackage = RxFoodPackage?.Copy()
            copy.TwoThirdRxFoodPackage = TwoThirdRxFoodPackage?.Copy()
            copy.OneThirdRxFoodPackage = OneThirdRxFoodPackage?.Copy()
            ' New list objects, so adding to or removing from one package's lists leaves the other
            ' package's list objects untouched.
            copy.cParticipantRxProdContainerList = New ClientList(Of cParticipantRXProdContainer)(cParticipantRxProdContainerList)
            ' The read-only property has no setter, so the copy's list goes into the
            ' auto-property's backing field.
            copy._cParticipantRxProdContainerDeletedList = New ClientList(Of cParticipantRXProdContainer)(cParticipantRxProdContainerDeletedList)
            copy.cMedicalDocumentationList = New ClientList(Of cMedicalDocumentation)(cMedicalDocumentationList)
            copy._cMedicalDocumentationDeletedList = New ClientList(Of cMedicalDocumentation)(cMedicalDocumentationDeletedList)
            copy.FIFoodItem = New ClientList(Of cFIFoodItem)(FIFoodItem)
            Return copy
        End Function

        ''' <summary>
        ''' Rebuilds the full, 2/3 and 1/3 tables: empty (one FI) for Nothing, otherwise one row
        ''' per category and container of the items, one FI column per issuance (SFI_ID). The
        ''' prorated tables start as copies of the full one.
        ''' </summary>
        Public Sub CreateRXFoodPackageDataSets(ByVal foodItems As ClientList(Of cFIFoodItem))
            ' Distinct SFI_IDs in order of first appearance; position i becomes column F(i+1).
            ' E.g. items with SFI_IDs A, B, A give [A, B], and B's quantities go to F2. A Nothing
            ' list yields no IDs.
            Dim fis As List(Of Guid) = If(foodItems, New ClientList(Of cFIFoodItem)).Select(Function(f) f.SFI_ID).Distinct().ToList()
            ' At least one FI column is asked for, so a Nothing or empty list still gets an empty
            ' table.
            Dim full As DataSet = FoodPackageDataSet.Create(Math.Max(1, fis.Count))
            If foodItems IsNot Nothing Then
                Dim table As DataTable = full.Tables(0)
                ' Without a FoodRuleService both lookups are empty, and every row falls back to
                ' its category number and blank container fields.
                Dim categories = If(FoodRuleService?.GetFoodCategories(False, False), New ClientList(Of cFoodCategoryReadOnly))
                Dim containers = If(FoodRuleService?.GetContainers(False, False), New ClientList(Of cProdContainerReadOnly))
                ' The anonymous type's Key fields compare by value, so all items with the same
                ' category, container and category number merge into one row, whatever their FI.
                For Each item In foodItems.GroupBy(Function(f) New With {Key f.FoodCategoryID, Key f.ContainerID, Key f.CategoryNr})
                    Dim category As cFoodCategoryReadOnly = categories.FirstOrDefault(Function(c) c.ID = item.Key.FoodCategoryID)
                    Dim container As cProdContainerReadOnly = containers.FirstOrDefault(Function(c) c.ID = item.Key.ContainerID)
                    Dim row As DataRow = table.NewRow()
                    row("CategoryID") = item.Key.FoodCategoryID
                    ' E.g. a category not found, with number 5, shows as "05".
                    row("CategoryDescription") = If(category?.CategoryDisplayNumberAndName, item.Key.CategoryNr.ToString("00"))
                    row("ItemID") = item.Key.ContainerID
                    row("ItemDescription") = If(container?.FIDc, String.Empty)
                    row("Month") = "ALL"
                    ' A category or container not found gives False for CVV and CanDirect.
                    row("CVV") = category IsNot Nothing AndAlso category.CashValueVoucherIn.GetValueOrDefault()
                    row("CanDirect") = container IsNot Nothing AndAlso container.DirectShipCandidateIn
                    row("Direct") = False
                    row("UOM") = String.Empty
                    row("ContainerSizeCd") = If(container?.ContainerSizeCd, String.Empty)
                    row("MedDocID") = Guid.Empty
                    ' Counts the rows already added, so the rows are numbered 0, 1, 2 and so on in
                    ' group order.
                    row("ContainerDuplicationNr") = CLng(table.Rows.Count)
                    For Each fi In item.GroupBy(Function(f) f.SFI_ID)
                        ' Quantities of the same FI within the group are summed; FI columns of FIs
                        ' without items in the group are not set here.
                        row("F" & (fis.IndexOf(fi.Key) + 1)) = fi.Sum(Function(f) f.ItemQt)
                    Next
                    table.Rows.Add(row)
                Next
            End If
            ' The previous three tables are replaced outright, without setting DataSetChanged or
            ' isRxSchemaChanged.
            RxFoodPackage = full
            TwoThirdRxFoodPackage = full.Copy()
            OneThirdRxFoodPackage = full.Copy()
        End Sub

        ''' <summary>
        ''' Checks the package against its participant profile (PPro_ID) on startDate (the begin
        ''' date when Nothing; endDate is not needed) and adds an Alert per finding, titled "Food
        ''' Package Verification Results" with the package's ID, its message number and the
        ''' message's parameters; True when there is none. 4800: the profile is unknown (nothing
        ''' else is checked). 4834: the participant's age in months is outside the profile's ages.
        ''' 4832: a food row's item is in no model package of the profile in effect. 4833: a row's
        ''' total is above the largest total of its item in those models. Profile fallback: when
        ''' profileFallbackNeeded, the package is special diet, every row is in category 21, 31 or
        ''' 41 and AgeForProfileFallback is set, the models of the standard profile of the fallback
        ''' age (its Item2) are allowed too.
        ''' </summary>
        Public Function VerifyExistingFoodPackage(ByVal participant As cParticipant, ByVal alerts As ClientList(Of Alert), ByVal profileFallbackNeeded As Boolean, ByVal startDate As Date?, ByVal endDate As Date?) As Boolean
            ' Alerts already in the list are kept; the result compares against this count, so only
            ' the findings of this call decide it.
            Dim count As Integer = alerts.Count
            ' The date for the age check and for choosing the model packages in effect.
            Dim asOf As Date = If(startDate, EffectiveBegDt.Date)
            ' Without PPro_ID or without a FoodRuleService the profile is Nothing, and 4800 is the
            ' only finding; past this point FoodRuleService is known to be set.
            Dim profile As cPProfileReadOnly = If(PPro_ID.HasValue AndAlso FoodRuleService IsNot Nothing, FoodRuleService.GetParticipantProfile(PPro_ID.Value), Nothing)
            If profile Is Nothing Then
                AddAlert(alerts, 4800)
                Return False
            End If
            ' The age is checked only when the birth date is known and the profile has at least
            ' one age bound.
            If participant IsNot Nothing AndAlso participant.BirthDtDate.HasValue AndAlso (profile.MinAgeMoNr.HasValue OrElse profile.MaxAgeMoNr.HasValue) Then
                Dim age As Integer = participant.CalculateAgeInMonths(participant.BirthDtDate.Value, asOf)
                ' A missing bound is open: 0 below, Byte.MaxValue above. E.g. a profile for 12 to
                ' 23 months and an age of 24 give 4834 with "24" and the profile's name.
                If age < If(profile.MinAgeMoNr, 0) OrElse age > If(profile.MaxAgeMoNr, Byte.MaxValue) Then AddAlert(alerts, 4834, age.ToString, profile.Name)
            End If

            ' Deleted rows and rows whose ItemID is Nothing or empty are not checked.
            Dim rows As List(Of DataRow) = If(RxFoodPackage Is Nothing, New List(Of DataRow), RxFoodPackage.Tables(0).Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Not r.IsNull("ItemID") AndAlso CType(r("ItemID"), Guid) <> Guid.Empty).ToList())
            Dim profiles As New List(Of Guid) From {profile.ID}
            ' Category ID to category number, for the fallback test.
            Dim categoryNrs As Dictionary(Of Guid, Integer) = FoodRuleService.GetFoodCategories(False, False).ToDictionary(Function(c) c.ID, Function(c) c.CategoryNr)
            ' All conditions must hold; an empty package, or any row with an unknown category or a
            ' category with another number, keeps only the package's own profile.
            If profileFallbackNeeded AndAlso SpecialDietIn AndAlso AgeForProfileFallback.Item1 >= 0 AndAlso AgeForProfileFallback.Item2 >= 0 AndAlso rows.Count > 0 AndAlso
               rows.All(Function(r) Not r.IsNull("CategoryID") AndAlso categoryNrs.ContainsKey(CType(r("CategoryID"), Guid)) AndAlso {21, 31, 41}.Contains(categoryNrs(CType(r("CategoryID"), Guid)))) Then
                ' Item2 is capped at 255, so CByte cannot overflow; below 12 months type "I" is
                ' looked up, otherwise "C", with no special diet and the multiples setting of the
                ' package's profile. E.g. (6, 300) looks up type "C" at 255 months.
                Dim age As Integer = Math.Min(AgeForProfileFallback.Item2, Byte.MaxValue)
                Dim fallback As cPProfileReadOnly = FoodRuleService.GetParticipantProfile(If(age < 12, "I", "C"), String.Empty, False, profile.MultiplesIn, CByte(age))
                ' A fallback profile that is not found adds nothing.
                If fallback IsNot Nothing Then profiles.Add(fallback.ID)
            End If

            ' The largest total of each item over the allowed models.
            Dim maximums As New Dictionary(Of Guid, Decimal)
            ' The models of each allowed profile in effect on asOf's day; one maximum per item is
            ' taken over all of them together.
            For Each model As cModelForProfile In profiles.SelectMany(Function(id) FoodRuleService.GetModelRxsForProfile(id, asOf, False))
                ' A model without a full DataSet adds no maximums.
                If model.FullRxDataset Is Nothing Then Continue For
                For Each row As DataRow In model.FullRxDataset.Tables(0).Rows
                    If row.RowState = DataRowState.Deleted OrElse row.IsNull("ItemID") Then Continue For
                    Dim item As Guid = CType(row("ItemID"), Guid)
                    ' A model row without Total counts as 0. E.g. item X with totals 4 and 6 in
                    ' two models gets maximum 6.
                    maximums(item) = Math.Max(If(maximums.ContainsKey(item), maximums(item), 0D), RowTotal(row))
                Next
            Next
            For Each row As DataRow In rows
                Dim item As Guid = CType(row("ItemID"), Guid)
                ' The item's text, or the category's text when the item has none.
                Dim name As String = If(row.IsNull("ItemDescription") OrElse CStr(row("ItemDescription")) = String.Empty, CStr(row("CategoryDescription")), CStr(row("ItemDescription")))
                ' An item found in no model gives 4832, and one above its maximum gives 4833. Each
                ' row is checked alone, so two rows of one item are not added together. E.g. a row
                ' total of 7 against maximum 6 gives 4833 with "7" and "6".
                If Not maximums.ContainsKey(item) Then
                    AddAlert(alerts, 4832, name, profile.Name)
                ElseIf RowTotal(row) > maximums(item) Then
                    ' "0.##" drops trailing zeros, e.g. 4.50 shows as "4.5".
                    AddAlert(alerts, 4833, name, RowTotal(row).ToString("0.##"), maximums(item).ToString("0.##"), profile.Name)
                End If
            Next
            Return alerts.Count = count
        End Function

#End Region

#Region " Friend Methods "

        ''' <summary>After the package was saved: nothing is new or changed any more.</summary>
        Friend Sub MarkSaved()
            ' Clears all four parts that can make isChanged True, so isChanged stays False until
            ' the next edit.
            _isNew = False
            _isChanged = False
            DataSetChanged = False
            isRxSchemaChanged = False
            ' Records the begin date as saved.
            EffectiveBegDtAsSaved = EffectiveBegDt
            cParticipantRxProdContainerDeletedList.Clear()
            cMedicalDocumentationDeletedList.Clear()
            ' The remaining child entries are marked saved too; entries in the deleted lists are
            ' simply dropped.
            cParticipantRxProdContainerList.ForEach(Sub(c) c.MarkSaved())
            cMedicalDocumentationList.ForEach(Sub(d) d.MarkSaved())
        End Sub

#End Region

#Region " Private Methods "

        <OnDeserialized>
        Private Sub OnDeserialized(ByVal context As StreamingContext)
            ' Runs after deserialization (Json.NET honors the attribute); the property setters
            ' went through SetValue and set _isChanged, so the package is reset here to saved and
            ' unchanged.
            MarkSaved()
        End Sub

        Private Sub AddAlert(ByVal alerts As ClientList(Of Alert), ByVal number As Integer, ByVal ParamArray parameters As String())
            ' Every alert gets the fixed title, the number as text and this package's ID; the
            ' parameters keep the order given.
            alerts.Add(New Alert With {.Number = number.ToString, .Title = "Food Package Verification Results", .EntityId = ID, .Parameters = parameters})
        End Sub

        Private Shared Function RowTotal(ByVal row As DataRow) As Decimal
            ' A missing Total counts as 0.
            Return If(row.IsNull("Total"), 0D, CDec(row("Total")))
        End Function

        ''' <summary>The live full-table rows whose category is a formula category.</summary>
        Private Function FormulaRows() As IEnumerable(Of DataRow)
            If RxFoodPackage Is Nothing OrElse FoodRuleService Is Nothing Then Return Enumerable.Empty(Of DataRow)()
            ' The formula categories are looked up again on each call, active or not.
            Dim formulaIDs As List(Of Guid) = FoodRuleService.GetFoodCategories(False, False).Where(Function(c) c.FormulaIn).Select(Function(c) c.ID).ToList()
            ' Lazy: the rows are filtered only when enumerated, so the table's state at that time
            ' counts.
            Return RxFoodPackage.Tables(0).Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Not r.IsNull("CategoryID") AndAlso formulaIDs.Contains(CType(r("CategoryID"), Guid)))
        End Function

        Private Sub SetValue(Of T)(ByRef field As T, ByVal value As T, Optional ByVal marksChange As Boolean = True, <CallerMemberName> Optional ByVal name As String = Nothing)
            ' Object.Equals handles Nothing on either side and compares boxed values, so an equal
            ' value raises nothing and marks nothing.
            If Object.Equals(field, value) Then Return
            field = value
            If marksChange Then _isChanged = True
            ' The name comes from CallerMemberName, i.e. the property whose setter called, e.g.
            ' "EffectiveBegDt" also when ShortDate set it.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

#End Region

    End Class

End Namespace
