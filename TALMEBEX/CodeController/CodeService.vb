Imports System.IO
Imports Newtonsoft.Json
Imports TALMEBEX.CodeController.Interface.BusinessEntities
Imports TALMEBEX.CodeController.Interface.Services

Namespace TALMEBEX.CodeController

    ''' <summary>
    ''' The code tables read once from Codes.json (a list of codes, each naming its table).
    ''' </summary>
    Public Class CodeService
        Implements ICodeService

        ''' <summary>
        ''' Every code of every table, in file order; each call filters it again.
        ''' </summary>
        Private ReadOnly _codes As List(Of cCode)

        Public Sub New(ByVal dataFolder As String)
            ' Read once at construction; a missing or unreadable file throws here.
            _codes = JsonConvert.DeserializeObject(Of List(Of cCode))(File.ReadAllText(Path.Combine(dataFolder, "Codes.json")))
        End Sub

        Public Function GetCodeList(ByVal codeTableNr As Integer, ByVal withBlank As Boolean) As cCodeTable Implements ICodeService.GetCodeList
            ' Passes activeOnly False, so inactive codes are included.
            Return GetCodeList(codeTableNr, withBlank, False)
        End Function

        Public Function GetCodeList(ByVal codeTableNr As Integer, ByVal withBlank As Boolean, ByVal activeOnly As Boolean) As cCodeTable Implements ICodeService.GetCodeList
            Dim table As New cCodeTable
            ' The blank entry carries only the table number; the rest are cCode's defaults, so its
            ' Status is "A".
            If withBlank Then table.cCodeList.Add(New cCode With {.CodeTableNr = codeTableNr})
            table.cCodeList.AddRange(_codes.Where(Function(c) c.CodeTableNr = codeTableNr AndAlso (Not activeOnly OrElse c.Status = "A")))
            Return table
        End Function

        Public Function GetCodeDescription(ByVal codeTableNr As Integer, ByVal assignedCd As String) As String Implements ICodeService.GetCodeDescription
            ' The first match in file order; Nothing when the table has no such code.
            Return _codes.Where(Function(c) c.CodeTableNr = codeTableNr AndAlso c.AssignedCd = assignedCd).Select(Function(c) c.LongDc).FirstOrDefault()
        End Function

    End Class

End Namespace
