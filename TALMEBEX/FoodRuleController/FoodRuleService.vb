Imports System.IO
Imports Newtonsoft.Json
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace TALMEBEX.FoodRuleController

    ''' <summary>
    ''' The food rules read once from FoodRules.json: categories, products with their containers
    ''' and FI rebates, detail products with their UPC rebates, participant profiles and model
    ''' packages (their DataSets in the FoodPackageDataSet form).
    ''' </summary>
    Public Class FoodRuleService
        Implements IFoodRuleService

#Region " Fields "

        ''' <summary>
        ''' Its public fields take the top-level JSON properties of the same names; a property
        ''' missing from the file leaves its list empty, not Nothing.
        ''' </summary>
        Private Class FoodRuleData
            Public FoodCategories As New List(Of cFoodCategoryReadOnly)
            Public Products As New List(Of cProductReadOnly)
            Public DetailProducts As New List(Of cDetailProductReadOnly)
            Public Profiles As New List(Of cPProfileReadOnly)
            Public Models As New List(Of cModelForProfile)
        End Class

        Private ReadOnly _data As FoodRuleData
        ''' <summary>
        ''' All products' containers, flattened in product then container order, so container
        ''' lookups need not walk the products.
        ''' </summary>
        Private ReadOnly _containers As New List(Of cProdContainerReadOnly)

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Reads FoodRules.json; each container takes its product's ID and food category. Without
        ''' the file the rules are empty, and the cache service reports the data not available.
        ''' </summary>
        Public Sub New(ByVal dataFolder As String)
            ' FoodPackageDataSet serves as the JSON converter, which reads the model packages'
            ' DataSets.
            Dim settings As New JsonSerializerSettings With {.Converters = {New FoodPackageDataSet()}}
            Dim file As String = Path.Combine(dataFolder, "FoodRules.json")
            ' Without the file nothing throws: every list getter returns an empty list, or only
            ' the blank entry, and every single lookup gives Nothing.
            _data = If(IO.File.Exists(file), JsonConvert.DeserializeObject(Of FoodRuleData)(IO.File.ReadAllText(file), settings), New FoodRuleData)
            For Each product As cProductReadOnly In _data.Products
                For Each container As cProdContainerReadOnly In product.cProdContainerReadOnlyList
                    ' The containers are the same objects as in the products' lists, so these
                    ' values are also seen through GetProducts and GetProduct.
                    container.Prod_ID = product.ID
                    container.FoodCategoryID = product.FC_ID
                    _containers.Add(container)
                Next
            Next
        End Sub

#End Region

#Region " IFoodRuleService "

        Public Function GetFoodCategories(ByVal activeOnly As Boolean, ByVal withBlank As Boolean) As ClientList(Of cFoodCategoryReadOnly) Implements IFoodRuleService.GetFoodCategories
            ' activeOnly always checks against today, using the item's own status and dates; the
            ' blank entry, when asked for, comes first and is never filtered.
            Return Listed(_data.FoodCategories.Where(Function(c) Not activeOnly OrElse InEffect(c.Status, c.EffectiveDt, c.EndDt, Date.Today)),
                          If(withBlank, New cFoodCategoryReadOnly, Nothing))
        End Function

        Public Function GetProducts(ByVal activeOnly As Boolean, ByVal withBlank As Boolean) As ClientList(Of cProductReadOnly) Implements IFoodRuleService.GetProducts
            Return Listed(_data.Products.Where(Function(p) Not activeOnly OrElse InEffect(p.Status, p.EffectiveDt, p.EndDt, Date.Today)),
                          If(withBlank, New cProductReadOnly, Nothing))
        End Function

        Public Function GetProduct(ByVal prodID As Guid) As cProductReadOnly Implements IFoodRuleService.GetProduct
            ' Nothing when no product has the ID.
            Return _data.Products.FirstOrDefault(Function(p) p.ID = prodID)
        End Function

        Public Function GetContainers(ByVal activeOnly As Boolean, ByVal withBlank As Boolean) As ClientList(Of cProdContainerReadOnly) Implements IFoodRuleService.GetContainers
            Return Containers(_containers, activeOnly, If(withBlank, New cProdContainerReadOnly, Nothing))
        End Function

        Public Function GetContainers(ByVal foodCategoryID As Guid, ByVal activeOnly As Boolean, ByVal withBlank As Boolean) As ClientList(Of cProdContainerReadOnly) Implements IFoodRuleService.GetContainers
            ' Filters on the category copied from the product in the constructor; the blank entry
            ' carries the requested category.
            Return Containers(_containers.Where(Function(c) c.FoodCategoryID = foodCategoryID), activeOnly,
                              If(withBlank, New cProdContainerReadOnly With {.FoodCategoryID = foodCategoryID}, Nothing))
        End Function

        Public Function GetDetailProducts(ByVal containerID As Guid, ByVal activeOnly As Boolean, ByVal withBlank As Boolean) As ClientList(Of cDetailProductReadOnly) Implements IFoodRuleService.GetDetailProducts
            ' Detail products are checked without a status: Nothing passes the "D" test, so only
            ' their dates decide.
            Return Listed(_data.DetailProducts.Where(Function(d) d.PCon_ID = containerID AndAlso (Not activeOnly OrElse InEffect(Nothing, d.EffectiveDt, d.EndDt, Date.Today))),
                          If(withBlank, New cDetailProductReadOnly With {.PCon_ID = containerID}, Nothing))
        End Function

        Public Function GetParticipantProfile(ByVal id As Guid) As cPProfileReadOnly Implements IFoodRuleService.GetParticipantProfile
            ' Nothing when no profile has the ID.
            Return _data.Profiles.FirstOrDefault(Function(p) p.ID = id)
        End Function

        ''' <summary>
        ''' The profile of the type, breastfeeding level, special diet and multiples whose age
        ''' range holds ageMonths; a profile with a breastfeeding level is preferred to one for any
        ''' level. Without an age only profiles without an age range match. Nothing when none.
        ''' </summary>
        Public Function GetParticipantProfile(ByVal participantTypeCd As String, ByVal bfLevel As String, ByVal specialDiet As Boolean, ByVal multiples As Boolean, ByVal ageMonths As Byte?) As cPProfileReadOnly Implements IFoodRuleService.GetParticipantProfile
            ' A profile with a blank BFLevelCd accepts any level, and a missing age bound is open
            ' when an age is given. OrderBy puts False before True, so profiles with a level come
            ' first; it is stable, so ties keep file order and the first one wins. E.g. when a
            ' profile with the requested level and one without a level both match, the one with
            ' the level is returned.
            Return _data.Profiles.Where(Function(p) p.ParticipantTypeCd = participantTypeCd AndAlso
                                            (String.IsNullOrEmpty(p.BFLevelCd) OrElse p.BFLevelCd = bfLevel) AndAlso
                                            p.SpecialDietIn = specialDiet AndAlso p.MultiplesIn = multiples AndAlso
                                            If(ageMonths.HasValue,
                                               (Not p.MinAgeMoNr.HasValue OrElse ageMonths.Value >= p.MinAgeMoNr.Value) AndAlso (Not p.MaxAgeMoNr.HasValue OrElse ageMonths.Value <= p.MaxAgeMoNr.Value),
                                               Not p.MinAgeMoNr.HasValue AndAlso Not p.MaxAgeMoNr.HasValue)) _
                                 .OrderBy(Function(p) String.IsNullOrEmpty(p.BFLevelCd)).FirstOrDefault()
        End Function

        Public Function GetModelRxsForProfile(ByVal profileID As Guid, ByVal activeOnly As Boolean, ByVal withBlank As Boolean) As ClientList(Of cModelForProfile) Implements IFoodRuleService.GetModelRxsForProfile
            ' activeOnly False passes no date, so every model of the profile is returned; True
            ' checks against today.
            Return Models(profileID, If(activeOnly, Date.Today, CType(Nothing, Date?)), withBlank)
        End Function

        Public Function GetModelRxsForProfile(ByVal profileID As Guid, ByVal asOf As Date, ByVal withBlank As Boolean) As ClientList(Of cModelForProfile) Implements IFoodRuleService.GetModelRxsForProfile
            ' Only the day of asOf counts.
            Return Models(profileID, asOf.Date, withBlank)
        End Function

