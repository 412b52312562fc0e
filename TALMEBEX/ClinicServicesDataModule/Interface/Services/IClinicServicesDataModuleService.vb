Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace TALMEBEX.ClinicServicesDataModule.Interface.Services

    ''' <summary>
    ''' The clinic data of the benefit family in work: its participants and their food packages,
    ''' the participant and package on screen, issuance periods, and the family's save and
    ''' refresh.
    ''' </summary>
    Public Interface IClinicServicesDataModuleService

        ReadOnly Property BenefitFamily As cBenefitFamily
        ''' <summary>The participant on screen; the first current participant until set.</summary>
        Property CurrentParticipant As cParticipant
        ''' <summary>The package on screen; setting it also makes its participant current.</summary>
        Property CurrentParticipantRx As cParticipantRX
        ReadOnly Property CurrentIncomeFamily As cIncomeFamily
        ''' <summary>All food items issued to the family's participants.</summary>
        ReadOnly Property FIFoodItems As ClientList(Of cFIFoodItem)
        ''' <summary>When True, BenefitFamily.CurrentParticipants includes over-age and deceased participants.</summary>
        Property ShowingOverAgeAndDeceased As Boolean

        Sub AssignBFLevelDescription()
        Sub TryAssignBFLevelDescription(ByVal participant As cParticipant, ByVal rx As cParticipantRX)
        Sub DetermineIssuanceDates(ByVal referenceDate As Date, ByRef periodStart As Date, ByRef periodEnd As Date)
        Function CreateParticipantRxs(ByVal addExtraMonth As Boolean) As Dictionary(Of String, Dictionary(Of Date, Boolean))
        Sub CopyRXProdContainerMedDoc(ByVal newRx As cParticipantRX, ByVal oldRx As cParticipantRX, ByVal doBeforeSave As Boolean)
        Sub ProrateAndParseRxDataset(ByVal rx As cParticipantRX, ByVal rxDataset As DataSet, ByVal modelName As String, ByVal prorateOnly As Boolean)
        Function PrepareParticipantDemograhicsForHIE() As String
        ''' <summary>Writes the family back to the store; True when written.</summary>
        Function SaveBenefitFamily() As Boolean
        ''' <summary>Reads the family again from the store, dropping unsaved changes.</summary>
        Sub RefreshFamily()

    End Interface

End Namespace
