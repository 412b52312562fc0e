Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports System.ComponentModel
Imports System.Windows.Forms
Imports TALMEBEX.CodeController.Interface.Services
Imports TALMEBEX.CodeController.Interface.BusinessEntities
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.CacheConfigController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.CSViewModule.Enumerations
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.SecurityController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom.FoodBenefitsProrationItem
Imports System.Data.DataTable
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom.FoodBenefitsProration
Imports EDISDataDefinitions
Imports TALMEBEX.ProfileFallbackController.Interface.Services
''' <summary>
''' The generic base ties the presenter to IFoodPackageView. The View members read here
''' (CurrentParticipantRX, PackageSize, NewRowTracker, RowCountChanged) are the state that the view
''' and the presenter share while a package is being edited.
''' </summary>
Public Class FoodPackageViewPresenter
    Inherits ClinicServicePresenter(Of IFoodPackageView)

    ''' <summary>
    ''' Filled by the CurrentIncomeFamily getter, which recomputes it on every read. A value written
    ''' through the setter survives only while the data module has neither a current income family
    ''' nor any income family in its list.
    ''' </summary>
    Private _currentIncomeFamily As cIncomeFamily

    ''' <summary>
    ''' Injected data module. Nearly every member reads its BenefitFamily, CurrentParticipant or
    ''' CurrentParticipantRx, so it has to be injected before the view becomes ready.
    ''' </summary>
    Private _datamodule As IClinicServicesDataModuleService

    ''' <summary>
    ''' Code lists are fetched from this service by list number; the presenter caches only the
    ''' container size list.
    ''' </summary>
    Private _codeService As ICodeService

    Private _translator As IEntityTranslatorService

    ''' <summary>
    ''' Source of products, containers, food categories, profiles and model packages; the cached
    ''' lists further down are loaded from it on first use.
    ''' </summary>
    Private _foodRuleService As IFoodRuleService
    ''' <summary>
    ''' System parameters are read through this service. Most food-related values are memoised in
    ''' the fields below, but EBTDeliveryMode, ProfileFallbackNeeded and IsCalendarIssuanceCycle
    ''' query it on every call.
    ''' </summary>
    Private _sysParamsService As ISystemParameterService
    Private _cacheConfigService As ICacheConfigService
    Private _errorMessageService As IErrorMessageService
    Private _loginService As ILoginService
    ''' <summary>
    ''' The four validity flags are reset to True at the start of each Validate call and combined at
    ''' its end, so they describe only the most recent validation; the view reads them through the
    ''' read-only properties of the same names.
    ''' </summary>
    Private _screenValid As Boolean = True
    Private _packageValid As Boolean = True
    Private _childValid As Boolean = True
    Private _addRowsValid As Boolean = True 'screen validation used to enable/disable the ADD Rows buttons
    Private _newEffectiveDate As DateTime?
    Private _originalFoodPackages As ClientList(Of cParticipantRX)
    ''' <summary>
    ''' Baseline for change detection. OnViewReady fills it with clones of the current participants
    ''' after any automatic package creation, and CompareParticipantRXOnlyEditable matches live
    ''' packages against it by ID.
    ''' </summary>
    Private _originalParticipants As ClientList(Of cParticipant)

    ''' <summary>
    ''' Snapshots of the three package DataSets. Their setters store DataSet.Copy results, so later
    ''' edits to the live tables do not alter the saved state.
    ''' </summary>
    Private _originalFullContents As DataSet
    Private _originalTwoThirdsContents As DataSet
    Private _originalOneThirdContents As DataSet

    Private _allRowsPkgValid As Boolean = True

    ''' <summary>
    ''' Cached container lists. The first holds every container from GetContainers(False, True) and
    ''' serves lookups by ID; the second holds only the containers active on one date and is rebuilt
    ''' by AllActiveDescriptionList.
    ''' </summary>
    Private _allContainerDescList As ClientList(Of cProdContainerReadOnly)
    Private _allActiveContainerDescList As ClientList(Of cProdContainerReadOnly)
    ''' <summary>
    ''' True right after CreateParticipantRX, so the next SyncFoodDatasets reprorates the whole
    ''' full-package DataSet instead of adjusting only the new rows; SyncFoodDatasets clears it
    ''' again.
    ''' </summary>
    Private _allowProrateAll As Boolean = False
    ''' <summary>
    ''' Food category caches. The first two are loaded once from GetFoodCategories with different
    ''' second arguments, and the active list is filtered from _foodCategoryList for one date.
    ''' </summary>
    Private _foodCategoryListNoBlank As ClientList(Of cFoodCategoryReadOnly)
    Private _foodCategoryList As ClientList(Of cFoodCategoryReadOnly)
    Private _foodCategoryActiveList As ClientList(Of cFoodCategoryReadOnly)
    Private _activeFoodCategory As ClientList(Of cFoodCategoryReadOnly)

    'food related sys params:
    Private _mixedFIsDetermined As Boolean = False
    ''' <summary>
    ''' Each Determined flag records that its Boolean has already been read from a system parameter,
    ''' so the lookup runs once per presenter and a parameter changed later is not seen.
    ''' </summary>
    Private _mixedFIs As Boolean
    Private _supportDirectDetermined As Boolean = False
    Private _supportDirect As Boolean
    Private _ebtModeDetermined As Boolean = False
    Private _ebtMode As Boolean
    ''' <summary>
    ''' Zero or an empty string means the value has not been read yet. The getters keep retrying
    ''' until the parameter yields a positive number or a non-empty string.
    ''' </summary>
    Private _maxFIPerMonth As Integer = 0
    Private _maxFoodLines As Integer = 0
    Private _foodIssuanceCycle As String = String.Empty

    ''' <summary>
    ''' Loaded once, on first use, by ContainerSizeList.
    ''' </summary>
    Private _containerSizeList As ClientList(Of cCode)
    ''' <summary>
    ''' Last card-reader outcome, stored by GetCardReaderTransactionSuccess. ReadBenefitsFromCard
    ''' reads it right after raising its event, so it holds whatever the subscription last
    ''' delivered.
    ''' </summary>
    Private _edisSuccess As Boolean

    ''' <summary>
    ''' Current-month benefit data stored by OnGetCardReadBenefits. ReadBenefitsFromCard matches its
    ''' ItemCode and AvailableUnits lists by index, and the data from an earlier read stays in place
    ''' until the next event replaces it.
    ''' </summary>
    Private _retCurrentMonthBene As BenefitsData
    Private _profileFallbackService As IProfileFallbackService

    ''' <summary>
    ''' Nothing until AllowProration first reads the parameter; after that it holds "YES" or "NO".
    ''' </summary>
    Private _prorationAllowed As String = Nothing

    ''' <summary>
    ''' Raised by DocumentPopup with its Boolean argument; the global publication scope lets any
    ''' subscriber in the application receive it.
    ''' </summary>
    <EventPublication("FPDocumentationPopup", PublicationScope.Global)> _
    Public Event LoadFPDocumentationPopUp As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean))

    ''' <summary>
    ''' Event that occurs when Read Benefits From Card is triggered.
    ''' </summary>
    ''' <param name="sender">A reference to the object sending the event.</param>
    ''' <param name="e">A custom EventArgs that contains a string</param>
    ''' <remarks></remarks>
    <EventPublication("ReadBenefitsFromCard", PublicationScope.Global)> _
    Public Event OnReadBenefitsFromCard As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of String, Boolean))
    ''' <summary>
    ''' Event that occurs when Read Benefits is triggered.
    ''' </summary>
    ''' <param name="sender">A reference to the object sending the event.</param>
    ''' <param name="e">A custom EventArgs that contains a long, cIncomeFamily, string and boolean</param>
    ''' <remarks></remarks>
    <EventPublication("ReadBenefits", PublicationScope.Global)> _
    Public Event OnReadBenefits As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of Long, cIncomeFamily, String, Boolean))
    ''' <summary>
    ''' Event handler that receives card reader transaction success
    ''' </summary>
    ''' <param name="sender">A reference to the object sending the event.</param>
    ''' <param name="e">The EventArgs with the boolean data</param>
    ''' <remarks></remarks>
    <EventSubscription("CardReaderTransactionSuccess", Thread:=ThreadOption.UserInterface)> _
    Public Sub GetCardReaderTransactionSuccess(ByVal sender As Object, ByVal e As TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean))
        ' Only stores the flag; ReadBenefitsFromCard consumes it.
        _edisSuccess = e.Data
    End Sub

    ''' <summary>
    ''' Subscribe to Get Card Reader Benefits Read of the current month Event topic. 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    <EventSubscription("GetCardReadBenefits", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnGetCardReadBenefits(ByVal sender As Object, ByVal e As TALMEBEX.Infrastructure.Interface.EventArgs(Of BenefitsData))
        _retCurrentMonthBene = e.Data
    End Sub

    ''' <summary>
    ''' The ServiceDependency attributes let the CompositeUI container inject each service when the
    ''' presenter is built; the write-only setters only store the instances.
    ''' </summary>
    <ServiceDependency()> _
    Public WriteOnly Property ClinicServiceDataModule() As IClinicServicesDataModuleService
        Set(ByVal value As IClinicServicesDataModuleService)
            _datamodule = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property Translators() As IEntityTranslatorService
        Set(ByVal value As IEntityTranslatorService)
            _translator = value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through to the data module's family, so it always reflects whichever family the module
    ''' currently holds.
    ''' </summary>
    Public ReadOnly Property BenefitFamily() As cBenefitFamily
        Get
            Return _datamodule.BenefitFamily
        End Get
    End Property

    Public ReadOnly Property Datamodule() As IClinicServicesDataModuleService
        Get
            Return _datamodule
        End Get
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property CodeService() As ICodeService
        Set(ByVal value As ICodeService)
            _codeService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property SysParamsService() As ISystemParameterService
        Set(ByVal value As ISystemParameterService)
            _sysParamsService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property FoodRuleService() As IFoodRuleService
        Set(ByVal value As IFoodRuleService)
            _foodRuleService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property CacheConfigService() As ICacheConfigService
        Set(ByVal value As ICacheConfigService)
            _cacheConfigService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property ErrorMessageService() As IErrorMessageService
        Set(value As IErrorMessageService)
            _errorMessageService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property LoginService() As ILoginService
        Set(ByVal value As ILoginService)
            _loginService = value
        End Set
    End Property

    Public ReadOnly Property FIFoodItems() As ClientList(Of cFIFoodItem)
        Get
            Return _datamodule.FIFoodItems
        End Get
    End Property

    ''' <summary>
    ''' Compares the delivery-method parameter with "FI". That value selects FI mode, and any other
    ''' value, blank included, selects EBT mode. The answer is computed once and then reused.
    ''' </summary>
    Public ReadOnly Property EBTMode As Boolean
        Get
            If Not _ebtModeDetermined Then
                Dim ebtM As Boolean
                Dim sysParam As cSystemParameter = _sysParamsService.GetSystemParameter("System.FoodBenefitDeliveryMethod")
                If sysParam.CharacterValue = "FI" Then
                    ebtM = False
                Else
                    ebtM = True
                End If
                _ebtMode = ebtM
                _ebtModeDetermined = True
            End If
            Return _ebtMode
        End Get
    End Property

    ''' <summary>
    ''' Defaults to "Smart Card" when the parameter is missing or blank; otherwise it returns the
    ''' trimmed value. It is not cached, so each read queries the parameter service again.
    ''' </summary>
    Public ReadOnly Property EBTDeliveryMode As String
        Get
            EBTDeliveryMode = "Smart Card"
            Dim sysParam As cSystemParameter = _sysParamsService.GetSystemParameter("EBT.EBTDeliveryMethod")
            If (Not sysParam Is Nothing) AndAlso (Not String.IsNullOrWhiteSpace(sysParam.CharacterValue)) Then
                EBTDeliveryMode = sysParam.CharacterValue.Trim
            End If
        End Get
    End Property

    ''' <summary>
    ''' A trimmed, case-insensitive "yes" turns direct shipping on, while a missing parameter or a
    ''' null value leaves it off. The result is cached after the first read.
    ''' </summary>
    Public ReadOnly Property SupportDirect As Boolean
        Get
            If Not _supportDirectDetermined Then
                Dim direct As Boolean = False
                Dim sysParam As cSystemParameter = _sysParamsService.GetSystemParameter("System.DirectShipFoodItems")
                If Not sysParam Is Nothing Then
                    If Not sysParam.CharacterValue Is Nothing Then
                        If sysParam.CharacterValue.Trim.ToLower = "yes" Then
                            direct = True
                        End If
                    End If
                End If
                _supportDirect = direct
                _supportDirectDetermined = True
            End If
            Return _supportDirect
        End Get
    End Property

    ''' <summary>
    ''' Follows the same rule as SupportDirect for the mixed-formula parameter. AdjustDatasetByRow
    ''' uses it to decide whether a formula row may be prorated with mixing.
    ''' </summary>
    Public ReadOnly Property MixedFIs As Boolean
        Get
            If Not _mixedFIsDetermined Then
                Dim mixed As Boolean = False
                Dim sysParam As cSystemParameter = _sysParamsService.GetSystemParameter("Food.FormulaMixedFIs")
                If Not sysParam Is Nothing Then
                    If Not sysParam.CharacterValue Is Nothing Then
                        If sysParam.CharacterValue.Trim.ToLower = "yes" Then
                            mixed = True
                        End If
                    End If
                End If
                _mixedFIs = mixed
                _mixedFIsDetermined = True
            End If
            Return _mixedFIs
        End Get
    End Property

    ''' <summary>
    ''' Caches only a positive value, so if the parameter holds zero or less the lookup repeats on
    ''' every call. In FI mode, Validate compares the count of F-plus-digit columns against it.
    ''' </summary>
    Public ReadOnly Property MaxFIPerMonth As Integer
        Get
            If _maxFIPerMonth <= 0 Then
                Dim sysParam As cSystemParameter = _sysParamsService.GetSystemParameter("FI.MaxNumberofParticipantFISsPerMonth")
                _maxFIPerMonth = sysParam.IntegerValue
            End If
            Return _maxFIPerMonth
        End Get
    End Property

    ''' <summary>
    ''' Read fresh on every call. CheckForProfileFallback looks for a fallback age only when this
    ''' comparison with "YES" holds.
    ''' </summary>
    Public ReadOnly Property ProfileFallbackNeeded As Boolean
        Get
            Return _sysParamsService.GetSystemParameter("Food.Profile.Fallback").CharacterValue.IsEqual("YES")
        End Get
    End Property

    ''' <summary>
    ''' The parameter name depends on EBTMode. Because EBTMode is itself cached, the chosen name
    ''' does not change once a positive limit has been stored. Example: in EBT mode with the
    ''' parameter at 25, Validate rejects a package with 26 non-deleted rows.
    ''' </summary>
    Public ReadOnly Property MaxFoodLines As Integer
        Get
            If _maxFoodLines <= 0 Then
                Dim strMax As String = String.Empty
                If EBTMode Then
                    strMax = "EBT.FoodSubcatMaxNumber"
                Else
                    strMax = "FI.LinestoPrintonFIMaxNumber"
                End If
                Dim sysParam As cSystemParameter = _sysParamsService.GetSystemParameter(strMax)
                _maxFoodLines = sysParam.IntegerValue
            End If
            Return _maxFoodLines
        End Get
    End Property

    ''' <summary>
    ''' Cached once a non-empty value has been read. Callers compare it with "CALENDAR" through
    ''' UCase, so the comparison ignores case.
    ''' </summary>
    Public ReadOnly Property FoodIssuanceCycle As String
        Get
            If String.IsNullOrEmpty(_foodIssuanceCycle) Then
                Dim sysParam As cSystemParameter = _sysParamsService.GetSystemParameter("FI.FoodIssuanceCycle")
                _foodIssuanceCycle = sysParam.CharacterValue
            End If
            Return _foodIssuanceCycle
        End Get
    End Property

    ''' <summary>
    ''' Default property, so presenter(prodID) returns the product. Every access asks the food rule
    ''' service again.
    ''' </summary>
    Default Public ReadOnly Property ProductItem(ByVal prod_ID As Guid) As cProductReadOnly
        Get
            Return _foodRuleService.GetProduct(prod_ID)
        End Get
    End Property

    ''' <summary>
    ''' Loaded once with GetFoodCategories(False, False); AdjustDatasetByRow looks categories up
    ''' here by ID.
    ''' </summary>
    Public ReadOnly Property FoodCategoryListNoBlank() As ClientList(Of cFoodCategoryReadOnly)
        Get
            If _foodCategoryListNoBlank Is Nothing Then
                _foodCategoryListNoBlank = _foodRuleService.GetFoodCategories(False, False)
            End If
            Return _foodCategoryListNoBlank
        End Get
    End Property

    ''' <summary>
    ''' Loaded once with GetFoodCategories(False, True). FoodCategoryActiveList filters the backing
    ''' field rather than this property, so this property has to be read before the active list is
    ''' first built.
    ''' </summary>
    Public ReadOnly Property FoodCategoryList() As ClientList(Of cFoodCategoryReadOnly)
        Get
            If _foodCategoryList Is Nothing Then
                _foodCategoryList = _foodRuleService.GetFoodCategories(False, True)
            End If
            Return _foodCategoryList
        End Get
    End Property

    ''' <summary>
    ''' Returns Object because no type is declared, so callers CType the result. The list is rebuilt
    ''' when it is empty or when DateChanged is True; otherwise the list built for an earlier date
    ''' is returned unchanged. The date test is inclusive at both ends: a category effective from
    ''' day 1 through day 10 is active on day 10 but not on day 11. If nothing matches, the previous
    ''' list is kept.
    ''' </summary>
    Public ReadOnly Property FoodCategoryActiveList(ByVal EffectiveDt As Date, ByVal DateChanged As Boolean)
        Get
            If _foodCategoryActiveList Is Nothing OrElse DateChanged Then
                Dim CatList = From Item As cFoodCategoryReadOnly In _foodCategoryList Where Item.EffectiveDt.Date <= EffectiveDt AndAlso Item.EndDt.Date >= EffectiveDt
                If Not CatList Is Nothing AndAlso CatList.Count > 0 Then
                    _foodCategoryActiveList = New ClientList(Of cFoodCategoryReadOnly)
                    _foodCategoryActiveList.AddRange(CatList)
                End If
            End If
            Return _foodCategoryActiveList
        End Get
    End Property

    Public ReadOnly Property DescriptionList As ClientList(Of cProdContainerReadOnly)
        Get
            If _allContainerDescList Is Nothing Then
                _allContainerDescList = _foodRuleService.GetContainers(False, True)
            End If
            Return _allContainerDescList
        End Get
    End Property

    ''' <summary>
    ''' Flattens each product active on the date into those of its containers that are also active,
    ''' wrapping each one as a new cProdContainerReadOnly built from the container and the product.
    ''' Like FoodCategoryActiveList, it rebuilds only when the list is empty or DateChanged is True
    ''' and keeps the old list when nothing matches, so calls that pass False return the list for
    ''' whichever date last rebuilt it.
    ''' </summary>
    Public ReadOnly Property AllActiveDescriptionList(ByVal effectiveBegDt As DateTime, ByVal DateChanged As Boolean) As ClientList(Of cProdContainerReadOnly)
        Get
            If _allActiveContainerDescList Is Nothing OrElse DateChanged Then
                Dim conlist = _
                    (From prod As cProductReadOnly In _foodRuleService.GetProducts(False, False) _
                    Where prod.EffectiveDt.Date <= effectiveBegDt AndAlso prod.EndDt.Date >= effectiveBegDt _
                    From container As cProdContainerReadOnly In prod.cProdContainerReadOnlyList _
                    Where container.EffectiveDt.Date <= effectiveBegDt AndAlso container.EndDt.Date >= effectiveBegDt _
                    Select New cProdContainerReadOnly(container, prod))
                If Not conlist Is Nothing AndAlso conlist.Count > 0 Then
                    _allActiveContainerDescList = New ClientList(Of cProdContainerReadOnly)
                    _allActiveContainerDescList.AddRange(conlist)
                End If
            End If
            Return _allActiveContainerDescList
        End Get
    End Property

    ''' <summary>
    ''' Always builds a fresh list from the cached active containers of one category. The date
    ''' argument only takes effect while that cache is still empty, because it is passed on with
    ''' DateChanged set to False.
    ''' </summary>
    Public ReadOnly Property DescriptionActiveList(ByVal foodCategoryID As Guid, ByVal effectiveBegDt As DateTime, ByVal Datechanged As Boolean) As ClientList(Of cProdContainerReadOnly)
        Get
            Dim cList As New ClientList(Of cProdContainerReadOnly)
            Dim conList = From container As cProdContainerReadOnly In AllActiveDescriptionList(effectiveBegDt, False) Where container.FoodCategoryID = foodCategoryID
            If Not conList Is Nothing AndAlso conList.Count > 0 Then
                ' EBT mode orders the containers by subcategory number and name; FI mode orders
                ' them by FIDc.
                If EBTMode Then
                    conList = conList.OrderBy(Function(container) container.SubcategoryNumberAndName)
                Else
                    conList = conList.OrderBy(Function(container) container.FIDc)
                End If
                cList.AddRange(conList)
                ' A placeholder with empty IDs and strings but the requested category is placed
                ' first. It is added only when the category has active containers, so an empty
                ' result has no placeholder.
                Dim df As New cProdContainerReadOnly
                df.ID = Guid.Empty
                df.Prod_ID = Guid.Empty
                df.PriceResendIn = False
                df.FIDc = String.Empty
                df.ContainerSizeCd = String.Empty
                df.DirectShipCandidateIn = False
                df.EffectiveDt = DateTime.Now
                df.EffectiveDtDate = Date.Today
                df.FoodCategoryID = foodCategoryID
                df.SubcategoryNumberAndName = String.Empty
                cList.Insert(0, df)
            End If
            Return cList
        End Get
    End Property

    ''' <summary>
    ''' Code lists are fetched by number on every call; each property passes its own Boolean second
    ''' argument through unchanged.
    ''' </summary>
    Public ReadOnly Property OddEvenList() As ClientList(Of cCode)
        Get
            Return _codeService.GetCodeList(93, True).cCodeList
        End Get
    End Property

    Public ReadOnly Property FIIssuanceCodes() As ClientList(Of cCode)
        Get
            Return _codeService.GetCodeList(57, False).cCodeList
        End Get
    End Property

    ''' <summary>
    ''' Filters FIIssuanceCodes into a new list, keeping the codes whose Status is "A"; the full
    ''' list is fetched again on each call.
    ''' </summary>
    Public ReadOnly Property ActiveFIIssuanceCodes() As ClientList(Of cCode)
        Get
            Dim AllList As ClientList(Of cCode) = FIIssuanceCodes
            Dim OutList As New ClientList(Of cCode)
            Dim WantMap As New Hashtable()
            WantMap.Add("Status", "A")
            AllList.FindIntheList(WantMap, OutList)
            Return OutList
        End Get

    End Property

    Public ReadOnly Property ContainerSizeList() As ClientList(Of cCode)
        Get
            If _containerSizeList Is Nothing Then
                _containerSizeList = _codeService.GetCodeList(46, True).cCodeList
            End If
            Return _containerSizeList
        End Get
    End Property

    ''' <summary>
    ''' Copies the current package's medical documentation into a new list, so inserting the
    ''' optional blank entry (empty ID, no number) at index 0 does not modify the package's own
    ''' list.
    ''' </summary>
    Public ReadOnly Property DocumentIDNrList(ByVal withBlank As Boolean) As ClientList(Of cMedicalDocumentation)
        Get
            Dim rDocs As New ClientList(Of cMedicalDocumentation)
            For Each doc As cMedicalDocumentation In _datamodule.CurrentParticipantRx.cMedicalDocumentationList
                rDocs.Add(doc)
            Next

            If withBlank Then
                Dim newDoc As New cMedicalDocumentation
                newDoc.ID = Guid.Empty
                newDoc.DocumentationIDNr = Nothing
                If rDocs Is Nothing Then
                    rDocs = New ClientList(Of cMedicalDocumentation)
                End If
                rDocs.Insert(0, newDoc)
            End If
            Return rDocs
        End Get

    End Property

    Public ReadOnly Property ScreenValid() As Boolean
        Get
            Return _screenValid
        End Get
    End Property

    Public ReadOnly Property PackageValid() As Boolean
        Get
            Return _packageValid
        End Get
    End Property

    Public ReadOnly Property ChildValid() As Boolean
        Get
            Return _childValid
        End Get
    End Property

    Public ReadOnly Property AddRowsValid() As Boolean
        Get
            Return _addRowsValid
        End Get
    End Property

    Public Property AllRowsPkgValid() As Boolean
        Get
            Return _allRowsPkgValid
        End Get
        Set(ByVal value As Boolean)
            _allRowsPkgValid = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the participant's issuance code description from code list 57, followed by " - " and
    ''' the issuance day: "1" for a calendar cycle, otherwise the family's floating day. Example:
    ''' description D with floating day 15 gives "D - 15". A participant without a code gets an
    ''' empty string.
    ''' </summary>
    Public ReadOnly Property FoodIssuance() As String
        Get

            If _datamodule.CurrentParticipant.FIIssuanceCd Is Nothing Then
                FoodIssuance = ""
            Else

                FoodIssuance = _codeService.GetCodeDescription(57, _datamodule.CurrentParticipant.FIIssuanceCd)
                If UCase(FoodIssuanceCycle) = "CALENDAR" Then
                    FoodIssuance = FoodIssuance & " - " & "1"
                Else
                    FoodIssuance = FoodIssuance & " - " & BenefitFamily.FamilyFloatingDayToUse().ToString()
                End If
            End If

        End Get

    End Property

    ''' <summary>
    ''' Uses the same day rule as FoodIssuance, without the description.
    ''' </summary>
    Public ReadOnly Property FoodIssuanceDay() As String '- Get Participant BenefitFamily FamilyFloatingDayToUse()-Float
        Get
            Dim fDay As String = String.Empty

            If UCase(FoodIssuanceCycle) = "CALENDAR" Then
                fDay = "1"
            Else
                fDay = BenefitFamily.FamilyFloatingDayToUse.ToString
            End If
            Return fDay
        End Get
    End Property

    Public Property OriginalParticipants As ClientList(Of cParticipant)
        Get
            Return _originalParticipants
        End Get
        Set(ByVal value As ClientList(Of cParticipant))
            _originalParticipants = value
        End Set
    End Property

    Public Property OriginalFoodPackages As ClientList(Of cParticipantRX)
        Get
            Return _originalFoodPackages
        End Get
        Set(ByVal value As ClientList(Of cParticipantRX))
            _originalFoodPackages = value
        End Set
    End Property

    ''' <summary>
    ''' Setting Nothing clears the snapshot; any other value is stored as a copy.
    ''' </summary>
    Public Property OriginalFullContents As DataSet
        Get
            Return _originalFullContents
        End Get
        Set(ByVal value As DataSet)
            If value Is Nothing Then
                _originalFullContents = Nothing
            Else
                _originalFullContents = value.Copy
            End If
        End Set
    End Property

    Public Property OriginalTwoThirdsContents As DataSet
        Get
            Return _originalTwoThirdsContents
        End Get
        Set(ByVal value As DataSet)
            If value Is Nothing Then
                _originalTwoThirdsContents = Nothing
            Else
                _originalTwoThirdsContents = value.Copy
            End If
        End Set
    End Property

    Public Property OriginalOneThirdContents As DataSet
        Get
            Return _originalOneThirdContents
        End Get
        Set(ByVal value As DataSet)
            If value Is Nothing Then
                _originalOneThirdContents = Nothing
            Else
                _originalOneThirdContents = value.Copy
            End If
        End Set
    End Property

    Public Property AllowProrateAll() As Boolean
        Get
            Return _allowProrateAll
        End Get
        Set(ByVal value As Boolean)
            _allowProrateAll = value
        End Set
    End Property

    ''' <summary>
    ''' Get the current user's unique ID from login
    ''' </summary>
    Public ReadOnly Property CurrentUserID() As Guid
        Get
            Return _loginService.GetStfpID()
        End Get
    End Property

    ''' <summary>
    ''' A missing or blank parameter counts as "YES", and any other value that is not YES gives
    ''' "NO". Validate uses the result to choose between the three-package cross-check and the
    ''' full-package-only check, and to decide whether to run the two-thirds and one-third quantity
    ''' checks.
    ''' </summary>
    Public ReadOnly Property AllowProration() As String
        Get
            If _prorationAllowed Is Nothing Then
                Dim sysProrationAllowed As cSystemParameter = _sysParamsService.GetSystemParameter("FI.ProrateAllowed")
                If Not sysProrationAllowed Is Nothing AndAlso Not String.IsNullOrWhiteSpace(sysProrationAllowed.CharacterValue) Then
                    If Not sysProrationAllowed.CharacterValue.IsEqual("YES") Then
                        _prorationAllowed = "NO"
                    Else
                        _prorationAllowed = "YES"
                    End If
                Else
                    _prorationAllowed = "YES"
                End If
            End If
            Return _prorationAllowed
        End Get
    End Property

