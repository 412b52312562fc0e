' Exposes the inherited infrastructure workspace names under this module's Constants namespace,
' adding none.
Namespace Constants
    Public Class WorkspaceNames
        Inherits Infrastructure.Interface.Constants.WorkspaceNames

    End Class
End Namespace
