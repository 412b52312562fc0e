Imports Xunit
Imports TALMEBEX.Food.FoodPackage
Imports TALMEBEX.Infrastructure.Interface.Constants

''' <summary>
''' Build-and-start jobs: each menu node opens the Food Package screen on the sample data.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub EBTNodeOpensScreen()
        Using shell As New ShellHarness()
            Dim view As FoodPackageView = shell.Open(EventTopicNames.EBTOnlyFoodPackage)
            Assert.NotNull(view)
        End Using
    End Sub

End Class
