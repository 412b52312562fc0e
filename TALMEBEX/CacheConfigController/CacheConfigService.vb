Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports TALMEBEX.CacheConfigController.Interface.Services

Namespace TALMEBEX.CacheConfigController

    ''' <summary>
    ''' Tells, on each call, whether the data files of a cache area are present and readable.
    ''' Area 1 is the food reference data: FoodRules.json and Codes.json.
    ''' </summary>
    Public Class CacheConfigService
        Implements ICacheConfigService

        ''' <summary>
        ''' Folder combined with each file name; set once by the constructor.
        ''' </summary>
        Private ReadOnly _dataFolder As String

        Public Sub New(ByVal dataFolder As String)
            _dataFolder = dataFolder
        End Sub

        Public Function IsDataAvailable(ByVal cacheArea As Integer) As Boolean Implements ICacheConfigService.IsDataAvailable
            ' Only area 1 is known; any other number answers False.
            Select Case cacheArea
                Case 1
                    ' AndAlso reads Codes.json only when FoodRules.json passes.
                    Return Readable("FoodRules.json") AndAlso Readable("Codes.json")
                Case Else
                    Return False
            End Select
        End Function

        Private Function Readable(ByVal fileName As String) As Boolean
            Dim filePath As String = Path.Combine(_dataFolder, fileName)
            If Not File.Exists(filePath) Then Return False
            Try
                ' The whole file is parsed on every call and the result discarded; only whether it
                ' parses counts, so an empty or truncated file answers False.
                JToken.Parse(File.ReadAllText(filePath))
                Return True
            Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Return False
            End Try
        End Function

    End Class

End Namespace
