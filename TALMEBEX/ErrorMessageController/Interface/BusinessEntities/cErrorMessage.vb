Namespace TALMEBEX.ErrorMessageController.Interface.BusinessEntities

    ''' <summary>
    ''' A numbered message. PublicErrorDc is a String.Format pattern ({0}, {1}, ...);
    ''' MessageBoxType is the MessageBoxIcon value (16 error, 32 question, 48 warning, 64 information).
    ''' </summary>
    Public Class cErrorMessage
        Public Property PublicErrorCd As Integer
        Public Property PublicErrorDc As String
        Public Property MessageBoxType As Integer
    End Class

End Namespace
