Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' A participant type ("P", "B", "N", "I", "C") from the date it was recorded, with the
    ''' breastfeeding level (code table 34) recorded with it.
    ''' </summary>
    Public Class cParticipantType
        Public Property ParticipantTypeCD As String
        Public Property RecordedDt As DateTimeOffset
        Public Property BFLevelCd As String

        Public ReadOnly Property ParticipantTypeDescription As String
            Get
                Select Case If(ParticipantTypeCD, String.Empty).Trim
                    Case "P" : Return "Pregnant"
                    Case "B" : Return "Breastfeeding"
                    Case "N" : Return "Postpartum"
                    Case "I" : Return "Infant"
                    Case "C" : Return "Child"
                    Case Else : Return ParticipantTypeCD
                End Select
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A WIC status of the participant from StatusDt ("A" active, "D" do not reissue, "T", "W",
    ''' "I", "P" pending); Status is its text.
    ''' </summary>
    Public Class cParticipantStatus
        Public Property WICStatusCd As String
        Public Property Status As String
        Public Property StatusDt As DateTimeOffset
        Public Property DeceasedIn As Boolean
    End Class

    ''' <summary>
    ''' The participant's membership of an income family.
    ''' </summary>
    Public Class cParticipantIncFamily
        Public Property IncF_ID As Guid
    End Class

    ''' <summary>
    ''' An income family: the EBT card and economic unit of its card holder.
    ''' </summary>
    Public Class cIncomeFamily
        Public Property ID As Guid
        Public Property CardNr As String
        Public Property EconomicUnitNr As Long
        ''' <summary>The card holder's name, first name first.</summary>
        Public Property CardholderNm As String
    End Class

    ''' <summary>
    ''' A benefit issuance (SFI) of the participant, for one package, with its food items.
    ''' EBTIssueTypeCd "ISSU" = issued, "REMO" = removed.
    ''' </summary>
    Public Class cParticipantEBTIssuance
        Public Property SFI_ID As Guid
        Public Property PRx_ID As Guid
        Public Property EBTIssueTypeCd As String
        Public Property CreateDtAsSaved As DateTimeOffset?
        Public Property FirstUseDtAsSaved As DateTimeOffset?
        Public Property cFIFoodItemList As New ClientList(Of cFIFoodItem)
        ''' <summary>Issuances are read from the store here, so none is new.</summary>
        Public ReadOnly Property isNew As Boolean
    End Class

    ''' <summary>
    ''' A food item issued on an issuance (SFI): the category and container with the quantity.
    ''' CategoryNr and SubcategoryNr form the card item code "CCSSS".
    ''' </summary>
    Public Class cFIFoodItem
        Public Property SFI_ID As Guid
        Public Property FoodCategoryID As Guid
        Public Property ContainerID As Guid
        Public Property CategoryNr As Integer
        Public Property SubcategoryNr As Integer
        Public Property ItemQt As Decimal
    End Class

    ''' <summary>
    ''' A food container on a package, keyed by container, row (ContainerDuplicationNr) and
    ''' month code (OddEvenCd), with its medical document.
    ''' </summary>
    Public Class cParticipantRXProdContainer

        Public Sub New()
        End Sub

        Public Sub New(ByVal prxID As Guid, ByVal pconID As Guid)
            Me.PRx_ID = prxID
            Me.PCon_ID = pconID
            _isNew = True
        End Sub

        Public Property PRx_ID As Guid
        Public Property PCon_ID As Guid
        Public Property ContainerDuplicationNr As Long?
        Public Property OddEvenCd As String
        Public Property DirectShipIn As Boolean
        Public Property MedDoc_ID As Guid?
        Public ReadOnly Property isNew As Boolean

        Friend Sub MarkSaved()
            _isNew = False
        End Sub

        Friend Function Copy(ByVal prxID As Guid) As cParticipantRXProdContainer
            Dim result As cParticipantRXProdContainer = CType(MemberwiseClone(), cParticipantRXProdContainer)
            result.PRx_ID = prxID
            result._isNew = True
            Return result
        End Function
    End Class

End Namespace
