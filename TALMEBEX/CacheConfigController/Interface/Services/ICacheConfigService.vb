Namespace TALMEBEX.CacheConfigController.Interface.Services

    Public Interface ICacheConfigService
        ''' <summary>Whether the cached reference data of the area can be used now (1 = food reference data).</summary>
        Function IsDataAvailable(ByVal cacheArea As Integer) As Boolean
    End Interface

End Namespace
