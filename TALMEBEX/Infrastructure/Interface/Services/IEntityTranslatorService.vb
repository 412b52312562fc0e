Namespace TALMEBEX.Infrastructure.Interface.Services

    ''' <summary>
    ''' The registry of translators between service contracts and business entities. The Food
    ''' Package module only requires it among the work item's services; it calls no member.
    ''' </summary>
    Public Interface IEntityTranslatorService
    End Interface

    ''' <summary>
    ''' The entity translator service the shell registers. The module's entities are read
    ''' directly from the data files, so no translator is registered in it.
    ''' </summary>
    Public Class EntityTranslatorService
        Implements IEntityTranslatorService
    End Class

End Namespace
