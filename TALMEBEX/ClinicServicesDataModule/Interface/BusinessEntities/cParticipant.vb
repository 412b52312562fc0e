Imports Newtonsoft.Json
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' A participant of the benefit family with its food packages, participant types (with the
    ''' breastfeeding level recorded with them), statuses and EBT issuances. The display
    ''' properties feed the participant header.
    ''' </summary>
    Public Class cParticipant

#Region " Constants "

        Private Const DateFormat As String = "MM/dd/yyyy"
        ''' <summary>Children older than this many months are over age.</summary>
        Private Const MaxChildAgeMonths As Integer = 59

#End Region

#Region " Stored Properties "

        Public Property ID As Guid
        Public Property FirstName As String
        Public Property LastName As String
        Public Property BirthDt As DateTimeOffset?
        Public Property CertEndDt As DateTimeOffset?
        ''' <summary>Expected delivery date (women).</summary>
        Public Property EDD As DateTimeOffset?
        ''' <summary>Gestational age at birth in weeks (infants and children).</summary>
        Public Property GestationalAgeWkNr As Integer?
        ''' <summary>Code table 57.</summary>
        Public Property FIIssuanceCd As String
        Public Property isAllowedRxIn As Boolean
        Public Property IsFosterChild As Boolean
        Public Property MultiplesIn As Boolean
        Public Property HasPermissionToImportFromHIE As Boolean
        Public Property CurrentParticipantIncFamily As cParticipantIncFamily
        Public Property cParticipantTypeList As New ClientList(Of cParticipantType)
        Public Property cParticipantStatusList As New ClientList(Of cParticipantStatus)
        Public Property cParticipantEBTIssuanceList As New ClientList(Of cParticipantEBTIssuance)
        Public Property cParticipantRXList As New ClientList(Of cParticipantRX)

#End Region

#Region " Working Properties "

        Public ReadOnly Property cParticipantRXDeletedList As New ClientList(Of cParticipantRX)

        ''' <summary>When False, pending ("P") statuses are passed over by MostRecentParticipantStatus.</summary>
        <JsonIgnore>
        Public Property IncludePending As Boolean

        ''' <summary>The description of the current breastfeeding level (code table 34), set by the data module.</summary>
        Public Property BreastfeedingDescription As String
            Get
                Return _breastfeedingDescription
            End Get
            Friend Set(ByVal value As String)
                _breastfeedingDescription = value
            End Set
        End Property
        Private _breastfeedingDescription As String = String.Empty

        Public ReadOnly Property BirthDtDate As Date?
            Get
                Return If(BirthDt.HasValue, BirthDt.Value.Date, CType(Nothing, Date?))
            End Get
        End Property

        Public ReadOnly Property CurrentParticipantType As cParticipantType
            Get
                Return If(GetLatestParticipantType(Date.Today), cParticipantTypeList.OrderBy(Function(t) t.RecordedDt).LastOrDefault())
            End Get
        End Property

        Public ReadOnly Property MostRecentParticipantStatus As cParticipantStatus
            Get
                Return cParticipantStatusList.Where(Function(s) IncludePending OrElse s.WICStatusCd.Trim <> "P").OrderBy(Function(s) s.StatusDt).LastOrDefault()
            End Get
        End Property

        Friend ReadOnly Property IsOverAge As Boolean
            Get
                Dim type As cParticipantType = CurrentParticipantType
                Return type IsNot Nothing AndAlso type.ParticipantTypeCD.Trim = "C" AndAlso BirthDtDate.HasValue AndAlso CalculateAgeInMonths(BirthDtDate.Value, Date.Today) > MaxChildAgeMonths
            End Get
        End Property

        Friend ReadOnly Property IsDeceased As Boolean
            Get
                Return cParticipantStatusList.Any(Function(s) s.DeceasedIn)
            End Get
        End Property

#End Region

#Region " Header Display Properties "

        Public ReadOnly Property FullNameFirstNameFirst As String
            Get
                Return (FirstName & " " & LastName).Trim
            End Get
        End Property

        ''' <summary>Example: "3 yrs 9 mos", "2 mos".</summary>
        Public ReadOnly Property AgeDisplay As String
            Get
                If Not BirthDtDate.HasValue Then Return String.Empty
                Dim months As Integer = Math.Max(0, CalculateAgeInMonths(BirthDtDate.Value, Date.Today))
                If months < 12 Then Return months & " mos"
                Return (months \ 12) & " yrs " & (months Mod 12) & " mos"
            End Get
        End Property

        Public ReadOnly Property BirthDtDisplay As String
            Get
                Return FormatDate(BirthDt)
            End Get
        End Property

        Public ReadOnly Property CategoryDescription As String
            Get
                Dim type As cParticipantType = CurrentParticipantType
                Return If(type Is Nothing, String.Empty, type.ParticipantTypeDescription)
            End Get
        End Property

        Public ReadOnly Property CertEndDisplay As String
            Get
                Return FormatDate(CertEndDt)
            End Get
        End Property

        Public ReadOnly Property WICStatusDescription As String
            Get
                Dim status As cParticipantStatus = MostRecentParticipantStatus
                Return If(status Is Nothing, String.Empty, status.Status)
            End Get
        End Property

        Public ReadOnly Property EDDDisplay As String
            Get
                Return FormatDate(EDD)
            End Get
        End Property

        Public ReadOnly Property GestationalAgeDisplay As String
            Get
                Return If(GestationalAgeWkNr.HasValue, GestationalAgeWkNr.Value & " wks", String.Empty)
            End Get
        End Property

        ''' <summary>Weeks of pregnancy today, from the EDD (40 weeks), while the participant is pregnant.</summary>
        Public ReadOnly Property WeeksGestationDisplay As String
            Get
                Dim type As cParticipantType = CurrentParticipantType
                If Not EDD.HasValue OrElse type Is Nothing OrElse type.ParticipantTypeCD.Trim <> "P" Then Return String.Empty
                Return Math.Max(0, 40 - CInt(Math.Ceiling((EDD.Value.Date - Date.Today).TotalDays / 7))) & " wks"
            End Get
        End Property

        ''' <summary>The first-use date of the latest food benefit issuance.</summary>
        Public ReadOnly Property LastFBDisplay As String
            Get
                Return FormatDate(cParticipantEBTIssuanceList.Where(Function(i) i.FirstUseDtAsSaved.HasValue).Select(Function(i) i.FirstUseDtAsSaved).Max())
            End Get
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Whole months from birthDate to asOf; negative when asOf is before the birth.
        ''' Example: 10 Mar 2023 to 9 Dec 2026 gives 44.
        ''' </summary>
        Public Function CalculateAgeInMonths(ByVal birthDate As Date, ByVal asOf As Date) As Integer
            Dim months As Integer = (asOf.Year - birthDate.Year) * 12 + asOf.Month - birthDate.Month
            If asOf.Day < birthDate.Day Then months -= 1
            Return months
        End Function

        ''' <summary>The type recorded last on or before asOf; Nothing when none was recorded by then.</summary>
        Public Function GetLatestParticipantType(ByVal asOf As Date) As cParticipantType
            Return cParticipantTypeList.Where(Function(t) t.RecordedDt.Date <= asOf.Date).OrderBy(Function(t) t.RecordedDt).LastOrDefault()
        End Function

        ''' <summary>
        ''' The breastfeeding level (code table 34) of the type in effect on asOf or, when none was
        ''' recorded by then, of the first type recorded within the period. "" when there is none.
        ''' </summary>
        Public Function GetBFLevel(ByVal asOf As Date, ByVal periodStart As Date, ByVal periodEnd As Date) As String
            Dim type As cParticipantType = GetLatestParticipantType(asOf)
            If type Is Nothing Then type = cParticipantTypeList.Where(Function(t) t.RecordedDt.Date >= periodStart.Date AndAlso t.RecordedDt.Date <= periodEnd.Date).OrderBy(Function(t) t.RecordedDt).FirstOrDefault()
            Return If(type Is Nothing OrElse type.BFLevelCd Is Nothing, String.Empty, type.BFLevelCd.Trim)
        End Function

        ''' <summary>
        ''' True for a breastfeeding woman whose breastfeeding level for the period is full formula
        ''' ("FORM"): she then gets no food benefits on the package.
        ''' </summary>
        Public Function IsMomBFLevelFullFOrmula(ByVal rx As cParticipantRX, ByVal periodStart As Date, ByVal periodEnd As Date) As Boolean
            Dim type As cParticipantType = If(GetLatestParticipantType(periodEnd), CurrentParticipantType)
            Return type IsNot Nothing AndAlso type.ParticipantTypeCD.Trim = "B" AndAlso GetBFLevel(periodEnd, periodStart, periodEnd) = "FORM"
        End Function

        Public Function Multiples() As Boolean
            Return MultiplesIn
        End Function

        ''' <summary>
        ''' A copy with its own lists; the packages are cloned with copies of their DataSets, so
        ''' later edits of the live packages do not reach the copy.
        ''' </summary>
        Public Function CloneMe() As cParticipant
            Dim copy As cParticipant = CType(MemberwiseClone(), cParticipant)
            copy.cParticipantTypeList = New ClientList(Of cParticipantType)(cParticipantTypeList)
            copy.cParticipantStatusList = New ClientList(Of cParticipantStatus)(cParticipantStatusList)
            copy.cParticipantEBTIssuanceList = New ClientList(Of cParticipantEBTIssuance)(cParticipantEBTIssuanceList)
            copy.cParticipantRXList = New ClientList(Of cParticipantRX)(cParticipantRXList.Select(Function(rx) rx.CloneMe()))
            copy._cParticipantRXDeletedList = New ClientList(Of cParticipantRX)(cParticipantRXDeletedList)
            Return copy
        End Function

#End Region

#Region " Private Methods "

        Private Shared Function FormatDate(ByVal value As DateTimeOffset?) As String
            Return If(value.HasValue, value.Value.ToString(DateFormat), String.Empty)
        End Function

#End Region

    End Class

End Namespace
