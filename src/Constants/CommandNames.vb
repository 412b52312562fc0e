' Exposes the inherited infrastructure command-name constants under this module's Constants
' namespace, adding none.
Namespace Constants
    Public Class CommandNames
        Inherits Infrastructure.Interface.Constants.CommandNames

    End Class
End Namespace
