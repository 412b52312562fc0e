' Holds the work item state key under which the documentation popup's Boolean event flag is
' stored.
Namespace Constants
    Public Class WorkItemStateNames

        Public Const ViewLevel As String = "ViewLevel"
    End Class
End Namespace
