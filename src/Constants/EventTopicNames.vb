' Exposes the inherited infrastructure event-topic names under this module's Constants namespace,
' adding none.
Namespace Constants
    Public Class EventTopicNames
        Inherits Infrastructure.Interface.Constants.EventTopicNames


    End Class
End Namespace
