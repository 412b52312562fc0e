Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace TALMEBEX.CodeController.Interface.BusinessEntities

    ''' <summary>
    ''' An entry of a code table. Status "A" = active, "I" = inactive.
    ''' </summary>
    Public Class cCode
        Public Property CodeTableNr As Integer
        Public Property AssignedCd As String = String.Empty
        Public Property LongDc As String = String.Empty
        Public Property Status As String = "A"
    End Class

    ''' <summary>
    ''' The entries of one code table, as GetCodeList returns them.
    ''' </summary>
    Public Class cCodeTable
        Public Property cCodeList As New ClientList(Of cCode)
    End Class

End Namespace
