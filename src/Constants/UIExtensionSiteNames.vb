' Exposes the inherited infrastructure UI extension site names under this module's Constants
' namespace.
Namespace Constants
    Public Class UIExtensionSiteNames
        Inherits Infrastructure.Interface.Constants.UIExtensionSiteNames

    End Class
End Namespace
