Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities

Namespace TALMEBEX.ErrorMessageController.Interface.Services

    Public Interface IErrorMessageService
        ''' <summary>A new copy of the message (callers fill its placeholders in place); Nothing when unknown.</summary>
        Function GetErrorMessage(ByVal messageNumber As Integer) As cErrorMessage
    End Interface

End Namespace