#Region "Method Overrides"
    ''' <summary>
    ''' OverAge And Deceased will display for food and rx screens
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    <EventSubscription("ShowOverAgeAndDeceased", Thread:=ThreadOption.UserInterface)> _
    Public Overloads Sub OnShowingOverAgeAndDeceased(ByVal sender As Object, ByVal e As System.EventArgs)
        ' When the global ShowOverAgeAndDeceased event arrives, only the participant header is
        ' rebound.
        View.BindParticipantHeaderData()
    End Sub

    <ServiceDependency()> _
    Public WriteOnly Property ProfileFallbackService() As IProfileFallbackService
        Set(ByVal value As IProfileFallbackService)
            _profileFallbackService = value
        End Set
    End Property

    ''' <summary>
    ''' Loading order: mark every current participant with IncludePending, let non-admin users
    ''' auto-create packages, assign BF level descriptions, then clone the participants into
    ''' OriginalParticipants. Because the snapshot is taken after auto-creation, those packages are
    ''' part of the baseline and CompareParticipantRXOnlyEditable sees only later edits. The Finally
    ''' block unlocks the mouse even if loading throws.
    ''' </summary>
    Public Overrides Sub OnViewReady()
        MyBase.OnViewReady()

        Try
            LockMouse()
            DisplayStatus("Loading Food Packages ....")

            'check current user's permission
            Dim permissionLevel As Level = Me.WorkItem.Services.Get(Of ISecurityService)(True).GetUpdatePermissionLevel("FD Food Package")

            If Not BenefitFamily Is Nothing Then
                For Each part As cParticipant In BenefitFamily.CurrentParticipants
                    part.IncludePending = True
                Next
            End If

            'not an administration user
            If Not permissionLevel.Equals(Level.Admin) Then
                ' Only users below Admin level on "FD Food Package" get automatic package
                ' creation. canAddExtraMonth tells the data module whether an extra month may be
                ' added, and any switching changes it returns are shown to the user.
                Dim theResults As Dictionary(Of String, Dictionary(Of Date, Boolean)) = _datamodule.CreateParticipantRxs(canAddExtraMonth())
                If Not theResults Is Nothing AndAlso theResults.Count > 0 Then
                    DisplayPackageSwitchingChanges(theResults)
                End If
            End If

            _datamodule.AssignBFLevelDescription()

            OriginalParticipants = New ClientList(Of cParticipant)
            For Each p As cParticipant In BenefitFamily.CurrentParticipants
                OriginalParticipants.Add(p.CloneMe)
            Next
            View.BindData()
            AddFoodBenefitsAlerts()
            ClearErrorDisplay()
            ClearFoodBenefitsAlerts()
            DisplayStatus("Ready")
        Finally
            UnLockMouse()
        End Try
    End Sub

    ''' <summary>
    ''' Returns False and shows error message 9557, formatted with "Food", when IsDataAvailable(1)
    ''' on the cache configuration service is False. The services are resolved from the WorkItem
    ''' here rather than taken from the injected fields.
    ''' </summary>
    Public Function IsDataAvailable() As Boolean
        IsDataAvailable = True
        If Not Me.WorkItem.Services.Get(Of ICacheConfigService)(True).IsDataAvailable(1) Then
            IsDataAvailable = False
            Dim msgError As cErrorMessage = Me.WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9557)
            msgError.PublicErrorDc = String.Format(msgError.PublicErrorDc, "Food")
            MessageBox.Show(msgError.PublicErrorDc, "Wait State")
        End If
    End Function

    ''' <summary>
    ''' After a family refresh the view rebinds and both message areas are cleared; no new snapshot
    ''' is taken.
    ''' </summary>
    Protected Overrides Sub OnRefreshFamily()
        View.BindData()
        ClearErrorDisplay()
        ClearFoodBenefitsAlerts()
    End Sub
