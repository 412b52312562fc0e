Namespace TALMEBEX.SystemParameterController.Interface.BusinessEntities

    ''' <summary>
    ''' A system parameter; the value is in CharacterValue or IntegerValue depending on the parameter.
    ''' </summary>
    Public Class cSystemParameter
        Public Property Name As String
        Public Property CharacterValue As String
        Public Property IntegerValue As Integer
    End Class

End Namespace
