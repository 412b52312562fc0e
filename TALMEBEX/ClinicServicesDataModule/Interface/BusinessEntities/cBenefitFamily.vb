Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' The benefit family: its participants, its income families and its issuance day. The root
    ''' object of the family data file.
    ''' </summary>
    Public Class cBenefitFamily

#Region " Properties "

        Public Property ID As Guid
        Public Property FFFamilyID As Integer
        ''' <summary>The family's floating issuance day; 1 or less = calendar month.</summary>
        Public Property FloatingDayNr As Integer
        Public Property EndorserFullNameFirstNameFirst As String
        Public Property AllParticipants As New ClientList(Of cParticipant)
        Public Property cIncomeFamilyList As New ClientList(Of cIncomeFamily)

        ''' <summary>
        ''' Set by the data module: when False, over-age and deceased participants are left out
        ''' of CurrentParticipants.
        ''' </summary>
        Friend Property ShowingOverAgeAndDeceased As Boolean

        ''' <summary>
        ''' The participants shown on the screens, read anew on every call.
        ''' </summary>
        Public ReadOnly Property CurrentParticipants As ClientList(Of cParticipant)
            Get
                Return New ClientList(Of cParticipant)(AllParticipants.Where(Function(p) ShowingOverAgeAndDeceased OrElse Not (p.IsOverAge OrElse p.IsDeceased)))
            End Get
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' The floating day in the current month: its last day when the month is shorter.
        ''' </summary>
        Public Function FamilyFloatingDayToUse() As Integer
            Return Math.Min(FloatingDayNr, Date.DaysInMonth(Date.Today.Year, Date.Today.Month))
        End Function

        ''' <summary>
        ''' The income family whose card holder has the given name (first name first).
        ''' </summary>
        Public Function GetIncomeFamily(ByVal fullNameFirstNameFirst As String) As cIncomeFamily
            Return cIncomeFamilyList.FirstOrDefault(Function(f) String.Equals(f.CardholderNm, fullNameFirstNameFirst, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetIncomeFamily(ByVal incomeFamilyID As Guid) As cIncomeFamily
            Return cIncomeFamilyList.FirstOrDefault(Function(f) f.ID = incomeFamilyID)
        End Function

#End Region

    End Class

End Namespace
