' Stand-in for the outside EDISDataDefinitions library (EBT card data), written from the module's
' callers.

Namespace EDISDataDefinitions

    ''' <summary>
    ''' Benefits read from an EBT card: parallel lists of item codes ("CCSSS") and their available
    ''' units (in hundredths, as text).
    ''' </summary>
    Public Class BenefitsData

        Public Property ItemCode As New List(Of String)
        Public Property AvailableUnits As New List(Of String)

    End Class

End Namespace
