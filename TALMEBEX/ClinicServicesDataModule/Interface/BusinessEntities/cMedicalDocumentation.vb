Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports Microsoft.Practices.EnterpriseLibrary.Validation.Validators
Imports Newtonsoft.Json
Imports TALMEBEX.Infrastructure.Interface

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' A documentation record of a food package: a medical prescription or a religious need,
    ''' numbered on the package by its Doc ID (DocumentationIDNr).
    ''' </summary>
    <HasSelfValidation()> _
    Public Class cMedicalDocumentation
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Only the two flag properties raise this, through SetValue and only on a real change. The
        ''' other properties and DisplayMedDocNr raise nothing.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region " Constructors "

        ''' <summary>
        ''' This constructor leaves ID as Guid.Empty, isNew False and both flags False.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>A new medical document of the package, effective now.</summary>
        Public Sub New(ByVal isNew As Boolean, ByVal prxID As Guid)
            ' The read-only isNew has no setter, so it is set through its backing field.
            _isNew = isNew
            ID = Guid.NewGuid
            PRx_ID = prxID
            EffectiveDt = DateTimeOffset.Now
            ' The field is set directly, so no PropertyChanged is raised during construction. A
            ' new record starts as medical documentation.
            _medicalDocumentationIn = True
        End Sub

#End Region

#Region " Stored Properties "

        Public Property ID As Guid
        Public Property PRx_ID As Guid
        Public Property EffectiveDt As DateTimeOffset
        ''' <summary>
        ''' As a Byte, the Doc ID ranges from 0 to 255. 0 means none: DisplayMedDocNr shows it as ""
        ''' and ValidateRequired reports it.
        ''' </summary>
        Public Property DocumentationIDNr As Byte
        Public Property SpclForRenewDt As DateTimeOffset?
        Public Property PrescribingAuthNm As String
        Public Property ApprovedByNm As String
        Public Property MedicalDetail As String
        ''' <summary>Code table 87.</summary>
        Public Property MedicalDiagCd As String
        Public Property ModifiedDt As DateTimeOffset?
        Public Property ModifiedUserName As String

        ''' <summary>
        ''' The two flags are independent. When both are True, ValidateRequired checks the medical
        ''' fields and Additional Details.
        ''' </summary>
        Public Property MedicalDocumentationIn As Boolean
            Get
                Return _medicalDocumentationIn
            End Get
            Set(ByVal value As Boolean)
                SetValue(_medicalDocumentationIn, value)
            End Set
        End Property
        Private _medicalDocumentationIn As Boolean

        Public Property ReligiousNeedIn As Boolean
            Get
                Return _religiousNeedIn
            End Get
            Set(ByVal value As Boolean)
                SetValue(_religiousNeedIn, value)
            End Set
        End Property
        Private _religiousNeedIn As Boolean

#End Region

