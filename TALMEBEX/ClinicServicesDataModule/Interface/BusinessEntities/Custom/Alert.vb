Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom

    ''' <summary>
    ''' A food benefit alert: the message number and text under a title, grouped by EntityId.
    ''' An alert made without its text carries the message's Parameters; the text is filled in
    ''' when it is shown.
    ''' </summary>
    Public Class Alert
        Public Property EntityId As Guid
        Public Property Number As String
        Public Property Title As String
        Public Property Alert As String
        Public Property Parameters As String()
    End Class

End Namespace
