Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities

Namespace TALMEBEX.SystemParameterController.Interface.Services

    Public Interface ISystemParameterService
        ''' <summary>The parameter of that name, the case ignored; Nothing when absent.</summary>
        Function GetSystemParameter(ByVal name As String) As cSystemParameter
    End Interface

End Namespace
