Imports TALMEBEX.CodeController.Interface.BusinessEntities

Namespace TALMEBEX.CodeController.Interface.Services

    ''' <summary>
    ''' The code tables. In GetCodeList withBlank puts an empty entry (AssignedCd and LongDc "")
    ''' first, for the lists whose bound value may be blank; activeOnly keeps the Status "A"
    ''' entries (the two-argument form returns them all).
    ''' </summary>
    Public Interface ICodeService
        Function GetCodeList(ByVal codeTableNr As Integer, ByVal withBlank As Boolean) As cCodeTable
        Function GetCodeList(ByVal codeTableNr As Integer, ByVal withBlank As Boolean, ByVal activeOnly As Boolean) As cCodeTable
        ''' <summary>The LongDc of the code, Nothing when the table has no such code.</summary>
        Function GetCodeDescription(ByVal codeTableNr As Integer, ByVal assignedCd As String) As String
    End Interface

End Namespace
