Imports System.IO
Imports Newtonsoft.Json
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services

Namespace TALMEBEX.ErrorMessageController

    ''' <summary>
    ''' The messages read once from ErrorMessages.json.
    ''' </summary>
    Public Class ErrorMessageService
        Implements IErrorMessageService

        Private ReadOnly _messages As Dictionary(Of Integer, cErrorMessage)

        Public Sub New(ByVal dataFolder As String)
            ' Keyed by PublicErrorCd; two messages with the same code make ToDictionary throw, and
            ' with it the constructor.
            _messages = JsonConvert.DeserializeObject(Of List(Of cErrorMessage))(File.ReadAllText(Path.Combine(dataFolder, "ErrorMessages.json"))).ToDictionary(Function(m) m.PublicErrorCd)
        End Sub

        Public Function GetErrorMessage(ByVal messageNumber As Integer) As cErrorMessage Implements IErrorMessageService.GetErrorMessage
            Dim message As cErrorMessage = Nothing
            ' An unknown number gives Nothing, not an exception.
            If Not _messages.TryGetValue(messageNumber, message) Then Return Nothing
            ' Built field by field, so the cached entry itself is never handed out and stays as
            ' read from the file.
            Return New cErrorMessage With {.PublicErrorCd = message.PublicErrorCd, .PublicErrorDc = message.PublicErrorDc, .MessageBoxType = message.MessageBoxType}
        End Function

    End Class

End Namespace