#End Region

#Region " Private Methods "

        Private Shared Function InEffect(ByVal status As String, ByVal effectiveDt As DateTimeOffset, ByVal endDt As DateTimeOffset, ByVal asOf As Date) As Boolean
            ' Both ends are inclusive and compared by day, each in its value's own offset; status
            ' "D" is never in effect. E.g. an end on the check day still counts, and an end on the
            ' day before does not.
            Return status <> "D" AndAlso effectiveDt.Date <= asOf AndAlso endDt.Date >= asOf
        End Function

        Private Shared Function Listed(Of T As Class)(ByVal items As IEnumerable(Of T), ByVal blank As T) As ClientList(Of T)
            ' The items keep their order, and the blank entry goes in front.
            Dim list As New ClientList(Of T)(items)
            If blank IsNot Nothing Then list.Insert(0, blank)
            Return list
        End Function

        Private Shared Function Containers(ByVal items As IEnumerable(Of cProdContainerReadOnly), ByVal activeOnly As Boolean, ByVal blank As cProdContainerReadOnly) As ClientList(Of cProdContainerReadOnly)
            Return Listed(items.Where(Function(c) Not activeOnly OrElse InEffect(c.Status, c.EffectiveDt, c.EndDt, Date.Today)), blank)
        End Function

        Private Function Models(ByVal profileID As Guid, ByVal asOf As Date?, ByVal withBlank As Boolean) As ClientList(Of cModelForProfile)
            ' Sorted by DisplaySeqNr before the blank entry is inserted, so the blank entry stays
            ' first.
            Return Listed(_data.Models.Where(Function(m) m.PPro_ID = profileID AndAlso (Not asOf.HasValue OrElse InEffect(Nothing, m.EffectiveDt, m.EndDt, asOf.Value))).OrderBy(Function(m) m.DisplaySeqNr),
                          If(withBlank, New cModelForProfile With {.PPro_ID = profileID}, Nothing))
        End Function

#End Region

    End Class

End Namespace
