Imports System.Reflection
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace TALMEBEX.FoodRuleController.Interface.BusinessEntities

    ''' <summary>
    ''' A product container (the item chosen on a food row): FIDc is its FI text, 
    ''' SubcategoryNumberAndName its EBT subcategory. Status "D" = inactive.
    ''' </summary>
    Public Class cProdContainerReadOnly

#Region " Constructors "

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A copy of the container for the given product, in effect only while both are.
        ''' </summary>
        Public Sub New(ByVal container As cProdContainerReadOnly, ByVal product As cProductReadOnly)
            For Each prop As PropertyInfo In GetType(cProdContainerReadOnly).GetProperties()
                If prop.CanWrite AndAlso prop.Name <> NameOf(EffectiveDtDate) Then prop.SetValue(Me, prop.GetValue(container, Nothing), Nothing)
            Next
            Prod_ID = product.ID
            If product.EffectiveDt > EffectiveDt Then EffectiveDt = product.EffectiveDt
            If product.EndDt < EndDt Then EndDt = product.EndDt
        End Sub

#End Region

#Region " Properties "

        Public Property ID As Guid
        Public Property Prod_ID As Guid
        Public Property FoodCategoryID As Guid
        Public Property FIDc As String = String.Empty
        Public Property SubcategoryNumberAndName As String = String.Empty
        ''' <summary>Code table 46.</summary>
        Public Property ContainerSizeCd As String = String.Empty
        Public Property DirectShipCandidateIn As Boolean
        ''' <summary>Stays on the card when an infant turns one (not checked against the card balance).</summary>
        Public Property AllowWithInfantIn As Boolean
        ''' <summary>The same item may be on a package twice for different months (EVEN/ODD).</summary>
        Public Property CombineAverageIn As Boolean
        Public Property PriceResendIn As Boolean
        Public Property Status As String = "A"
        Public Property EffectiveDt As DateTimeOffset = DateTimeOffset.MinValue
        Public Property EndDt As DateTimeOffset = DateTimeOffset.MaxValue
        Public Property cFIRebateRateROList As New ClientList(Of cFIRebateRateRO)

        Public Property EffectiveDtDate As Date
            Get
                Return EffectiveDt.Date
            End Get
            Set(ByVal value As Date)
                EffectiveDt = value
            End Set
        End Property

#End Region

    End Class

End Namespace