#End Region

    Public Sub ClearErrorDisplay()
        MyBase.ClearSystemMessages()
    End Sub

    Public Function GetFoodRuleService() As IFoodRuleService
        Return _foodRuleService
    End Function

    ''' <summary>
    ''' Creates a package for the participant and attaches the food rule service before its DataSets
    ''' are built from an empty item list. Setting _allowProrateAll makes the next SyncFoodDatasets
    ''' reprorate the whole new package through ParseRxDataset.
    ''' </summary>
    Public Function CreateParticipantRX(ByVal ParticipantID As Guid) As cParticipantRX
        Dim rx As New cParticipantRX(ParticipantID)
        rx.FoodRuleService = _foodRuleService
        Dim listPackages As ClientList(Of cFIFoodItem) = Nothing
        rx.CreateRXFoodPackageDataSets(listPackages)

        _allowProrateAll = True
        Return rx
    End Function

    ''' <summary>
    ''' Looks the container up by ID among the category's active containers; an unknown ID, or the
    ''' ID of the blank placeholder, returns False.
    ''' </summary>
    Public Function FoodItemCanDirect(ByVal CategoryID As Guid, ByVal PContID As Guid, ByVal EffectiveBegDt As Date) As Boolean
        Dim PC As cProdContainerReadOnly = Nothing
        PC = DescriptionActiveList(CategoryID, EffectiveBegDt, False).Where(Function(prodcontainer) prodcontainer.ID = PContID).FirstOrDefault()
        Return (Not PC Is Nothing AndAlso PC.DirectShipCandidateIn)
    End Function

    ''' <summary>
    ''' Returns the container size code, or an empty string when the container is not active for
    ''' that category.
    ''' </summary>
    Public Function FoodItemContainerSize(ByVal CategoryID As Guid, ByVal PContID As Guid, ByVal EffectiveBegDt As Date) As String
        FoodItemContainerSize = String.Empty
        Dim PC As cProdContainerReadOnly = Nothing
        PC = DescriptionActiveList(CategoryID, EffectiveBegDt, False).Where(Function(prodcontainer) prodcontainer.ID = PContID).FirstOrDefault()
        If Not PC Is Nothing Then
            Return PC.ContainerSizeCd.ToString()
        End If
    End Function

    ''' <summary>
    ''' True only when the category is active on the date and CashValueVoucherIn is set and True; a
    ''' null flag counts as False.
    ''' </summary>
    Public Function FoodItemCVV(ByVal CategoryID As Guid, ByVal EffectiveBegDt As Date) As Boolean

        ' we want to display the IsCashValueVoucher for the first available active category from the returned sorted food Category list.
        FoodItemCVV = False
        Dim FC As cFoodCategoryReadOnly = Nothing
        FC = CType(FoodCategoryActiveList(EffectiveBegDt, False), ClientList(Of cFoodCategoryReadOnly)).Where(Function(category) category.ID = CategoryID).FirstOrDefault()
        If Not FC Is Nothing Then
            Return (FC.CashValueVoucherIn.HasValue AndAlso FC.CashValueVoucherIn.Value)
        End If
    End Function

    ''' <summary>
    ''' A row needs special-diet handling when its category number is 31 or 41, when it is 21 and
    ''' IsNonContractFood finds the item without a current rebate, or when the package is special
    ''' diet and the category is a formula category. Example: a category 21 item with a rebate in
    ''' effect returns False unless SpecialDietIn is set and FormulaIn is True. A category not
    ''' active on the date returns False.
    ''' </summary>
    Public Function FoodItemSpecialDiet(ByVal CategoryID As Guid, ByVal ItemID As Guid, ByVal EffectiveDate As DateTimeOffset, SpecialDietIn As Boolean) As Boolean
        FoodItemSpecialDiet = False
        Dim FC As cFoodCategoryReadOnly = Nothing
        FC = CType(FoodCategoryActiveList(EffectiveDate.Date, False), ClientList(Of cFoodCategoryReadOnly)).Where(Function(Item) Item.ID = CategoryID).FirstOrDefault()
        If Not FC Is Nothing Then
            FoodItemSpecialDiet = ((FC.CategoryNr = 31 OrElse FC.CategoryNr = 41) OrElse ((FC.CategoryNr = 21 AndAlso IsNonContractFood(CategoryID, ItemID, EffectiveDate)) OrElse (SpecialDietIn AndAlso FC.FormulaIn)))
        End If
    End Function

    ''' <summary>
    ''' Only containers of formula or medical-food categories can be non-contract. An empty item ID,
    ''' a container missing from DescriptionList, and a product without a matching category all
    ''' return False.
    ''' </summary>
    Private Function IsNonContractFood(ByVal categoryID As Guid, ByVal itemID As Guid, ByVal effectiveDate As DateTimeOffset) As Boolean
        IsNonContractFood = False
        'determined by all formula that has an UPC/Rebate rate
        If Not itemID = Guid.Empty Then
            Dim container As cProdContainerReadOnly = DescriptionList.Where(Function(prodContainer) prodContainer.FoodCategoryID = categoryID AndAlso prodContainer.ID = itemID).FirstOrDefault
            Dim category As cFoodCategoryReadOnly = Nothing
            If Not container Is Nothing Then
                Dim Prod As cProductReadOnly = ProductItem(container.Prod_ID)
                If Not Prod Is Nothing Then
                    category = FoodCategoryList.Where(Function(fc) fc.ID = Prod.FC_ID).FirstOrDefault
                End If
            End If
            If Not category Is Nothing Then
                If category.FormulaIn OrElse (category.MedicalFoodIn.HasValue AndAlso category.MedicalFoodIn.Value) Then
                    ' EBT mode starts from True and then examines each detail product active on
                    ' the current package's begin date. A UPC rebate covering that date sets
                    ' False; one that does not cover it sets True and stops the loop. Detail
                    ' products without a current rebate leave the value unchanged, so with no
                    ' rebates at all the result stays True. Example: two active detail products,
                    ' the first with no rebate and the second with a covering one, end at False.
                    If EBTMode Then
                        IsNonContractFood = True
                        'EBT, get UPC rebate in effect for the first API date
                        Dim listDetailProducts As ClientList(Of cDetailProductReadOnly) = _foodRuleService.GetDetailProducts(container.ID, False, False)
                        ' The date comes from the view's current package, not from the
                        ' effectiveDate argument, so in EBT mode the view must have a current
                        ' package.
                        Dim firstAPI = View.CurrentParticipantRX.EffectiveBegDt.Date
                        Dim listDPs = From DP As cDetailProductReadOnly In listDetailProducts Where DP.EffectiveDt <= firstAPI AndAlso DP.EndDt >= firstAPI
                        If Not listDPs Is Nothing AndAlso listDPs.Count > 0 Then
                            For Each dp As cDetailProductReadOnly In listDPs
                                Dim upc As cUPCRebateRateRO = CurrentUPCRebate(dp, firstAPI)
                                If Not upc Is Nothing Then
                                    If upc.EndDt.HasValue Then
                                        If upc.EffectiveDt.Value.Date <= firstAPI AndAlso upc.EndDt.Value.Date >= firstAPI Then
                                            IsNonContractFood = False
                                        Else
                                            IsNonContractFood = True
                                            Exit For
                                        End If
                                    Else
                                        If upc.EffectiveDt.Value.Date <= firstAPI Then
                                            IsNonContractFood = False
                                        Else
                                            IsNonContractFood = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If

                    Else
                        'FI, get FI rebate in effect for the first API date
                        Dim fi As cFIRebateRateRO = CurrentFIRebate(container)
                        ' FI mode takes the rebate that CurrentFIRebate picked for the package
                        ' begin date and then tests it against the effectiveDate argument. No
                        ' rebate, or one that does not cover that date, means non-contract.
                        If Not fi Is Nothing Then
                            If fi.EndDt.HasValue Then
                                If fi.EffectiveDt.Value.Date <= effectiveDate.Date AndAlso fi.EndDt.Value.Date >= effectiveDate.Date Then
                                    IsNonContractFood = False
                                Else
                                    IsNonContractFood = True
                                End If
                            Else
                                If fi.EffectiveDt.Value.Date <= effectiveDate.Date Then
                                    IsNonContractFood = False
                                Else
                                    IsNonContractFood = True
                                End If
                            End If
                        Else
                            IsNonContractFood = True
                        End If
                    End If

                End If
            End If
        End If
        Return IsNonContractFood
    End Function

    ''' <summary>
    ''' Walks every FI rebate and keeps the last one whose range covers the view's current package
    ''' begin date, so with overlapping ranges the list order decides. A null EffectiveDt skips the
    ''' rate, and a null EndDt counts as open-ended.
    ''' </summary>
    Private Function CurrentFIRebate(ProdContainer As cProdContainerReadOnly) As cFIRebateRateRO
        CurrentFIRebate = Nothing
        For Each fi As cFIRebateRateRO In ProdContainer.cFIRebateRateROList
            If Not fi.EffectiveDt Is Nothing AndAlso fi.EffectiveDt.Value.Date <= View.CurrentParticipantRX.EffectiveBegDt.Date AndAlso (fi.EndDt Is Nothing OrElse (Not fi.EndDt Is Nothing AndAlso fi.EndDt.Value.Date >= View.CurrentParticipantRX.EffectiveBegDt.Date)) Then
                'this to loop all the fi records and get the rebate which in effect from the first available package
                CurrentFIRebate = fi
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the first UPC rebate in list order that covers the date, whereas CurrentFIRebate
    ''' keeps the last match. Null start dates are skipped and null end dates are open-ended.
    ''' </summary>
    Private Function CurrentUPCRebate(ByVal DetailProd As cDetailProductReadOnly, ByVal EffectiveDt As DateTime) As cUPCRebateRateRO
        Return (From upc As cUPCRebateRateRO In DetailProd.cUPCRebateRateROList Where upc.EffectiveDt IsNot Nothing AndAlso upc.EffectiveDt.Value.Date <= EffectiveDt AndAlso If(upc.EndDt Is Nothing, True, upc.EndDt.Value.Date >= EffectiveDt)).FirstOrDefault
    End Function

    ''' <summary>
    ''' Makes the given package the data module's current package, which DocumentIDNrList then
    ''' reads.
    ''' </summary>
    Public Sub CurrentParticipantRX(ByRef partRX As cParticipantRX)
        _datamodule.CurrentParticipantRx = partRX
    End Sub

    ''' <summary>
    ''' Raises the documentation pop-up event first, then refreshes the family's medical
    ''' documentation alerts.
    ''' </summary>
    Public Sub DocumentPopup(ByVal level As Boolean)
        RaiseEvent LoadFPDocumentationPopUp(Me, New TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean)(level))

        UpdateFamilyAlerts(FamilyAlertUpdateData.UpdateMedicalDocumentation)

    End Sub

    ''' <summary>
    ''' Retrieve the Profile Fall Back needed right now
    ''' </summary>
    ''' <param name="age">Participant Age</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckForProfileFallback(ByVal age As Integer, ByVal rx As cParticipantRX) As Integer?
        ' Returns a fallback only when the Food.Profile.Fallback parameter is YES, the package is
        ' special diet, and no food item has a category number outside 21, 31 and 41; a package
        ' with no items passes that test. Example: items of categories 21 and 31 qualify, but a
        ' single item of category 50 makes the result Nothing. The fallback pair is used only when
        ' both parts are zero or more, and its second part is returned.
        CheckForProfileFallback = Nothing
        If ProfileFallbackNeeded AndAlso rx.SpecialDietIn Then
            Dim nonFormulas = From f As cFIFoodItem In rx.FIFoodItem _
                            Where f.CategoryNr <> 21 _
                                AndAlso Not f.CategoryNr = 31 _
                                AndAlso Not f.CategoryNr = 41
            If nonFormulas Is Nothing OrElse nonFormulas.FirstOrDefault Is Nothing Then
                Dim fallback = _profileFallbackService.GetProfileFallback(age)
                If fallback.Item1 >= 0 And fallback.Item2 >= 0 Then
                    CheckForProfileFallback = fallback.Item2
                End If
            End If
        End If
    End Function

    Public Function GetParticipantProfileID(ByVal rx As cParticipantRX, ByVal startDate As Date, ByVal endDate As Date)
        Return New Guid()
    End Function

    ''' <summary>
    ''' Finds the profile for the package's issuance window. The participant type is the latest one
    ''' by the window's end, falling back to the current type, and the BF level date is the later of
    ''' the window start and that type's recorded date. The result is Guid.Empty when the food rule
    ''' service finds no profile.
    ''' </summary>
    Public Function GetParticipantProfileID(RX As cParticipantRX) As Guid

        GetParticipantProfileID = Nothing
        Dim sdate, edate As Date
        Dim agemonths As Nullable(Of Byte)
        Dim currentProfile As cPProfileReadOnly
        Dim currentPart As cParticipant = _datamodule.CurrentParticipant
        Dim ptype As String = String.Empty
        _datamodule.DetermineIssuanceDates(RX.EffectiveBegDt.DateTime, sdate, edate)
        Dim bfLevelDate = sdate
        ' Captured before the BF level date can move, so the age below is always measured at the
        ' window start.
        Dim bdate As Date = bfLevelDate
        Dim bfType As cParticipantType = currentPart.GetLatestParticipantType(edate)
        If bfType Is Nothing Then
            bfType = currentPart.CurrentParticipantType
        End If
        ptype = bfType.ParticipantTypeCD.Trim
        If bfType.RecordedDt.Date > bfLevelDate.Date Then
            bfLevelDate = bfType.RecordedDt.DateTime
        End If
        If ptype.Equals("I") OrElse ptype.Equals("C") Then
            If _datamodule.CurrentParticipant.BirthDtDate.HasValue Then
                Dim bd As Date = _datamodule.CurrentParticipant.BirthDtDate.Value
                Dim ageInternal As Integer = _datamodule.CurrentParticipant.CalculateAgeInMonths(bd, bdate)
                If ageInternal < 0 Then
                    ageInternal = 0
                    bfLevelDate = Date.Today
                End If
                If ageInternal <= Byte.MaxValue AndAlso ageInternal >= 0 Then
                    agemonths = Convert.ToByte(ageInternal)
                    If agemonths.Value >= 12 And ptype.Equals("I") Then
                        ptype = "C"
                    End If
                End If
            End If
        End If
        Dim bflevel As String = String.Empty
        ' Type C never gets a BF level; every other type asks the participant for its level over
        ' the window.
        If Not ptype.Trim = "C" Then
            bflevel = _datamodule.CurrentParticipant.GetBFLevel(bfLevelDate, sdate, edate)
        End If
        Dim multicheck As Boolean = False
        ' Only types B and P pass the participant's multiples flag; all other types look up with
        ' False.
        Select Case ptype.Trim
            Case "B"
                multicheck = Datamodule.CurrentParticipant.Multiples()

            Case "P"
                multicheck = Datamodule.CurrentParticipant.Multiples()
        End Select
        currentProfile = _foodRuleService.GetParticipantProfile(ptype, bflevel, RX.SpecialDietIn, multicheck, agemonths)
        If Not currentProfile Is Nothing Then
            Return currentProfile.ID
        End If
    End Function

    Public Function GetParticipantProfile(ByVal id As Guid) As cPProfileReadOnly
        GetParticipantProfile = _foodRuleService.GetParticipantProfile(id)
    End Function

    Public Function GetAgeForProfileFallback(ByVal age As Byte) As (Integer, Integer)
        Return _profileFallbackService.GetProfileFallback(age)
    End Function

    ''' <summary>
    ''' Keeps the first returned model at the top and sorts the rest by DisplaySeqNr. Example: [A,
    ''' C(3), B(1)] becomes [A, B, C]. Lists with zero or one item are returned as fetched.
    ''' </summary>
    Public Function ModelRXList(ByVal PartProfileID As Guid) As ClientList(Of cModelForProfile)
        ModelRXList = _foodRuleService.GetModelRxsForProfile(PartProfileID, False, True)
        If Not ModelRXList Is Nothing AndAlso ModelRXList.Count > 1 Then
            Dim itemAttachModelIncluded = ModelRXList.Item(0)
            ModelRXList.RemoveAt(0)
            ModelRXList.SortList("DisplaySeqNr", ListSortDirection.Ascending)
            ModelRXList.Insert(0, itemAttachModelIncluded)
        End If
    End Function

    ''' <summary>
    ''' Fetches the models for the current package's begin date, or for today when the view has no
    ''' package, then applies the same first-item-stays ordering. With a current package, models
    ''' whose EndDt is before that date are dropped, while one ending on that date is kept.
    ''' </summary>
    Public Function ModelRXActiveList(ByVal PartProfileID As Guid) As ClientList(Of cModelForProfile)
        Dim allList As ClientList(Of cModelForProfile)
        Dim rList As New ClientList(Of cModelForProfile)
        allList = _foodRuleService.GetModelRxsForProfile(PartProfileID, If(View.CurrentParticipantRX Is Nothing, Date.Today, View.CurrentParticipantRX.EffectiveBegDtToUse.Date), True)
        If Not allList Is Nothing AndAlso allList.Count > 1 Then
            Dim itemAttachModelIncluded = allList.Item(0)
            allList.RemoveAt(0)
            allList.SortList("DisplaySeqNr", ListSortDirection.Ascending)
            allList.Insert(0, itemAttachModelIncluded)
        End If

        ' Remove verify entries if EndDt is older than current API date
        If Not Me.View.CurrentParticipantRX Is Nothing Then
            For Each m As cModelForProfile In allList
                If m.EndDt.Date >= View.CurrentParticipantRX.EffectiveBegDtToUse.Date Then
                    rList.Add(m)
                End If
            Next
            ModelRXActiveList = rList
        Else
            ModelRXActiveList = allList
        End If

    End Function

    ''' <summary>
    ''' Proposes a start date for a new package: the day after the end date of the package with the
    ''' latest begin date, but never earlier than today. Example: if the latest package ends on day
    ''' 9 and today is day 5, the result is day 10; if it ended on day 2, today is used. When that
    ''' package has no end date, or there are no packages, the current time is returned.
    ''' </summary>
    Public Function LastRxEndDate() As DateTimeOffset
        LastRxEndDate = DateTimeOffset.Now

        Dim rows As New SortedList(Of Date, cParticipantRX)

        Dim prX As cParticipantRX

        Dim i As Integer

        'create a sorted list of participant RX's
        For Each prX In _datamodule.CurrentParticipant.cParticipantRXList
            ' Duplicate-flagged packages are ignored, and when two packages share a begin date
            ' only the first one met is kept in the sorted list.
            If Not prX.DuplicateIn Then
                If rows.ContainsKey(prX.EffectiveBegDt.DateTime) Then 'if they effective start date value already in the sorted list

                    'if the current object has the same ID then we don't add it (i.e. a second update to the same prX)
                    If View.CurrentParticipantRX Is Nothing OrElse prX.Equals(View.CurrentParticipantRX) OrElse Not prX.EffectiveBegDt = View.CurrentParticipantRX.EffectiveBegDt Then
                        Continue For
                    End If
                Else
                    rows.Add(prX.EffectiveBegDt.DateTime, prX)
                End If
            End If
        Next

        'take the last row of the list
        i = rows.Count - 1
        ''Note we've changed the code from i >= 1 to i >=0 due to the situation that user creates a package with old effective date
        If i >= 0 Then
            ' SortedList keeps its keys ascending, so the last index holds the package with the
            ' latest begin date.
            If Not rows.Values(i).EffectiveEndDt Is Nothing Then 'if no end date on final one must not contain an end date ( it hasn't been analyzed yet for food.
                LastRxEndDate = rows.Values(i).EffectiveEndDt.Value.AddDays(1) 'add one day to last end date for a default start date for the next new package
                If LastRxEndDate.Date < DateTime.Now.Date Then 'default api date to today if the enddate of the last package was before today
                    LastRxEndDate = DateTimeOffset.Now
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Chains package end dates so each package ends the day before the next one begins and the
    ''' last one is open-ended. Example: begin dates on days 1, 15 and 20 give end dates of day 14,
    ''' day 19 and none.
    ''' </summary>
    Public Sub AdjustDates()

        Dim prX As cParticipantRX

        Dim i

        Dim rows As New SortedList(Of Date, cParticipantRX)

        Dim allDateOK As Boolean = True 'no dates changes

        'create a sorted list of participant RX's
        For Each prX In _datamodule.CurrentParticipant.cParticipantRXList
            If Not prX.DuplicateIn Then

                ' A second package on a date already in the list is dropped from the chain. When
                ' that clashing date is the date of the view's current package, or the clashing
                ' package is the current one, allDateOK turns False and no end dates are changed.
                If rows.ContainsKey(prX.EffectiveBegDtToUse.DateTime) Then 'if they effective start date value already in the sorted list

                    'if the current object has the same ID then we don't add it (i.e. a second update to the same prX) or to the same date (if asking for startdate override because current package
                    If Not View.CurrentParticipantRX Is Nothing AndAlso (prX.Equals(View.CurrentParticipantRX) OrElse prX.EffectiveBegDtToUse = View.CurrentParticipantRX.EffectiveBegDtToUse) Then
                        allDateOK = False
                    End If
                Else
                    rows.Add(prX.EffectiveBegDtToUse.DateTime, prX)
                End If
            End If
        Next

        If allDateOK Then

            i = 0
            ' The loop stops with i at the last index, which the open-ended assignment below
            ' relies on.
            While i < rows.Count - 1
                'a locked package keeps its end date when it already ends the day before the next package and that day is past
                Dim keepEndDate As Boolean? = (Not rows.Values(i).EditableIn AndAlso rows.Values(i + 1).EffectiveBegDtToUse.AddDays(-1).Date < DateTime.Today) AndAlso rows.Values(i).EffectiveEndDtToUse = rows.Values(i + 1).EffectiveBegDtToUse.AddDays(-1)

                ' Besides the locked-package rule, keeping the end date requires that an end date
                ' exists. Otherwise the end becomes the day before the next begin; if that is
                ' earlier than this package's own begin, as when both begin on the same date, the
                ' end is set to the next begin instead.
                If Not (keepEndDate.GetValueOrDefault() AndAlso rows.Values(i).EffectiveEndDtToUse.HasValue) Then
                    rows.Values(i).EffectiveEndDt = rows.Values(i + 1).EffectiveBegDtToUse.AddDays(-1)
                    If rows.Values(i).EffectiveEndDtToUse.Value.Date < rows.Values(i).EffectiveBegDtToUse.Date Then
                        rows.Values(i).EffectiveEndDt = rows.Values(i + 1).EffectiveBegDtToUse
                    End If
                End If
                i += 1
            End While

            ' With at least one package, the last one (at index i) loses its end date.
            If rows.Count > 0 Then
                rows.Values(i).EffectiveEndDt = Nothing 'last date
            End If

        End If

    End Sub

#Region "Product Method"

    ''' <summary>
    ''' Forces both date-dependent caches to rebuild for the new begin date. The returned lists are
    ''' not needed here; later lookups read the refreshed caches.
    ''' </summary>
    Friend Sub DateChanged(ByVal EffectiveBegDate As Date)
        Dim CatList As ClientList(Of cFoodCategoryReadOnly) = FoodCategoryActiveList(EffectiveBegDate, True)
        Dim containerList = AllActiveDescriptionList(EffectiveBegDate, True)
    End Sub
#End Region

#Region "Validate"

    ''' <summary>
    ''' Shows message 4826 with only an OK button, so the result is True once the user closes it
    ''' with OK.
    ''' </summary>
    Public Function WarnExclBF() As Boolean
        Return MessageBox.Show(Me.WorkItem.Services.Get(Of IErrorMessageService)().GetErrorMessage(4826).PublicErrorDc, "Food Available Date", MessageBoxButtons.OK, MessageBoxIcon.Exclamation).Equals(DialogResult.OK)

    End Function

    ''' <summary>
    ''' Validates a package and, optionally, one edited row. checkGlobal enables the package-wide
    ''' checks, foodItem enables the row checks, and View.PackageSize (3 full, 2 two-thirds, 1
    ''' one-third) selects the DataSet and limits several checks to the full view. Every problem
    ''' becomes a numbered WICValidationResult; some results only inform, while others clear one or
    ''' more validity flags.
    ''' </summary>
    Public Overloads Sub Validate(ByVal participantRX As cParticipantRX, ByVal foodItem As DataRowView, ByVal checkGlobal As Boolean)

        ' Results are collected here and shown together by DisplayErrorMessages at the end.
        Dim tempResults As ValidationResults = New ValidationResults
        _screenValid = True
        _packageValid = True
        _childValid = True
        _addRowsValid = True 'screen validation used to enable/disable the ADD Rows buttons

        Dim pkgDataset As DataSet = Nothing

        ' The package is given the food rule service when it lacks one, as CreateParticipantRX
        ' does for new packages.
        If Not participantRX Is Nothing AndAlso participantRX.FoodRuleService Is Nothing Then
            participantRX.FoodRuleService = _foodRuleService
        End If
        If Not participantRX Is Nothing Then

            ' Any other PackageSize leaves pkgDataset as Nothing.
            Select Case View.PackageSize
                Case 3
                    pkgDataset = participantRX.RxFoodPackage
                Case 2
                    pkgDataset = participantRX.TwoThirdRxFoodPackage
                Case 1
                    pkgDataset = participantRX.OneThirdRxFoodPackage
            End Select

        End If
        Dim container As cProdContainerReadOnly = Nothing
        Dim p As cProductReadOnly = Nothing

        If Not foodItem Is Nothing Then 'if they passed a food item as well

            ' The row's container is found by ItemID in the cached _allContainerDescList, which
            ' DescriptionList fills, and its product supplies the minimum and multiplier rules
            ' used further down.
            Dim map As New Hashtable 'container ID map
            map.Add("ID", foodItem("ItemID"))
            container = _allContainerDescList.FindFirstInTheList(map)
            p = _foodRuleService.GetProduct(container.Prod_ID)


        End If




        '--------------- Start validate current Package RX

        If checkGlobal AndAlso View.PackageSize = 3 AndAlso Not participantRX Is Nothing Then
            ' Full-view package checks: a begin date before today fails with 9025; otherwise, a
            ' begin date before the exclusive-BF first available food date fails with 4829.
            If participantRX.EffectiveBegDt.Date < Today.Date Then
                'if the begin date is less than the system date
                _screenValid = False
                _addRowsValid = False
                Dim fieldnames1 As New List(Of String)
                fieldnames1.Add("Effective Date")
                tempResults.AddResult(New WICValidationResult(fieldnames1, "9025", Me, "Food Package"))
            Else
                ' Passing True means a participant whose breastfeeding description is COMP also
                ' gets a date, not only one who may not receive a package.
                Dim firstAvailableFoodDate = ExclBFFirstAvailableFoodDate(_datamodule.CurrentParticipant, True) 'food date for first or complete with exclusive benefit fails
                If firstAvailableFoodDate.HasValue Then
                    If participantRX.EffectiveBegDt.Date < firstAvailableFoodDate.Value.Date Then
                        _screenValid = False
                        _addRowsValid = False
                        Dim fieldnames1 As New List(Of String)
                        tempResults.AddResult(New WICValidationResult(fieldnames1, "4829", Me, "Food Package"))
                    End If
                End If

            End If

            For Each rx As cParticipantRX In _datamodule.CurrentParticipant.cParticipantRXList

                ' Another non-duplicate package with the same ShortDate is a clash (10401) when
                ' that package is editable or when this one starts after today.
                If Not rx.DuplicateIn AndAlso Not Object.ReferenceEquals(participantRX, rx) AndAlso participantRX.ShortDate = rx.ShortDate Then

                    If rx.EditableIn Or participantRX.EffectiveBegDt.Date > Today.Date Then
                        _screenValid = False
                        _addRowsValid = False
                        Dim fieldnames1 As New List(Of String)
                        tempResults.AddResult(New WICValidationResult(fieldnames1, "10401", Me, "Food Package"))
                    End If

                End If

            Next

        End If

        'Validate for the RX, Is there a ProfileID chosen?
        If checkGlobal AndAlso View.PackageSize = 3 AndAlso Not participantRX Is Nothing Then
            'only validate if on the top level view
            If Not participantRX.PPro_ID.HasValue OrElse participantRX.PPro_ID.Value = Guid.Empty Then
                'profile not selected
                _screenValid = False
                ' Full view only: a package without a profile ID, or with an empty one, fails 4800
                ' and marks the package invalid.
                _packageValid = False
                Dim fieldnames1 As New List(Of String)
                tempResults.AddResult(New WICValidationResult(fieldnames1, "4800", Me, "Food Package"))
            End If
        End If

        'Validate for the RX, is there a foodDoc selected if a formula is chosen?
        If checkGlobal AndAlso Not participantRX Is Nothing AndAlso participantRX.SpecialDietIn Then
            ' A special-diet package needs at least one attached medical document.
            If participantRX.cMedicalDocumentationList.Count <= 0 Then
                'no medical documentation
                _screenValid = False
                _addRowsValid = False
                Dim fieldnames1 As New List(Of String)
                fieldnames1.Add("Medical Documentation")
                tempResults.AddResult(New WICValidationResult(fieldnames1, "9001", Me, "Food Package"))
            End If
        End If

        'Validate the participantRX has the self reporting details entered
        If checkGlobal AndAlso View.PackageSize = 3 AndAlso Not participantRX Is Nothing AndAlso participantRX.SelfReportingIn Then
            'only validate if on the top level view
            If String.IsNullOrEmpty(participantRX.SelfReportingDetail) OrElse String.IsNullOrEmpty(participantRX.SelfReportingDetail.Trim) Then
                'no self reporting details
                _screenValid = False
                ' Self reporting needs details that are not blank after trimming.
                _addRowsValid = False
                Dim fieldnames1 As New List(Of String)
                fieldnames1.Add("Details")
                tempResults.AddResult(New WICValidationResult(fieldnames1, "9001", Me, "Food Package"))
            End If
        End If

        'Food Package Datatset exists but has no rows in it (a delete has occurred)
        If checkGlobal AndAlso Not participantRX Is Nothing Then
            ' Rows.Count includes rows marked Deleted, so this check fires only when the table
            ' holds no rows at all. A non-empty package for a participant whose breastfeeding
            ' description equals the COMP description in code list 34 fails 10412 when the package
            ' contains formula.
            If pkgDataset.Tables(0).Rows.Count = 0 Then
                'no food package or no items in the package
                _screenValid = False
                _packageValid = False
                Dim fieldnames1 As New List(Of String)
                fieldnames1.Add("At Least One Food Item")
                tempResults.AddResult(New WICValidationResult(fieldnames1, "9001", Me, "Food Package"))
            ElseIf _datamodule.CurrentParticipant.BreastfeedingDescription = _codeService.GetCodeDescription(34, "COMP") AndAlso participantRX.HasFormula Then
                'The participant that chooses a formula "comp" package, disallow comp package when the current package has formula food
                _screenValid = False
                _packageValid = False
                Dim fieldnames1 As New List(Of String)
                tempResults.AddResult(New WICValidationResult(fieldnames1, "10412", Me, "Food Package"))
            End If
        End If

        If View.PackageSize = 3 AndAlso Not foodItem Is Nothing Then
            ' Row checks run in the full view only. A category and an item must both be chosen,
            ' and the field label for the item depends on EBTMode.
            If Guid.Empty.Equals(foodItem("CategoryID")) Then
                'category not entered
                _childValid = False
                Dim fieldnames2 As New List(Of String)
                fieldnames2.Add("Category")
                tempResults.AddResult(New WICValidationResult(fieldnames2, "9001", Me, "Food Package"))
            End If

        End If
        If View.PackageSize = 3 AndAlso Not foodItem Is Nothing Then
            If Guid.Empty.Equals(foodItem("ItemID")) Then
                'item not entered
                _childValid = False
                Dim fieldnames2 As New List(Of String)
                If EBTMode Then
                    fieldnames2.Add("Sub Category")
                Else
                    fieldnames2.Add("Item Description")
                End If
                tempResults.AddResult(New WICValidationResult(fieldnames2, "9001", Me, "Food Package"))
            End If
        End If

        ' Compares the edited row with each other non-deleted row that has the same category and
        ' item. Such duplicates pass only when the container has CombineAverageIn set, both months
        ' are filled, neither is "ALL" and they differ; the first true Case decides. Example:
        ' months "1" and "2" under a combining container pass, while "1" and "ALL" fail with
        ' 10402.
        If View.PackageSize = 3 AndAlso Not foodItem Is Nothing Then
            For Each row As DataRow In foodItem.Row.Table.Rows

                If row.RowState <> DataRowState.Deleted AndAlso Not Object.ReferenceEquals(foodItem.Row, row) Then 'compare them
                    If row("CategoryID").Equals(foodItem("CategoryID")) Then 'if same category
                        If row("ItemID").Equals(foodItem("ItemID")) Then 'if same foodItem
                            'Compare month now
                            Dim errorOnMonth As Boolean = False
                            Select Case True
                                ' container is the one found for the edited row, so the edited
                                ' row's container rule decides for both rows.
                                Case Not container.CombineAverageIn
                                    errorOnMonth = True
                                Case DBNull.Value.Equals(foodItem("Month"))
                                    errorOnMonth = True
                                Case DBNull.Value.Equals(row("Month"))
                                    errorOnMonth = True
                                Case foodItem("Month").trim = "ALL"
                                    errorOnMonth = True
                                Case row("Month").trim = "ALL"
                                    errorOnMonth = True
                                Case foodItem("Month").trim = row("Month").trim
                                    errorOnMonth = True
                            End Select
                            If errorOnMonth Then
                                _childValid = False
                                _screenValid = False
                                _packageValid = False
                                Dim fieldnames1 As New List(Of String) 'throw a duplicate value error
                                tempResults.AddResult(New WICValidationResult(fieldnames1, "10402", Me, "Food Package"))
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' String.Empty.Equals is False for DBNull, so only an explicitly empty month is flagged
        ' here.
        If View.PackageSize = 3 AndAlso Not foodItem Is Nothing AndAlso String.Empty.Equals(foodItem("Month")) Then
            'month not entered !! 
            _childValid = False
            Dim fieldnames2 As New List(Of String)
            fieldnames2.Add("Month")
            tempResults.AddResult(New WICValidationResult(fieldnames2, "9001", Me, "Food Package"))
        End If
        ' A row that has a category but no medical document fails 9003 when FoodItemSpecialDiet
        ' says the row needs one.
        If View.PackageSize = 3 AndAlso Not (foodItem Is Nothing Or participantRX Is Nothing) Then
            If Guid.Empty.Equals(foodItem("MedDocID")) Then
                If Not Guid.Empty.Equals(foodItem("CategoryID")) Then
                    If FoodItemSpecialDiet(foodItem("CategoryID"), foodItem("ItemID"), participantRX.EffectiveBegDt, participantRX.SpecialDietIn) Then
                        'the food doc must be shown
                        _childValid = False
                        Dim fieldnames2 As New List(Of String)
                        fieldnames2.Add("Doc ID")
                        fieldnames2.Add("Special Diet is selected and Category 21, 31, or 41")
                        tempResults.AddResult(New WICValidationResult(fieldnames2, "9003", Me, "Food Package"))
                    End If
                End If
            End If
        End If


        'Validate FullFormula package and Returned Formula package
        If checkGlobal AndAlso Not _datamodule.CurrentParticipant Is Nothing AndAlso Not participantRX Is Nothing Then
            ' Package-wide formula check over the first issuance window: when
            ' IsMomBFLevelFullFOrmula holds, 10431 is added without clearing any flag and
            ' FullFormulaPackage is set; otherwise FullFormulaPackage is cleared.
            Dim NewFirstStartDate As Date = Date.MinValue
            Dim NewFirstEndDate As Date = Date.MinValue
            _datamodule.DetermineIssuanceDates(participantRX.EffectiveBegDt.DateTime, NewFirstStartDate, NewFirstEndDate)
            If _datamodule.CurrentParticipant.IsMomBFLevelFullFOrmula(participantRX, NewFirstStartDate, NewFirstEndDate) Then
                tempResults.AddResult(New WICValidationResult(New List(Of String), "10431", Me, "Food Package"))
                participantRX.FullFormulaPackage = True
            Else
                participantRX.FullFormulaPackage = False
            End If
            'here extended the alert item to the part header data until the view is closing
            _datamodule.DetermineIssuanceDates(participantRX.EffectiveBegDt.DateTime, NewFirstStartDate, NewFirstEndDate)

            participantRX.OutOfRangePackage = False
            ' With OutOfRangePackage forced to False, NoFoodBenefits ends up equal to
            ' FullFormulaPackage.
            participantRX.NoFoodBenefits = participantRX.OutOfRangePackage OrElse participantRX.FullFormulaPackage
            'move update family alerts outside the check of global validation
            UpdateFamilyAlerts(FamilyAlertUpdateData.UpdateMedicalDocumentation)

            'show error user that they obtained the returned formula when the current package is : "DO NOT REISSUE, TRANSFERRED, WITHDRAWN, INACTIVE or PENDING"
            Dim recentStatus As cParticipantStatus = _datamodule.CurrentParticipant.MostRecentParticipantStatus
            If Not recentStatus Is Nothing Then
                Select Case recentStatus.WICStatusCd.Trim
                    Case "D", "T", "W", "I", "P"
                        Dim argList As New List(Of String)
                        argList.Add("Participant's")
                        argList.Add(recentStatus.Status)
                        tempResults.AddResult(New WICValidationResult(argList, "10437", Me, "Returned Formula"))
                End Select
            End If
        End If
        ' In EBT mode the edited row's quantity is read from F1, and the product rules below apply
        ' only when that quantity is non-zero and the product is known.
        If EBTMode Then
            If Not foodItem Is Nothing Then
                'validate people go for this package!
                If Not DBNull.Value.Equals(foodItem("F1")) Then 'if item quantity has a value
                    If Not foodItem("F1") = 0 Then
                        If Not p Is Nothing Then 'no product for an AIF food
                            Dim curf1 As Decimal = foodItem("F1")
                            ' Minimum and multiplier checks: with a minimum of 2, a quantity of 1
                            ' fails 4819; with a multiplier of 3, a quantity of 4 fails 4821
                            ' because 4 Mod 3 is 1. Multipliers of 1 or less are not checked.
                            If curf1 < p.MinimumIssuanceNr Then
                                _childValid = False
                                Dim fieldnames3 As New List(Of String)
                                fieldnames3.Add(p.MinimumIssuanceNr.ToString)
                                fieldnames3.Add(foodItem("CategoryDescription") & " / " & foodItem("ItemDescription"))
                                tempResults.AddResult(New WICValidationResult(fieldnames3, "4819", Me, "Food Package"))

                            End If
                            If p.MultiplierIssuanceNr.HasValue Then
                                If p.MultiplierIssuanceNr.Value > 1 Then
                                    If curf1 Mod p.MultiplierIssuanceNr.Value <> 0 Then
                                        _childValid = False
                                        Dim fieldnames3 As New List(Of String)
                                        fieldnames3.Add(p.MultiplierIssuanceNr.Value.ToString)
                                        fieldnames3.Add(foodItem("CategoryDescription") & " / " & foodItem("ItemDescription"))
                                        tempResults.AddResult(New WICValidationResult(fieldnames3, "4821", Me, "Food Package"))
                                    End If
                                End If
                            End If
                            Select Case p.DecimalBasedIssuanceCd

                                ' QRTR allows quarter units: 1.25 times 4 is 5.00 and passes,
                                ' while 1.3 times 4 is 5.2 and fails 31043. The comparison works
                                ' on two decimals, so 1.2501 also passes.
                                Case "QRTR"
                                    If Math.Round(curf1 * 4, 2) <> Math.Round(curf1 * 4, 0) Then
                                        _childValid = False
                                        Dim fieldnames3 As New List(Of String)
                                        fieldnames3.Add("Qty")
                                        fieldnames3.Add(curf1.ToString("##0.00"))
                                        fieldnames3.Add("Quarter")
                                        tempResults.AddResult(New WICValidationResult(fieldnames3, "31043", Me, "Food Package"))
                                    End If

                                ' HALF allows half units: 1.5 times 2 is 3.0 and passes, while
                                ' 1.25 times 2 is 2.5 and fails.
                                Case "HALF"
                                    If Math.Round(curf1 * 2, 1) <> Math.Round(curf1 * 2, 0) Then
                                        _childValid = False
                                        Dim fieldnames3 As New List(Of String)
                                        fieldnames3.Add("Qty")
                                        fieldnames3.Add(curf1.ToString("##0.0"))
                                        fieldnames3.Add("Half")
                                        tempResults.AddResult(New WICValidationResult(fieldnames3, "31043", Me, "Food Package"))
                                    End If


                            End Select
                        End If

                    End If

                    ' When the edited row's F1 is not null, the number of non-deleted rows is
                    ' checked against MaxFoodLines, and a higher count fails 10406.
                    Dim foodRows As Integer = 0 'current food row count
                    For z As Integer = 0 To pkgDataset.Tables(0).Rows.Count - 1
                        If pkgDataset.Tables(0).Rows(z).RowState <> DataRowState.Deleted Then
                            foodRows += 1  'increment the actual number of food rows                      
                        End If
                    Next

                    If foodRows > MaxFoodLines Then 'old prorate package row 25!!!
                        _screenValid = False
                        _packageValid = False
                        Dim fieldnames1 As New List(Of String)
                        fieldnames1.Add("Package")
                        tempResults.AddResult(New WICValidationResult(fieldnames1, "10406", Me, "Food Package"))
                    End If
                End If
            End If

            'each food item has no issuance quantity entered
            If Not participantRX Is Nothing AndAlso pkgDataset.Tables(0).Rows.Count > 0 Then
                'if we have one column we must look at it
                For Each col As DataColumn In pkgDataset.Tables(0).Columns
                    ' Only the first column whose name starts with F is examined, because of the
                    ' Exit For. If none of its values is positive, 10405 is added and the screen
                    ' is marked invalid, but the package flag is left alone.
                    If col.ColumnName.Substring(0, 1) = "F" Then
                        'only checking the qty column(s)
                        Dim count1 As Integer = 0
                        Dim foodRows As Integer = 0 'current food row count
                        Dim colSum As Decimal = 0
                        While count1 < pkgDataset.Tables(0).Rows.Count
                            If pkgDataset.Tables(0).Rows(count1).RowState <> DataRowState.Deleted Then
                                If Not DBNull.Value.Equals(pkgDataset.Tables(0).Rows(count1)(col.ColumnName)) Then
                                    Dim testVal As Decimal = pkgDataset.Tables(0).Rows(count1)(col.ColumnName)
                                    If testVal > 0 Then  'test for a zero amount for no benefit qty
                                        colSum += testVal
                                        foodRows += 1  'increment the actual number of food rows                            
                                    End If
                                End If
                            End If
                            count1 += 1
                        End While

                        If colSum = 0 Then 'count just one time but if we want to list any zero issuance food item then we can through an error message with each food item
                            'display does not contain food description for unknow reason
                            _screenValid = False
                            Dim fieldnames1 As New List(Of String)
                            fieldnames1.Add("Qty")
                            tempResults.AddResult(New WICValidationResult(fieldnames1, "10405", Me, "Food Package"))
                        End If
                        Exit For
                    End If
                Next
            End If
        Else

            ' FI packages spread quantities over columns named F plus a digit. For the edited row,
            ' each positive value is checked against the product's minimum (4820) and multiplier
            ' (4822), and the column label is rewritten, so F3 appears as FI3.
            Dim fiColumnCount As Integer = 0
            If Not foodItem Is Nothing Then
                For Each column As DataColumn In foodItem.Row.Table.Columns
                    If column.ColumnName.Substring(0, 1) = "F" Then

                        If IsNumeric(column.ColumnName.Substring(1, 1)) Then
                            fiColumnCount = fiColumnCount + 1
                            'only checking the qty column(s)
                            If Not p Is Nothing Then  'if they pass a product make sure all the values are >= to the minimum qty
                                If Not DBNull.Value.Equals(foodItem(column.ColumnName)) Then
                                    Dim testVal As Decimal = foodItem(column.ColumnName)
                                    If testVal > 0 And testVal < p.MinimumIssuanceNr Then
                                        _childValid = False
                                        Dim fieldnames2 As New List(Of String)
                                        fieldnames2.Add("FI" & column.ColumnName.Substring(1, column.ColumnName.Length - 1))
                                        fieldnames2.Add(p.MinimumIssuanceNr.ToString)
                                        fieldnames2.Add(foodItem("CategoryDescription") & " / " & foodItem("ItemDescription"))
                                        tempResults.AddResult(New WICValidationResult(fieldnames2, "4820", Me, "Food Package"))
                                    End If
                                    If p.MultiplierIssuanceNr.HasValue Then
                                        If p.MultiplierIssuanceNr.Value > 1 AndAlso testVal > 0 Then
                                            If testVal Mod p.MultiplierIssuanceNr.Value <> 0 Then
                                                _childValid = False
                                                Dim fieldnames3 As New List(Of String)
                                                fieldnames3.Add("FI" & column.ColumnName.Substring(1, column.ColumnName.Length - 1))
                                                fieldnames3.Add(p.MultiplierIssuanceNr.Value.ToString)
                                                fieldnames3.Add(foodItem("CategoryDescription") & " / " & foodItem("ItemDescription"))
                                                tempResults.AddResult(New WICValidationResult(fieldnames3, "4822", Me, "Food Package"))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

            End If

            ' Compares the F-plus-digit column count with the monthly limit. Without an edited row
            ' the count is still 0 at this point, because the package table is counted only
            ' further down.
            If fiColumnCount > MaxFIPerMonth Then
                _childValid = False
                Dim fieldnames2 As New List(Of String)
                tempResults.AddResult(New WICValidationResult(fieldnames2, "31012", Me, "Food Package"))
            End If

            If Not participantRX Is Nothing AndAlso pkgDataset.Tables(0).Rows.Count > 0 Then
                'if we have one column we must look at it

                For Each col As DataColumn In pkgDataset.Tables(0).Columns
                    ' Unlike the EBT branch, every F column is checked here. A column with no
                    ' positive quantity fails 10405, and a column with more positive rows than
                    ' MaxFoodLines fails 10406. Example: with a limit of 5, six positive rows in
                    ' F2 are reported as FI2.
                    If col.ColumnName.Substring(0, 1) = "F" Then
                        'only checking the qty column(s)
                        Dim count1 As Integer = 0
                        Dim foodRows As Integer = 0 'current food row count
                        Dim colSum As Decimal = 0
                        While count1 < pkgDataset.Tables(0).Rows.Count
                            If pkgDataset.Tables(0).Rows(count1).RowState <> DataRowState.Deleted Then
                                If Not DBNull.Value.Equals(pkgDataset.Tables(0).Rows(count1)(col.ColumnName)) Then
                                    Dim testVal As Decimal = pkgDataset.Tables(0).Rows(count1)(col.ColumnName)
                                    If testVal > 0 Then  'test for a zero amount for no benefit qty
                                        colSum += testVal
                                        foodRows += 1  'increment the actual number of food rows                            
                                    End If
                                End If
                            End If
                            count1 += 1
                        End While

                        If colSum = 0 Then 'count just one time but if we want to list any zero issuance food item then we can through an error message with each food item
                            'display does not contain food description for unknow reason
                            _screenValid = False
                            _packageValid = False
                            Dim fieldnames1 As New List(Of String)
                            fieldnames1.Add("FI" & col.ColumnName.Substring(1, col.ColumnName.Length - 1))
                            tempResults.AddResult(New WICValidationResult(fieldnames1, "10405", Me, "Food Package"))

                        End If

                        If foodRows > MaxFoodLines Then
                            _screenValid = False
                            _packageValid = False
                            Dim fieldnames1 As New List(Of String)
                            fieldnames1.Add("FI" & col.ColumnName.Substring(1, col.ColumnName.Length - 1))
                            tempResults.AddResult(New WICValidationResult(fieldnames1, "10406", Me, "Food Package"))
                        End If
                    End If
                Next

                Dim tbl As DataTable = pkgDataset.Tables(0)


                ' Without an edited row, the F-plus-digit columns are counted from the package
                ' table, which gives the direct-ship and CVV loops their column range.
                If foodItem Is Nothing Then
                    For Each columnx As DataColumn In tbl.Columns
                        If columnx.ColumnName.Substring(0, 1) = "F" Then
                            If IsNumeric(columnx.ColumnName.Substring(1, 1)) Then
                                fiColumnCount = fiColumnCount + 1
                            End If
                        End If
                    Next
                End If

                ' Direct-ship checks run only for package-wide validation when the system supports
                ' direct shipping. firstCol becomes the lowest positive column on the first direct
                ' row that has one; firstColD becomes the lowest positive column on any row that
                ' is neither direct nor CVV.
                If checkGlobal AndAlso SupportDirect Then

                    Dim firstCol As Integer = 0 'first non-empty direct-ship food column

                    Dim firstColD As Integer = 0 'first non-empty non-direct food column
                    For Each r As DataRow In tbl.Rows
                        If r.RowState <> DataRowState.Deleted Then
                            If r("Direct") = True AndAlso firstCol = 0 Then
                                Dim i As Integer = 1
                                While i < fiColumnCount + 1 AndAlso firstCol = 0  'get the first non-zero direct ship column value
                                    If Not DBNull.Value.Equals(r("F" & i.ToString)) Then
                                        ' Convert.ToInt16 rounds, so a quantity of 0.5 or less
                                        ' counts as zero in these column scans.
                                        If Convert.ToInt16(r("F" & i.ToString)) > 0 Then
                                            'we found the first non empty direct-ship food column
                                            firstCol = i
                                        End If
                                    End If
                                    i += 1
                                End While
                            End If
                            If firstCol > 0 Then Exit For 'found the first non zero direct-ship column
                        End If
                    Next

                    For Each r As DataRow In tbl.Rows
                        If r.RowState <> DataRowState.Deleted Then
                            If Not r("Direct") AndAlso Not r("CVV") Then
                                For i As Integer = 1 To fiColumnCount 'get the first non-zero non-direct ship food column (may be AIF)
                                    If Not DBNull.Value.Equals(r("F" & i.ToString)) Then
                                        If Convert.ToInt16(r("F" & i.ToString)) > 0 Then
                                            If firstColD = 0 Or i < firstColD Then
                                                'we found the first non-zero action column
                                                firstColD = i
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next

                    ' When a direct row is present: each direct row's firstCol quantity must equal
                    ' its Total and no other column on it may be positive (10407, reported once);
                    ' a regular row with a positive firstCol fails 10408 once; and a regular
                    ' column before firstCol fails 10419. Example: a direct row using only F3 and
                    ' a regular row using F1 give 10419, while a regular row using F3 gives 10408
                    ' instead.
                    If firstCol > 0 Then
                        Dim dsWithDirect As Boolean = False
                        Dim badDirectRow As Boolean = False
                        Dim foundFlag As Boolean = False
                        For Each r As DataRow In tbl.Rows
                            If r.RowState <> DataRowState.Deleted Then
                                If r("Direct") = True Then
                                    ' Example: a direct row with 2 in firstCol but a Total of 3
                                    ' fails.
                                    If Not DBNull.Value.Equals(r("F" & firstCol.ToString)) AndAlso Not r("F" & firstCol.ToString) = r("Total") AndAlso Not dsWithDirect Then
                                        'case 10407: Incorrect number of total diapers on row#ROWNo. Verify that the total diapers on this row is equal to the number of diapers indicated as Direct Ship.
                                        _screenValid = False
                                        _packageValid = False
                                        Dim fieldnames1 As New List(Of String)
                                        tempResults.AddResult(New WICValidationResult(fieldnames1, "10407", Me, "Food Package"))
                                        dsWithDirect = True
                                    End If

                                    If Not dsWithDirect Then

                                        For i As Integer = 1 To fiColumnCount 'any other non-zero column on a direct ship row

                                            If Not DBNull.Value.Equals(r("F" & i.ToString)) Then
                                                If Convert.ToInt16(r("F" & i.ToString)) > 0 Then
                                                    If i <> firstCol Then
                                                        _screenValid = False
                                                        _packageValid = False
                                                        Dim fieldnames1 As New List(Of String)
                                                        tempResults.AddResult(New WICValidationResult(fieldnames1, "10407", Me, "Food Package"))
                                                        dsWithDirect = True
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                Else 'not a direct item
                                    ' CVV rows count as regular rows for this sequencing test,
                                    ' although firstColD leaves them out.
                                    If Not DBNull.Value.Equals(r("F" & firstCol.ToString)) Then
                                        If Convert.ToInt16(r("F" & firstCol.ToString)) > 0 Then
                                            ' foundFlag limits this to a single 10408, however
                                            ' many regular rows use the column.
                                            If foundFlag = False Then
                                                _screenValid = False
                                                _packageValid = False
                                                'case 10408: Incorrect sequencing of direct ship item on Row xx
                                                Dim fieldnames1 As New List(Of String)
                                                fieldnames1.Add(firstCol.ToString)
                                                tempResults.AddResult(New WICValidationResult(fieldnames1, "10408", Me, "Food Package"))
                                                foundFlag = True
                                            End If
                                        End If
                                    End If

                                End If
                            End If

                        Next

                        If firstColD < firstCol And firstColD > 0 And Not badDirectRow Then

                            _screenValid = False
                            _packageValid = False
                            Dim fieldnames1 As New List(Of String)
                            fieldnames1.Add("The Direct Ship")
                            tempResults.AddResult(New WICValidationResult(fieldnames1, "10419", Me, "Food Package"))
                            badDirectRow = True

                        End If
                    End If

                End If

                ' The CVV checks run only when some non-deleted row is a CVV.
                Dim CheckCVV As Boolean = False
                For Each r As DataRow In tbl.Rows
                    If r.RowState <> DataRowState.Deleted Then
                        If r("CVV") = True Then

                            CheckCVV = True
                            Exit For
                        End If
                    End If
                Next

                If CheckCVV Then
                    Dim Fi As Integer = 1
                    Dim firstCol As Integer = 0 'first non-empty non-CVV column
                    Dim firstColCvv As Integer = 0 'column of the edited CVV item
                    Dim rowColCvv As Integer = 0 'column of a CVV item of the package

                    Dim badRow1 As Boolean = False
                    Dim badRow2 As Boolean = False

                    ' Fi runs from 1 to fiColumnCount, the number of F-plus-digit
                    ' columns in the package table.
                    While Fi < fiColumnCount + 1

                        ' For an edited CVV row, each column with a value above 1 fails 10410, and
                        ' firstColCvv ends as the highest column in which that row is positive.
                        If foodItem IsNot Nothing AndAlso foodItem("CVV") = True Then
                            If Not DBNull.Value.Equals(foodItem("F" & Fi.ToString)) Then
                                If Convert.ToInt16(foodItem("F" & Fi.ToString)) > 1 Then
                                    'Cash Value Vouchers (CVV) can only be issued in single units, please adjust the quantity of this item to 1.
                                    _childValid = False
                                    Dim fieldnames1 As New List(Of String)

                                    fieldnames1.Add("F" & Fi.ToString)
                                    tempResults.AddResult(New WICValidationResult(fieldnames1, "10410", Me, "Food Package"))
                                End If
                            End If
                            If Not DBNull.Value.Equals(foodItem("F" & Fi.ToString)) Then
                                If Convert.ToInt16(foodItem("F" & Fi.ToString)) > 0 Then 'an item with a quantity > 0
                                    firstColCvv = Fi 'then it is the cvv entry to check
                                End If
                            End If
                        End If

                        ' For each column, countFI_CVV counts every non-deleted row with any
                        ' non-null value, zeros included, so a CVV that shares a column with
                        ' another filled row fails 10409, reported once. rowColCvv records a
                        ' positive CVV column when the edited row is not a CVV, and firstCol
                        ' records the first column with a positive regular quantity.
                        Dim countFI_CVV As Integer = 0
                        Dim hasCvvInColumn As Boolean = False
                        For Each r As DataRow In tbl.Rows
                            If r.RowState <> DataRowState.Deleted Then
                                If Not DBNull.Value.Equals(r("F" & Fi.ToString)) Then
                                    If r("CVV") = True Then
                                        hasCvvInColumn = True
                                        If (foodItem Is Nothing OrElse Not foodItem("CVV") = True) AndAlso Convert.ToInt16(r("F" & Fi.ToString)) > 0 Then
                                            rowColCvv = Fi
                                        End If
                                    Else
                                        If Convert.ToInt16(r("F" & Fi.ToString)) > 0 AndAlso firstCol <= 0 Then
                                            firstCol = Fi
                                        End If
                                    End If
                                    countFI_CVV += 1
                                End If
                            End If
                        Next

                        If countFI_CVV > 1 And hasCvvInColumn And Not badRow1 Then
                            'case 10409: Participants can only receive one CVV per package. Verify that you are not assigning another Cash 
                            'Value Voucher (CVV) to this package.
                            _screenValid = False
                            _packageValid = False
                            Dim fieldnames1 As New List(Of String)
                            tempResults.AddResult(New WICValidationResult(fieldnames1, "10409", Me, "Food Package"))

                            'If we have multiple CVVs then we do not want to break out of the CVV loop but be done with the CVV validation
                            badRow1 = True

                        End If

                        ' A CVV column after the first regular column fails 10419, reported once.
                        ' Because this runs inside the column loop with the values found so far, a
                        ' regular item in F1 and a CVV in F2 are reported while column 2 is
                        ' processed.
                        If (firstColCvv > firstCol OrElse rowColCvv > firstCol) And firstCol > 0 And Not badRow2 Then
                            'case 10419: Incorrect sequencing of Cash Value Voucher on Row xx
                            _screenValid = False
                            _packageValid = False
                            Dim fieldnames1 As New List(Of String)
                            fieldnames1.Add("A Cash Value Voucher")
                            tempResults.AddResult(New WICValidationResult(fieldnames1, "10419", Me, "Food Package"))

                            badRow2 = True
                        End If

                        Fi += 1
                    End While

                End If
            End If
        End If


        ' Passing False limits the exclusive-BF rule to participants who may not receive a
        ' package. When today is on or after that date, 4827 is added without clearing any flag.
        If Not participantRX Is Nothing Then
            Dim AddDateException As Date? = ExclBFFirstAvailableFoodDate(_datamodule.CurrentParticipant, False)
            If AddDateException.HasValue AndAlso Today.Date >= CDate(AddDateException).Date Then 'if the system date is not less than the date with exclusive BF
                'food date for first or complete with exclusive benefit fails
                Dim fieldnames1 As New List(Of String)
                tempResults.AddResult(New WICValidationResult(fieldnames1, "4827", Me, "Food Package"))

            End If
        End If

        ' When proration is allowed and all three tables have the same row count, a described full
        ' row fails 4828 only if F1 (EBT) or Total (FI) is null or zero in all three tables at
        ' that index. Example: full 0, two-thirds 0 and one-third 1 passes. When the tables differ
        ' in length, the check is skipped.
        If Not participantRX Is Nothing Then
            If AllowProration IsNot Nothing AndAlso AllowProration.TrimEnd = "YES" Then
                If participantRX.RxFoodPackage.Tables(0).Rows.Count = participantRX.TwoThirdRxFoodPackage.Tables(0).Rows.Count AndAlso participantRX.RxFoodPackage.Tables(0).Rows.Count = participantRX.OneThirdRxFoodPackage.Tables(0).Rows.Count Then
                    For rowIndex As Integer = 0 To participantRX.RxFoodPackage.Tables(0).Rows.Count - 1
                        Dim FullPackageRow As DataRow = participantRX.RxFoodPackage.Tables(0).Rows(rowIndex)
                        Dim twoThirdPackageRow As DataRow = participantRX.TwoThirdRxFoodPackage.Tables(0).Rows(rowIndex)
                        Dim thirdPackageRow As DataRow = participantRX.OneThirdRxFoodPackage.Tables(0).Rows(rowIndex)

                        If FullPackageRow.RowState <> DataRowState.Deleted AndAlso Not (FullPackageRow("ItemDescription") = String.Empty) Then
                            If EBTMode Then
                                'for EBT, if an itemdescription is keyed in and qty is empty (DBNull.Value), and categoryID, test for 2/3, 1/3 too
                                If (DBNull.Value.Equals(FullPackageRow("F1")) OrElse FullPackageRow("F1") = 0) And (DBNull.Value.Equals(twoThirdPackageRow("F1")) OrElse twoThirdPackageRow("F1") = 0) And ((DBNull.Value.Equals(thirdPackageRow("F1"))) OrElse thirdPackageRow("F1") = 0) Then 'last week added =0 check
                                    _screenValid = False
                                    _addRowsValid = False
                                    Dim fieldnames2 As New List(Of String)
                                    fieldnames2.Add(CStr(FullPackageRow("ItemDescription")))
                                    tempResults.AddResult(New WICValidationResult(fieldnames2, "4828", Me, "Food Package"))
                                End If
                            Else
                                If (DBNull.Value.Equals(FullPackageRow("Total")) OrElse FullPackageRow("Total") = 0) And (DBNull.Value.Equals(twoThirdPackageRow("Total")) OrElse twoThirdPackageRow("Total") = 0) And ((DBNull.Value.Equals(thirdPackageRow("Total"))) OrElse thirdPackageRow("Total") = 0) Then ' last week added =0 check
                                    _screenValid = False
                                    _addRowsValid = False
                                    Dim fieldnames2 As New List(Of String)
                                    fieldnames2.Add(CStr(FullPackageRow("ItemDescription")))
                                    tempResults.AddResult(New WICValidationResult(fieldnames2, "4828", Me, "Food Package"))
                                End If
                            End If
                        End If
                    Next
                End If
            Else
                ' Without proration only the full row is checked, failing 4836 when its F1 or
                ' Total is null or zero.
                For rowIndex As Integer = 0 To participantRX.RxFoodPackage.Tables(0).Rows.Count - 1
                    Dim FullPackageRow As DataRow = participantRX.RxFoodPackage.Tables(0).Rows(rowIndex)
                    If FullPackageRow.RowState <> DataRowState.Deleted AndAlso Not (FullPackageRow("ItemDescription") = String.Empty) Then
                        If EBTMode Then
                            'for EBT, if an itemdescription is keyed in and qty is empty (DBNull.Value)
                            If DBNull.Value.Equals(FullPackageRow("F1")) OrElse FullPackageRow("F1") = 0 Then
                                _screenValid = False
                                _addRowsValid = False
                                Dim fieldnames2 As New List(Of String)
                                fieldnames2.Add(CStr(FullPackageRow("ItemDescription")))
                                tempResults.AddResult(New WICValidationResult(fieldnames2, "4836", Me, "Food Package"))
                            End If
                        Else
                            If DBNull.Value.Equals(FullPackageRow("Total")) OrElse FullPackageRow("Total") = 0 Then
                                _screenValid = False
                                _addRowsValid = False
                                Dim fieldnames2 As New List(Of String)
                                fieldnames2.Add(CStr(FullPackageRow("ItemDescription")))
                                tempResults.AddResult(New WICValidationResult(fieldnames2, "4836", Me, "Food Package"))
                            End If
                        End If
                    End If
                Next
            End If
        End If


        'Validate Listing: FS Pro TwoThirds Package Qty
        If View.PackageSize <> 2 Then
            'dont do this for the two-third package
            If AllowProration IsNot Nothing AndAlso AllowProration.TrimEnd = "YES" Then
                'only validate if on proration
                If Not participantRX Is Nothing AndAlso participantRX.TwoThirdRxFoodPackage.Tables(0).Rows.Count > 0 Then
                    'Dont put any 2/3rd validation on zero-row datatable

                    Dim isFirstColumn As Boolean = True
                    ' Two-thirds quantity check, skipped while that table is the one in view.
                    ' newRow stays True only when every non-deleted row is flagged in
                    ' View.NewRowTracker, so empty columns are not reported for a table of freshly
                    ' added rows.
                    Dim cvvExist As Boolean = False
                    For Each col As DataColumn In participantRX.TwoThirdRxFoodPackage.Tables(0).Columns
                        If col.ColumnName.Substring(0, 1) = "F" Then
                            'only checking the qty column(s)
                            Dim count1 As Integer = 0
                            Dim newRow As Boolean = True
                            Dim colSum As Decimal = 0
                            While count1 < participantRX.TwoThirdRxFoodPackage.Tables(0).Rows.Count
                                If participantRX.TwoThirdRxFoodPackage.Tables(0).Rows(count1).RowState <> DataRowState.Deleted Then
                                    'not newRow, reset the newRow flag if any value.
                                    If View.NewRowTracker(count1) Is Nothing OrElse View.NewRowTracker(count1) = False Then
                                        newRow = False
                                    End If
                                    ' isFirstColumn is True only during the first quantity
                                    ' column, so cvvExist is decided in that pass alone.
                                    If isFirstColumn And participantRX.TwoThirdRxFoodPackage.Tables(0).Rows(count1)("CVV") = True Then
                                        'If an Food Item is a CVV on the two-third package, then the Package style must specify 1/3 and 2/3
                                        'Case 10418. UI:  Incorrect number of columns issued on the 2/3 package. Verify that you 
                                        ' have issued a CVV or Direct Shipment in the previous columns before updating this item.
                                        cvvExist = True
                                    End If
                                    If Not DBNull.Value.Equals(participantRX.TwoThirdRxFoodPackage.Tables(0).Rows(count1)(col.ColumnName)) Then
                                        Dim testVal As Decimal = participantRX.TwoThirdRxFoodPackage.Tables(0).Rows(count1)(col.ColumnName)
                                        If testVal > 0 Then  'test for a zero amount for no benefit qty
                                            colSum += testVal
                                        End If
                                    End If
                                End If
                                count1 += 1
                            End While
                            ' A column with no positive quantity fails 10405. In FI mode, a table
                            ' with a CVV row whose first F column sums to more than 1 fails 4831.
                            ' Example: a CVV row with F1 of 1 and another row with F1 of 2 sum to
                            ' 3.
                            If colSum = 0 And Not newRow Then
                                _screenValid = False
                                Dim fieldnames1 As New List(Of String)
                                If EBTMode Then
                                    fieldnames1.Add("In the 2/3 view, " & "Qty")
                                Else
                                    fieldnames1.Add("In the 2/3 view, " & "FI" & col.ColumnName.Substring(1, col.ColumnName.Length - 1))
                                End If
                                tempResults.AddResult(New WICValidationResult(fieldnames1, "10405", Me, "Food Package"))
                            ElseIf Not EBTMode And cvvExist And colSum > 1 And isFirstColumn Then
                                _screenValid = False
                                _addRowsValid = False
                                'case 4831: (including prorations) Updates to the X package have not been validated. Cancel the screen 
                                'and complete an update for X and perform all edits or forward to your supervisor who can complete the edit.                
                                Dim fieldnames1 As New List(Of String)
                                fieldnames1.Add("2/3")
                                tempResults.AddResult(New WICValidationResult(fieldnames1, "4831", Me, "Food Package"))
                            End If
                            isFirstColumn = False
                        End If
                    Next col
                End If
            End If
        End If
        'Validate Listing: FS Pro OneThird Package Qty
        If View.PackageSize <> 1 Then
            'dont do this for the third pacakge
            If AllowProration IsNot Nothing AndAlso AllowProration.TrimEnd = "YES" Then
                'only validate if on  proration
                If Not participantRX Is Nothing AndAlso participantRX.OneThirdRxFoodPackage.Tables(0).Rows.Count > 0 Then
                    'Dont put any 1/3 validation on zero-row datatable

                    Dim isFirstColumn As Boolean = True
                    ' Runs the same checks for the one-third table, skipped while that table is in
                    ' view.
                    Dim cvvExist As Boolean = False
                    For Each col As DataColumn In participantRX.OneThirdRxFoodPackage.Tables(0).Columns
                        If col.ColumnName.Substring(0, 1) = "F" Then
                            'only checking the qty column(s)
                            Dim count1 As Integer = 0
                            Dim newRow As Boolean = True
                            Dim colSum As Decimal = 0
                            While count1 < participantRX.OneThirdRxFoodPackage.Tables(0).Rows.Count
                                If participantRX.OneThirdRxFoodPackage.Tables(0).Rows(count1).RowState <> DataRowState.Deleted Then
                                    'not newRow, reset the newRow flag if any value.
                                    If View.NewRowTracker(count1) Is Nothing OrElse View.NewRowTracker(count1) = False Then
                                        newRow = False
                                    End If
                                    If isFirstColumn And participantRX.OneThirdRxFoodPackage.Tables(0).Rows(count1)("CVV") = True Then
                                        'If an Food Item is a CVV on the one-third package, then the Package style must specify 1/3 and 2/3
                                        cvvExist = True
                                    End If

                                    If Not DBNull.Value.Equals(participantRX.OneThirdRxFoodPackage.Tables(0).Rows(count1)(col.ColumnName)) Then
                                        Dim testVal As Decimal = participantRX.OneThirdRxFoodPackage.Tables(0).Rows(count1)(col.ColumnName)
                                        If testVal > 0 Then  'test for a zero amount for no benefit qty
                                            colSum += testVal
                                        End If
                                    End If
                                End If
                                count1 += 1
                            End While
                            If colSum = 0 And Not newRow Then
                                _screenValid = False
                                Dim fieldnames1 As New List(Of String)
                                If EBTMode Then
                                    fieldnames1.Add("In the 1/3 view, " & "Qty")
                                Else
                                    fieldnames1.Add("In the 1/3 view, " & "FI" & col.ColumnName.Substring(1, col.ColumnName.Length - 1))
                                End If
                                tempResults.AddResult(New WICValidationResult(fieldnames1, "10405", Me, "Food Package"))
                            ElseIf Not EBTMode And cvvExist And colSum > 1 And isFirstColumn Then
                                _screenValid = False
                                _addRowsValid = False
                                'case 4831: (including prorations) Updates to the X package have not been validated. Cancel the screen 
                                'and complete an update for X and perform all edits or forward to your supervisor who can complete the edit.                
                                Dim fieldnames1 As New List(Of String)
                                fieldnames1.Add("1/3")
                                tempResults.AddResult(New WICValidationResult(fieldnames1, "4831", Me, "Food Package"))
                            End If
                            isFirstColumn = False
                        End If
                    Next col
                End If
            End If
        End If
        ' A failed row check also invalidates the screen and the package, and Add Rows stays
        ' enabled only while both the package and the row are valid. Example: a missing Month
        ' clears _childValid, and with it all three combined flags.
        _screenValid = _screenValid AndAlso _childValid
        _packageValid = _packageValid AndAlso _childValid
        _addRowsValid = _addRowsValid AndAlso _packageValid AndAlso _childValid
        MyBase.DisplayErrorMessages(tempResults)
    End Sub
#End Region


#Region "SyncDatasets"
    ''' <summary>
    ''' Rebuilds the prorated tables only when the view reports a changed row count, and returns
    ''' True when it does. A new package is reprorated in full through ParseRxDataset; an existing
    ''' one gets per-row proration into the two-thirds (level 2) and one-third (level 1) tables.
    ''' Afterwards the flag, RowCountChanged and the new-row tracker are reset, so the same rows are
    ''' not prorated again.
    ''' </summary>
    Friend Function SyncFoodDatasets(ByRef partRX As cParticipantRX) As Boolean
        'rebuild datasets if the user has added rows
        SyncFoodDatasets = False

        If partRX Is Nothing Then
            'no current rx
            Return SyncFoodDatasets
        End If

        If View.RowCountChanged Then
            SyncFoodDatasets = True
            Dim dsFull As DataSet = partRX.RxFoodPackage
            Dim dsTwoThirds As DataSet = partRX.TwoThirdRxFoodPackage
            Dim dsOneThird As DataSet = partRX.OneThirdRxFoodPackage

            Dim modelName As String = String.Empty
            Dim prorateOnly As Boolean = True


            If _allowProrateAll Then
                ParseRxDataset(partRX, dsFull, modelName, prorateOnly)
            Else
                AdjustDatasetByRow(dsFull, dsTwoThirds, 2)
                AdjustDatasetByRow(dsFull, dsOneThird, 1)
            End If

            _allowProrateAll = False
            View.RowCountChanged = False
            View.NewRowTracker.Clear()

        End If
        Return SyncFoodDatasets


    End Function

    ''' <summary>
    ''' Assumes the prorated table has at least as many rows as the full table, in the same order.
    ''' Only rows flagged in View.NewRowTracker and not deleted in the prorated table are
    ''' recalculated. A FoodBenefitsProration at the given level is fed the full row's total (column
    ''' 5), qUse (column 6), the item ID (column 2) and the direct flag (column 12, with DBNull read
    ''' as False).
    ''' </summary>
    Private Sub AdjustDatasetByRow(ByVal dsFull As DataSet, ByRef dsProrate As DataSet, ByVal level As Byte)

        Dim fullRowsCol As DataRowCollection = dsFull.Tables(0).Rows
        Dim prorNewRowCountCol As DataRowCollection = dsProrate.Tables(0).Rows

        For rowIndex As Integer = 0 To fullRowsCol.Count - 1
            Dim prorNewRow As DataRow = dsProrate.Tables(0).Rows(rowIndex)
            Dim fullRow As DataRow = dsFull.Tables(0).Rows(rowIndex)
            If prorNewRow.RowState <> DataRowState.Deleted AndAlso Not View.NewRowTracker(rowIndex) Is Nothing AndAlso View.NewRowTracker(rowIndex) = True Then
                Dim modelItem As New FoodBenefitsProration(level, _foodRuleService)

                Dim qTotal As Decimal = fullRow(5)
                Dim qUse As Boolean = prorNewRow(6)
                Dim itemID As Guid = prorNewRow(2)
                Dim isDirect As Boolean = False
                If Not prorNewRow(12).Equals(DBNull.Value) Then
                    isDirect = prorNewRow(12)
                End If

                'populate prorationitem object
                Dim prorationIndex As Integer = 0

                'Fi2 here, instead of a fi column we need to populate the itemid column[12]
                prorationIndex = modelItem.PopulateProrationFoodItem(itemID, qTotal, qUse, isDirect)
                Dim maxPopulatedFIColumn As Short = -1
                ' Quantity columns start at index 14: with 17 columns, fiIndex runs from 1 to 3
                ' over columns 14 to 16, that is F1 to F3. Null quantities are passed on as 0.
                For fiIndex As Integer = 1 To dsFull.Tables(0).Columns.Count - 13 - 1
                    Dim qty As Decimal = 0
                    If fullRow(14 + fiIndex - 1) IsNot DBNull.Value Then
                        qty = fullRow(14 + fiIndex - 1)
                        If maxPopulatedFIColumn < 0 Then
                            maxPopulatedFIColumn = fiIndex - 1
                        End If
                    End If
                    modelItem.FoodItems(prorationIndex).PopulateProrationFoodItemFI(fiIndex, qty)
                Next


                ' Mixing is switched off for a formula or medical-food category when the package
                ' has more than one row and MixedFIs is False; the category is found by the ID in
                ' column 0.
                Dim mixCheck As Boolean = True
                If fullRowsCol.Count > 1 AndAlso Not MixedFIs Then

                    Dim map As New Hashtable 'container ID map
                    map.Add("ID", fullRow(0))
                    Dim FC As cFoodCategoryReadOnly = FoodCategoryListNoBlank.FindFirstInTheList(map)
                    If Not FC Is Nothing Then
                        If FC.FormulaIn OrElse (FC.MedicalFoodIn.HasValue AndAlso FC.MedicalFoodIn.Value) Then
                            mixCheck = False
                        End If
                    End If
                End If

                modelItem.ProrateSingleRow(mixCheck)
                Dim maxFiNumber As Integer
                prorationIndex = 0

                'recreate the quantity column in prorate dataset
                dsProrate.Tables(0).Columns(5).Expression = Nothing
                ' Column 5 loses its expression and its read-only state so that the prorated total
                ' can be written into it.
                dsProrate.Tables(0).Columns(5).ReadOnly = False

                ' After ProrateSingleRow, the first proration item supplies the row's new total
                ' and per-column quantities.
                qTotal = modelItem.FoodItems(prorationIndex).TotalQtyOut

                prorNewRow(5) = qTotal


                ' Writes the prorated quantities back. Within the existing columns, zero becomes
                ' DBNull. Beyond them, only positive quantities add a new Decimal column numbered
                ' after maxFiNumber, so gaps close up: with prorated columns through F3, a zero
                ' for F4 and a 2 for F5 add a single column F4 holding 2.
                For fiIndex As Integer = 1 To dsFull.Tables(0).Columns.Count - 13 - 1
                    Dim qty As Decimal = modelItem.FoodItems(prorationIndex).FisForItem(fiIndex - 1)._qtyOut
                    If 14 + fiIndex - 1 >= dsProrate.Tables(0).Columns.Count Then
                        If qty > 0 Then
                            maxFiNumber += 1
                            dsProrate.Tables(0).Columns.Add("F" & maxFiNumber, GetType(Decimal))
                            prorNewRow(14 + maxFiNumber - 1) = qty
                        End If
                    Else
                        maxFiNumber = fiIndex
                        If qty <= 0 Then
                            prorNewRow(14 + fiIndex - 1) = DBNull.Value
                        Else
                            prorNewRow(14 + fiIndex - 1) = qty  'fi quantity
                        End If
                    End If
                Next

                ' Renames the columns from index 14 onward to F1, F2 and so on, and rebuilds Total
                ' as their null-safe sum; three columns give "ISNULL(F1, 0) + ISNULL(F2, 0) +
                ' ISNULL(F3, 0)".
                Dim columnCount As Integer = dsProrate.Tables(0).Columns.Count
                Dim totalExpression As String = String.Empty
                For k As Integer = 14 To columnCount - 1
                    Dim fiName As String = "F" & k - 13
                    dsProrate.Tables(0).Columns(k).Caption = fiName
                    dsProrate.Tables(0).Columns(k).ColumnName = fiName

                    If totalExpression.Equals(String.Empty) Then
                        totalExpression = "ISNULL(" & fiName & ", 0)"
                    Else
                        totalExpression = totalExpression & " + ISNULL(" & fiName & ", 0)"
                    End If
                Next
                dsProrate.Tables(0).Columns("Total").Expression = totalExpression

            End If
        Next rowIndex

    End Sub

    'For Fi2.0 release on handle deleting rows
    Friend Sub AdjustDatasetQuantity(ByVal dsFull As DataSet, ByRef dsProrate As DataSet, ByVal rowIdx As Integer)
        ' Copies only F1 for one row; a negative index does nothing.
        If rowIdx < 0 Then Exit Sub
        Dim fullRowsCol As DataRowCollection = dsFull.Tables(0).Rows

        dsProrate.Tables(0).Rows(rowIdx)("F1") = fullRowsCol(rowIdx)("F1")

    End Sub
    'For Fi2.0 release on handle deleting rows
    Friend Sub AdjustDatasetSingleRow(ByVal dsFull As DataSet, ByRef dsProrate As DataSet, ByVal rowIdx As Integer)
        ' Copies the descriptive columns of one row from the full table to the prorated one and
        ' leaves the quantities untouched; a negative index does nothing.
        If rowIdx < 0 Then Exit Sub
        Dim fullRowsCol As DataRowCollection = dsFull.Tables(0).Rows

        Dim proRow As DataRow = dsProrate.Tables(0).Rows(rowIdx)

        proRow("CategoryID") = fullRowsCol(rowIdx)("CategoryID")
        proRow("CategoryDescription") = fullRowsCol(rowIdx)("CategoryDescription")
        proRow("ItemID") = fullRowsCol(rowIdx)("ItemID")
        proRow("ItemDescription") = fullRowsCol(rowIdx)("ItemDescription")
        proRow("Month") = fullRowsCol(rowIdx)("Month")
        proRow("CanDirect") = fullRowsCol(rowIdx)("CanDirect")
        proRow("Direct") = fullRowsCol(rowIdx)("Direct")
        proRow("UOM") = fullRowsCol(rowIdx)("UOM")
        proRow("ContainerSizeCd") = fullRowsCol(rowIdx)("ContainerSizeCd")
        proRow("CVV") = fullRowsCol(rowIdx)("CVV")
        proRow("MedDocID") = fullRowsCol(rowIdx)("MedDocID")
        proRow("MedDocNr") = fullRowsCol(rowIdx)("MedDocNr")
        proRow("ContainerDuplicationNr") = fullRowsCol(rowIdx)("ContainerDuplicationNr")

    End Sub

    ''' <summary>
    ''' Returns Nothing unless the participant may not receive a package, or returnForCompl is True
    ''' and the breastfeeding description matches COMP in code list 34; it also returns Nothing when
    ''' there is no birth date. The start is the first of this month for a calendar cycle. Otherwise
    ''' it is the family floating day, taken from last month while that day is still ahead this
    ''' month, or today when no floating day is set. Example: floating day 20 and today day 10 give
    ''' day 20 of last month, and two months are then added for an infant of 4 months.
    ''' </summary>
    Friend Function ExclBFFirstAvailableFoodDate(ByVal part As cParticipant, ByVal returnForCompl As Boolean) As Date?
        ExclBFFirstAvailableFoodDate = Nothing 'default to failure - ok to stay 12/31/9999
        If Not part.isAllowedRxIn OrElse (returnForCompl AndAlso part.BreastfeedingDescription = _codeService.GetCodeDescription(34, "COMP")) Then
            Dim firstAPI As Date

            'Set the food issuance date for complete package to be the 1st day of the current month (since the current BF Level is comp)
            If UCase(FoodIssuanceCycle) = "CALENDAR" Then
                firstAPI = New Date(Today.Year, Today.Month, 1)
            Else
                Dim fuDay As Integer = _datamodule.BenefitFamily.FamilyFloatingDayToUse
                If fuDay > 0 Then
                    If fuDay > Today.Day Then
                        firstAPI = New Date(Today.Year, Today.Month, fuDay)
                        firstAPI = firstAPI.AddMonths(-1)
                    Else
                        firstAPI = New Date(Today.Year, Today.Month, fuDay)
                    End If
                Else
                    fuDay = Today.Day
                    firstAPI = New Date(Today.Year, Today.Month, fuDay)
                End If
            End If

            If part.BirthDtDate.HasValue Then
                Dim ageCalc As Integer = part.CalculateAgeInMonths(part.BirthDtDate, firstAPI)
                ' Months are added until the participant is at least 6 months old at the returned
                ' date.
                While ageCalc < 6
                    firstAPI = firstAPI.AddMonths(1)
                    ageCalc = part.CalculateAgeInMonths(part.BirthDtDate, firstAPI)
                End While
                Return firstAPI
            End If
        End If
    End Function
#End Region

#Region "AddMonth"

    ''' <summary>
    ''' Hands the whole package DataSet to the data module's ProrateAndParseRxDataset.
    ''' </summary>
    Public Sub ParseRxDataset(ByVal rx As cParticipantRX, ByVal RxDataset As DataSet, ByVal modelName As String, ByVal prorateOnly As Boolean)
        _datamodule.ProrateAndParseRxDataset(rx, RxDataset, modelName, prorateOnly)
    End Sub

    Public Sub AssignBFLevelDescription(ByVal participant As cParticipant, ByVal rx As cParticipantRX)
        _datamodule.TryAssignBFLevelDescription(participant, rx)
    End Sub

    ''' <summary>
    ''' Passes True for doBeforeSave.
    ''' </summary>
    Public Sub CopyRXProdContainerMedDoc(ByVal newrx As cParticipantRX, ByVal oldrx As cParticipantRX)
        Dim doBeforeSave As Boolean = True
        _datamodule.CopyRXProdContainerMedDoc(newrx, oldrx, doBeforeSave)
    End Sub

    ''' <summary>
    ''' For each snapshot participant still in the family, every snapshot package is matched by ID
    ''' in the live participant, so packages added since the snapshot are not visited. A live
    ''' package marked isChanged gets AutoEditIn True, which any difference in datasets or schema,
    ''' begin date, verification, comment, self-reporting detail or flag, special diet, lock or name
    ''' turns back to False. The return value stays False; callers rely only on the AutoEditIn side
    ''' effect.
    ''' </summary>
    Public Function CompareParticipantRXOnlyEditable() As Boolean
        'FoodPackage gets (or saves) a bunch of cPartcipantRX's
        'None of them except the active one (EffBegDt matches View.CurrentParticipantRX.EffBegDt)
        'are actually editable by this screen.
        'We must, however, save off any attached comments, PProf_ID, verification and self-reporting values
        'so we make a chosen subset editable here BUT CAUTION
        'If attached comment or self-report details or verified ind change then we call the one package editable.
        Dim PartID As Guid = Guid.Empty
        CompareParticipantRXOnlyEditable = False
        Dim newParticipant As New cParticipant
        Dim oldParticipant As cParticipant
        Dim newRX, liveRX As New cParticipantRX
        If Not OriginalParticipants Is Nothing Then
            For Each oldParticipant In OriginalParticipants
                Dim map As New Hashtable
                map.Add("ID", oldParticipant.ID)
                If Not BenefitFamily Is Nothing AndAlso Not BenefitFamily.CurrentParticipants Is Nothing Then
                    newParticipant = BenefitFamily.CurrentParticipants.FindFirstInTheList(map)
                    If Not newParticipant Is Nothing Then
                        'now test each package in the participant's prx list
                        For Each rx As cParticipantRX In oldParticipant.cParticipantRXList
                            Dim rx_map As New Hashtable
                            rx_map.Add("ID", rx.ID)
                            ' Here liveRX comes from the live family and rx from the
                            ' OriginalParticipants snapshot.
                            liveRX = newParticipant.cParticipantRXList.FindFirstInTheList(rx_map)

                            If Not liveRX Is Nothing AndAlso rx.ID = liveRX.ID AndAlso rx.Part_ID = liveRX.Part_ID AndAlso liveRX.isChanged Then
                                'This rx record has a change and is the correct package rec to save
                                'ideally we should check all the ListOfValues that are saved
                                liveRX.AutoEditIn = True
                                If liveRX.DataSetChanged Or liveRX.isRxSchemaChanged Then
                                    'if their DataSets are unequal or either is different in format from the other
                                    liveRX.AutoEditIn = False
                                End If
                                If Not IsNothing(liveRX.EffectiveBegDt) Then
                                    If Not IsNothing(rx.EffectiveBegDt) Then
                                        If Not liveRX.EffectiveBegDt.Date.Equals(rx.EffectiveBegDt.Date) Then
                                            liveRX.AutoEditIn = False
                                        End If
                                    End If
                                End If

                                If Not liveRX.VerifiedIn.Equals(rx.VerifiedIn) Then
                                    liveRX.AutoEditIn = False
                                End If
                                If Not liveRX.Comment Is Nothing AndAlso Not rx.Comment Is Nothing AndAlso Not liveRX.Comment.Trim.Equals(rx.Comment.Trim) Then
                                    liveRX.AutoEditIn = False
                                ElseIf liveRX.Comment Is Nothing AndAlso Not rx.Comment Is Nothing OrElse Not liveRX.Comment Is Nothing AndAlso rx.Comment Is Nothing Then
                                    liveRX.AutoEditIn = False
                                End If
                                If Not liveRX.SelfReportingDetail Is Nothing AndAlso Not rx.SelfReportingDetail Is Nothing AndAlso Not liveRX.SelfReportingDetail.Trim.Equals(rx.SelfReportingDetail.Trim) Then
                                    liveRX.AutoEditIn = False
                                ElseIf liveRX.SelfReportingDetail Is Nothing AndAlso Not rx.SelfReportingDetail Is Nothing OrElse Not liveRX.SelfReportingDetail Is Nothing AndAlso rx.SelfReportingDetail Is Nothing Then
                                    liveRX.AutoEditIn = False
                                End If

                                If Not liveRX.SpecialDietIn.Equals(rx.SpecialDietIn) Then
                                    liveRX.AutoEditIn = False
                                End If

                                If Not liveRX.LockUseofPkgIn.Equals(rx.LockUseofPkgIn) Then
                                    liveRX.AutoEditIn = False
                                End If

                                If Not liveRX.SelfReportingIn.Equals(rx.SelfReportingIn) Then
                                    liveRX.AutoEditIn = False
                                End If
                                If Not liveRX.Name.Trim.Equals(rx.Name.Trim) Then
                                    liveRX.AutoEditIn = False
                                End If

                            End If
                        Next
                    End If
                End If
            Next
        End If


        Return CompareParticipantRXOnlyEditable
    End Function

    ''' <summary>
    ''' Prepares before saving: added rows are prorated, the view's dataset change check runs, and
    ''' AutoEditIn is set, all before SaveBenefitFamily. IncludePending is set again on every
    ''' current participant whatever the save result, and only a successful save clears the messages
    ''' and reassigns BF level descriptions.
    ''' </summary>
    Protected Overrides Function Save() As Boolean

        Dim rx As cParticipantRX
        rx = View.CurrentParticipantRX
        SyncFoodDatasets(rx)
        View.SetFocus() 'bug 5470
        View.IsRxDatasetChanged()
        CompareParticipantRXOnlyEditable()

        Save = MyBase.SaveBenefitFamily
        If Not BenefitFamily Is Nothing Then
            For Each part As cParticipant In BenefitFamily.CurrentParticipants
                part.IncludePending = True
            Next
        End If

        If Save Then
            ClearErrorDisplay()
            _datamodule.AssignBFLevelDescription()
        End If
    End Function

    ''' <summary>
    ''' Runs the same sync and change checks as Save before the base close logic, without saving.
    ''' </summary>
    Public Overrides Sub OnCloseView()

        Dim rx As cParticipantRX
        rx = View.CurrentParticipantRX
        SyncFoodDatasets(rx)
        View.IsRxDatasetChanged()
        CompareParticipantRXOnlyEditable()

        MyBase.OnCloseView()

    End Sub

    Protected Overrides Sub EndSave(ByVal isdone As Boolean)

        ' Rebinds only after a completed save, before the base class finishes.
        If isdone Then
            View.BindData()
        End If
        MyBase.EndSave(isdone)

    End Sub

    Protected Overrides Sub PrepareToSave()
        View.IsRxDatasetChanged()
        MyBase.PrepareToSave()
    End Sub

    Protected Overrides Sub PrepareToClose()
        ' Base preparation runs before the view's own.
        MyBase.PrepareToClose()
        View.PrepareToClose()
    End Sub


    Protected Overrides Sub UpdateViewData()
        Dim rx As cParticipantRX
        rx = View.CurrentParticipantRX
        ' Added rows are prorated before the base class updates the view data.
        SyncFoodDatasets(rx)
        MyBase.UpdateViewData()
    End Sub

    ''' <summary>
    ''' These wrappers expose the protected mouse lock and unlock to other classes in the assembly.
    ''' </summary>
    Friend Sub CallLockMouse()
        LockMouse()
    End Sub

    Friend Sub CallUnLockMouse()
        UnLockMouse()
    End Sub
#End Region

#Region "ReadBenefits"

    ''' <summary>
    ''' Fire Read Benefits from card or CME, then based on the card result, call read benefits service
    ''' </summary>
    ''' <param name="part"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadBenefitsFromCard(part As cParticipant, partEBTIssuance As cParticipantEBTIssuance, rMessages As ClientList(Of Alert)) As Boolean

        ' Starts as True, so a participant without a matching income family counts as a success.
        Dim success As Boolean = True
        'if we are delivering the benefits by card in this state then we want to read
        Dim cFamily As cIncomeFamily = Nothing
        ' A foster child's income family is found by the child's own name; everyone else uses the
        ' endorser's name.
        If part.IsFosterChild Then
            cFamily = _datamodule.BenefitFamily.GetIncomeFamily(part.FullNameFirstNameFirst)
        Else
            cFamily = _datamodule.BenefitFamily.GetIncomeFamily(_datamodule.BenefitFamily.EndorserFullNameFirstNameFirst)
        End If
        If Not cFamily Is Nothing Then
            Dim dlr As DialogResult = DialogResult.OK
            ' Only smart-card delivery asks for the card, and Cancel makes the read fail. The
            ' delivery mode is read again for each comparison.
            If EBTDeliveryMode = "Smart Card" Then
                dlr = MessageBox.Show("Please insert card to verify foods as infant turning one year old", "Insert Card", MessageBoxButtons.OKCancel, MessageBoxIcon.Information)
            End If
            If dlr = DialogResult.OK Then
                Dim cardNr As String = cFamily.CardNr.ToString
                ' Smart cards raise ReadBenefitsFromCard with the card number; other delivery
                ' modes raise ReadBenefits with the economic unit number, the income family and
                ' the card number.
                If EBTDeliveryMode = "Smart Card" Then
                    RaiseEvent OnReadBenefitsFromCard(Me, New TALMEBEX.Infrastructure.Interface.EventArgs(Of String, Boolean)(cardNr, True))
                Else
                    RaiseEvent OnReadBenefits(Me, New TALMEBEX.Infrastructure.Interface.EventArgs(Of Long, cIncomeFamily, String, Boolean)(cFamily.EconomicUnitNr, cFamily, cardNr, True))
                End If

                ' The outcome is whatever the CardReaderTransactionSuccess subscription last
                ' stored by the time RaiseEvent returns.
                success = _edisSuccess
                'here verify the available quantity from the returned current month benefits
                If _edisSuccess AndAlso Not (_retCurrentMonthBene Is Nothing) AndAlso Not partEBTIssuance.EBTIssueTypeCd.IsEqual("REMO") Then
                    'get the items food item issued 
                    Dim fiFoodItemList As IEnumerable(Of cFIFoodItem) = From fiFoodItem As cFIFoodItem In FIFoodItems Where fiFoodItem.SFI_ID = partEBTIssuance.SFI_ID

                    ' Quantities are checked for this issuance's items (matched by SFI_ID) only
                    ' when the read succeeded, benefit data exists and the issue type is not REMO.
                    If Not fiFoodItemList Is Nothing AndAlso fiFoodItemList.Count > 0 Then
                        For itemIndex As Integer = 0 To fiFoodItemList.Count - 1

                            'actual based on the EBT food item category and sub category
                            Dim availableQty As Double = 0
                            ' The item code is the category number in two digits followed by the
                            ' subcategory number in three: category 2 with subcategory 15 gives
                            ' "02015".
                            Dim itemCode As String = fiFoodItemList(itemIndex).CategoryNr.ToString("00") & fiFoodItemList(itemIndex).SubcategoryNr.ToString("000")
                            For bnftIdx As Integer = 0 To _retCurrentMonthBene.ItemCode.Count - 1
                                ' An item code with no match leaves availableQty at 0,
                                ' which fails any item not allowed with an infant.
                                If _retCurrentMonthBene.ItemCode.Item(bnftIdx) = itemCode Then
                                    availableQty = Double.Parse(_retCurrentMonthBene.AvailableUnits.Item(bnftIdx))
                                    Exit For
                                End If
                            Next

                            ' Smart-card units are divided by 100, so 250 becomes 2.5.
                            If availableQty > 0 Then
                                If EBTDeliveryMode = "Smart Card" Then
                                    availableQty = availableQty / 100
                                End If
                            End If

                            'this food item is a non-formula and not allow access from for subsequent infant, verify ISSU qty <= actual qty
                            If Not GetProductContainer(fiFoodItemList(itemIndex)).AllowWithInfantIn And (availableQty = 0 OrElse fiFoodItemList(itemIndex).ItemQt > availableQty) Then
                                'add error and amend food item qty/available message to the date table and return false
                                success = False
                                ' An item not allowed with an infant fails when nothing is
                                ' available or more was issued than remains. The first such item
                                ' adds alert 4835, which reuses the first existing message's
                                ' EntityId or else a new Guid, and stops the loop.
                                Dim AlertID As Guid = Guid.NewGuid
                                If rMessages.Count > 0 Then AlertID = rMessages.Item(0).EntityId

                                Dim msgObject As cErrorMessage = _errorMessageService.GetErrorMessage(4835)

                                Dim objAlert As New Alert
                                objAlert.Number = msgObject.PublicErrorCd.ToString
                                objAlert.EntityId = AlertID
                                objAlert.Title = "Food Package Verification Results"

                                objAlert.Alert = msgObject.PublicErrorDc
                                rMessages.Add(objAlert)
                                Exit For
                            End If
                        Next itemIndex

                    End If

                End If
            Else
                success = False
            End If


        End If

        Return success

    End Function

    ''' <summary>
    ''' Fetches the containers of the item's category and returns the one with the item's
    ''' ContainerID, or Nothing when there is no match.
    ''' </summary>
    Private Function GetProductContainer(ByVal product As cFIFoodItem) As cProdContainerReadOnly
        Dim listOfContainer As ClientList(Of cProdContainerReadOnly) = _foodRuleService.GetContainers(product.FoodCategoryID, False, False)
        Dim map As New Hashtable
        map.Add("ID", product.ContainerID)
        Return listOfContainer.FindFirstInTheList(map)
    End Function

    ''' <summary>
    ''' Looks at the participant's saved ISSU issuances whose first use is on or after the current
    ''' period issuance date. If there is no such issuance, the result is False; it is also False
    ''' when the issuance with the earliest first use was created today. Example: with issuance day
    ''' 15 and today day 20, an issuance first used on day 15 and created yesterday gives True.
    ''' </summary>
    Protected Function AddExtraMonth(ByVal part As cParticipant) As Boolean
        Dim result As List(Of cParticipantEBTIssuance)
        Dim canAdd As Object = True
        Dim CurrentPeriodIssuanceDateValue As Object = CurrentPeriodIssuanceDate
        Dim prevIssuance = From issue As cParticipantEBTIssuance In part.cParticipantEBTIssuanceList _
                            Where Not issue.isNew _
                                AndAlso issue.EBTIssueTypeCd.Equals("ISSU") _
                                AndAlso issue.FirstUseDtAsSaved IsNot Nothing _
                                AndAlso issue.FirstUseDtAsSaved.Value.Date >= CurrentPeriodIssuanceDateValue.Date _
                                AndAlso issue.CreateDtAsSaved IsNot Nothing
        Dim prevIssuanceSorted = From issue In prevIssuance
                                 Order By issue.FirstUseDtAsSaved.Value.Date


        result = prevIssuanceSorted.ToList


        If Not result Is Nothing Then
            If result.Count <= 0 Then
                canAdd = False
            Else
                Dim CurrentReadIssuance As cParticipantEBTIssuance = result.FirstOrDefault
                If CurrentReadIssuance IsNot Nothing AndAlso CurrentReadIssuance.CreateDtAsSaved.Value.Date.Equals(Date.Now.Date) Then
                    canAdd = False
                End If
            End If
        End If


        Return canAdd
    End Function

    Public ReadOnly Property CurrentPeriodIssuanceDate() As DateTime
        Get
            ' Always falls in the current month, even when the issuance day has not arrived yet:
            ' with issuance day 25 and today day 10, the result is day 25 of this month.
            Return CurrentPeriodIssuanceDateFromDate(DateTime.Now.Date)
        End Get
    End Property

    Protected Function CurrentPeriodIssuanceDateFromDate(dateToUse As DateTime) As DateTime
        Return New DateTime(dateToUse.Year, dateToUse.Month, CurrentPeriodIssuanceDay).Date
    End Function

    'Changed June 2017 to handle both calendar based or Endorser based food cycles
    Protected ReadOnly Property CurrentPeriodIssuanceDay() As Integer
        Get
            ' Calendar cycles use day 1; other cycles use the family's floating day, or today's
            ' day when that is zero, negative or unavailable. issueDay is an Object, so the
            ' comparison is late-bound.
            Dim issueDay As Object = 0
            If IsCalendarIssuanceCycle() Then
                issueDay = 1
            Else
                'Endorser cycle
                If Not _datamodule Is Nothing AndAlso Not _datamodule.BenefitFamily Is Nothing Then
                    issueDay = _datamodule.BenefitFamily.FamilyFloatingDayToUse()
                End If
                If issueDay <= 0 Then
                    issueDay = Date.Now.Day
                End If
            End If
            Return issueDay
        End Get
    End Property

    Public Function IsCalendarIssuanceCycle() As Boolean
        Dim isCalendarCycle As Object = False
        ' Compares the cycle value with CALENDAR while ignoring case, looking it up by the
        ' lowercased parameter name; a missing service or a blank value gives False.
        If Not _sysParamsService Is Nothing AndAlso Not String.IsNullOrEmpty(_sysParamsService.GetSystemParameter("FI.FoodIssuanceCycle".ToLower()).CharacterValue) Then
            isCalendarCycle = _sysParamsService.GetSystemParameter("FI.FoodIssuanceCycle".ToLower()).CharacterValue.ToLower().Equals("CALENDAR".ToLower())
        End If
        Return isCalendarCycle
    End Function

    ''' <summary>
    ''' Untyped property recomputed on every read: the data module's current income family looked up
    ''' by ID, otherwise the first income family of the benefit family, otherwise the last stored
    ''' value.
    ''' </summary>
    Public Property CurrentIncomeFamily()
        Get
            Dim currentIncomeFamilyID As Guid
            If Not _datamodule.CurrentIncomeFamily Is Nothing Then
                currentIncomeFamilyID = _datamodule.CurrentIncomeFamily.ID
            End If

            If Not currentIncomeFamilyID.Equals(Guid.Empty) Then
                _currentIncomeFamily = _datamodule.BenefitFamily.GetIncomeFamily(currentIncomeFamilyID)
            ElseIf _datamodule.BenefitFamily.cIncomeFamilyList.Count > 0 Then
                _currentIncomeFamily = _datamodule.BenefitFamily.cIncomeFamilyList.Item(0)
            End If


            Return _currentIncomeFamily
        End Get
        Set(value)
            _currentIncomeFamily = value
        End Set
    End Property

    Public Function canAddExtraMonth()
        ' Becomes True as soon as one participant of the current income family may get an extra
        ' month.
        Dim res As Object = False
        Dim availableParticipant As ClientList(Of cParticipant) = Nothing

        availableParticipant = Availableparticipants()
        If Not availableParticipant Is Nothing Then
            For Each part As cParticipant In availableParticipant
                If AddExtraMonth(part) Then
                    res = True : Exit For
                End If
            Next
        End If
        Return res
    End Function

    ''' <summary>
    ''' Copies all participants, then removes each one whose current income family ID does not equal
    ''' the current income family's ID; a missing income family on either side also removes the
    ''' participant. Returns Nothing when the family has no participants.
    ''' </summary>
    Public Function Availableparticipants()
        Dim allParticipants As ClientList(Of cParticipant) = Nothing
        Dim returnVal As ClientList(Of cParticipant) = Nothing

        If Not _datamodule Is Nothing AndAlso Not _datamodule.BenefitFamily Is Nothing AndAlso Not _datamodule.BenefitFamily.AllParticipants Is Nothing AndAlso _datamodule.BenefitFamily.AllParticipants.Count > 0 Then

            allParticipants = _datamodule.BenefitFamily.AllParticipants
            returnVal = New ClientList(Of cParticipant)(allParticipants)

            For Each part As cParticipant In allParticipants
                If Not part.CurrentParticipantIncFamily Is Nothing AndAlso Not CurrentIncomeFamily Is Nothing Then
                    If part.CurrentParticipantIncFamily.IncF_ID.Equals(CurrentIncomeFamily.ID) Then
                        Continue For
                    End If
                End If

                returnVal.Remove(part)

            Next

        End If

        Return returnVal

    End Function

    Private Function ValidateForIncomeFamily(ByVal part As cParticipant) As Boolean
        'to Validate family member is an income family
        ValidateForIncomeFamily = False
        If Not part.CurrentParticipantIncFamily Is Nothing Then
            If part.CurrentParticipantIncFamily.IncF_ID.Equals(_datamodule.CurrentIncomeFamily.ID) Then
                ValidateForIncomeFamily = True
            End If
        End If
    End Function

#End Region


End Class
