Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace TALMEBEX.FoodRuleController.Interface.Services

    ''' <summary>
    ''' The food rules. In the list methods activeOnly keeps only the entries in effect today
    ''' (Status not "D" and today within EffectiveDt..EndDt) and withBlank puts an empty entry
    ''' (ID Guid.Empty, blank texts, open dates) first. Each call returns a new list.
    ''' </summary>
    Public Interface IFoodRuleService
        Function GetFoodCategories(ByVal activeOnly As Boolean, ByVal withBlank As Boolean) As ClientList(Of cFoodCategoryReadOnly)
        Function GetProducts(ByVal activeOnly As Boolean, ByVal withBlank As Boolean) As ClientList(Of cProductReadOnly)
        Function GetProduct(ByVal prodID As Guid) As cProductReadOnly
        Function GetContainers(ByVal activeOnly As Boolean, ByVal withBlank As Boolean) As ClientList(Of cProdContainerReadOnly)
        Function GetContainers(ByVal foodCategoryID As Guid, ByVal activeOnly As Boolean, ByVal withBlank As Boolean) As ClientList(Of cProdContainerReadOnly)
        Function GetDetailProducts(ByVal containerID As Guid, ByVal activeOnly As Boolean, ByVal withBlank As Boolean) As ClientList(Of cDetailProductReadOnly)
        Function GetParticipantProfile(ByVal id As Guid) As cPProfileReadOnly
        Function GetParticipantProfile(ByVal participantTypeCd As String, ByVal bfLevel As String, ByVal specialDiet As Boolean, ByVal multiples As Boolean, ByVal ageMonths As Byte?) As cPProfileReadOnly
        ''' <summary>The profile's models by DisplaySeqNr; activeOnly = those in effect today.</summary>
        Function GetModelRxsForProfile(ByVal profileID As Guid, ByVal activeOnly As Boolean, ByVal withBlank As Boolean) As ClientList(Of cModelForProfile)
        ''' <summary>The profile's models in effect on asOf, by DisplaySeqNr.</summary>
        Function GetModelRxsForProfile(ByVal profileID As Guid, ByVal asOf As Date, ByVal withBlank As Boolean) As ClientList(Of cModelForProfile)
    End Interface

End Namespace
