Namespace TALMEBEX.Infrastructure.Control

    ''' <summary>
    ''' The kind of value an entry control accepts (see WICExtender.SetValueType): free text, or
    ''' digits only (Int32, AcceptedTypeNumeric), or digits with one decimal point
    ''' (AcceptedTypeDecimal).
    ''' </summary>
    Public Enum AcceptedType
        [String]
        Text
        Int32
        AcceptedTypeNumeric
        AcceptedTypeDecimal
    End Enum

End Namespace