#Region " Working Properties "

        ''' <summary>
        ''' This is True for records made with isNew True or by Copy, and MarkSaved clears it.
        ''' </summary>
        Public ReadOnly Property isNew As Boolean

        ''' <summary>The diagnosis text (from an import); MedicalDiagCd is the stored code.</summary>
        <JsonIgnore>
        Public Property MedicalDiagnosis As String

        ''' <summary>The Doc ID as text: "" for none, otherwise the number.</summary>
        <JsonIgnore>
        Public Property DisplayMedDocNr As String
            Get
                ' For example, 3 gives "3" and 0 gives "".
                Return If(DocumentationIDNr > 0, DocumentationIDNr.ToString, String.Empty)
            End Get
            Set(ByVal value As String)
                Dim number As Byte
                ' Blank, non-numeric or out-of-range text such as "abc", "300" or "-1" sets 0
                ' instead of throwing. " 7 " is trimmed and gives 7.
                DocumentationIDNr = If(Byte.TryParse(If(value, String.Empty).Trim, number), number, CByte(0))
            End Set
        End Property

        ''' <summary>
        ''' This is a date-only view of SpclForRenewDt; it is ignored by Json.NET, so only
        ''' SpclForRenewDt is stored.
        ''' </summary>
        <JsonIgnore>
        Public Property SpclForRenewDtDate As Date?
            Get
                ' This takes the date part of the offset's own clock time and drops the offset.
                Return If(SpclForRenewDt.HasValue, SpclForRenewDt.Value.Date, CType(Nothing, Date?))
            End Get
            Set(ByVal value As Date?)
                ' The stored value is midnight of the chosen day. Its offset comes from the Date's
                ' Kind: zero for UTC, otherwise the local zone.
                SpclForRenewDt = If(value.HasValue, New DateTimeOffset(value.Value.Date), CType(Nothing, DateTimeOffset?))
            End Set
        End Property

        Public ReadOnly Property DisplayEffectiveDt As String
            Get
                ' The value is converted to local time first, so the local calendar day is shown.
                ' The "/" in the format is the current culture's date separator.
                Return EffectiveDt.LocalDateTime.ToString("MM/dd/yyyy")
            End Get
        End Property

        Public ReadOnly Property LocalModifiedDate As String
            Get
                ' "hh tt" gives 12-hour time with AM/PM; the result is "" when the record was
                ' never modified.
                Return If(ModifiedDt.HasValue, ModifiedDt.Value.LocalDateTime.ToString("MM/dd/yyyy hh:mm tt"), String.Empty)
            End Get
        End Property

#End Region

#Region " Friend Methods "

        ''' <summary>
        ''' This clears isNew once the record has been saved; as a Friend member it can only be
        ''' called from this assembly.
        ''' </summary>
        Friend Sub MarkSaved()
            _isNew = False
        End Sub

        ''' <summary>A copy for another package, with a new ID.</summary>
        Friend Function Copy(ByVal prxID As Guid) As cMedicalDocumentation
            Dim result As cMedicalDocumentation = CType(MemberwiseClone(), cMedicalDocumentation)
            ' MemberwiseClone copies the event's delegate field. Without this line, the copy would
            ' notify the original's subscribers.
            result.PropertyChangedEvent = Nothing
            ' The copy gets its own ID, but DocumentationIDNr and all other fields carry over
            ' unchanged.
            result.ID = Guid.NewGuid
            result.PRx_ID = prxID
            result._isNew = True
            Return result
        End Function

#End Region

#Region " Validation "

        ''' <summary>
        ''' Required fields (9001, in screen order): medical documentation needs the Rx expiration
        ''' date, diagnosis and prescribing authority, a religious reason its details; both need
        ''' the Doc ID.
        ''' </summary>
        <SelfValidation()> _
        Private Sub ValidateRequired(ByVal results As ValidationResults)
            ' Each missing field adds one result with code 9001 that carries the field name.
            Dim require = Sub(missing As Boolean, name As String)
                              If missing Then results.AddResult(New WICValidationResult(New List(Of String) From {name}, "9001", Me, name))
                          End Sub
            ' Results follow the order of the checks. Example: a medical record with nothing
            ' filled gives four results: Rx Expiration Date, Medical Diagnosis, Prescribing
            ' Authority and Doc ID. With both flags False, only Doc ID can be reported.
            Dim medical As Boolean = MedicalDocumentationIn
            require(medical AndAlso Not SpclForRenewDt.HasValue, "Rx Expiration Date")
            require(medical AndAlso String.IsNullOrWhiteSpace(MedicalDiagCd), "Medical Diagnosis")
            ' A religious need requires only MedicalDetail; the medical fields are checked only
            ' when MedicalDocumentationIn is True.
            require(ReligiousNeedIn AndAlso String.IsNullOrWhiteSpace(MedicalDetail), "Additional Details")
            require(medical AndAlso String.IsNullOrWhiteSpace(PrescribingAuthNm), "Prescribing Authority")
            require(DocumentationIDNr = 0, "Doc ID")
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Taking the field ByRef lets both flag setters share one change check. CallerMemberName
        ''' supplies the calling property's name, such as "MedicalDocumentationIn", as the event's
        ''' property name.
        ''' </summary>
        Private Sub SetValue(Of T)(ByRef field As T, ByVal value As T, <CallerMemberName> Optional ByVal name As String = Nothing)
            ' Object.Equals compares the boxed values, so assigning the current value raises no
            ' event.
            If Object.Equals(field, value) Then Return
            field = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

#End Region

    End Class

End Namespace
