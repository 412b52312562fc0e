' Stand-in for the EBT card reader device and the online benefits service: instead of a card it
' reads the card's current-month balances (in hundredths of a unit, as the card holds them) from
' CardBalances.json in the data folder, by card number.
Imports System.IO
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Newtonsoft.Json
Imports EDISDataDefinitions
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

Namespace TALMEBEX.CardReaderController

    ''' <summary>
    ''' Answers "ReadBenefitsFromCard" (Smart Card: the user confirms the card, its number
    ''' prefilled; units in hundredths) and "ReadBenefits" (Online: whole units) at once with
    ''' "CardReaderTransactionSuccess" and, when the card is known, "GetCardReadBenefits".
    ''' </summary>
    Public Class CardReaderService

        Private ReadOnly _balancesPath As String

        <EventPublication("CardReaderTransactionSuccess", PublicationScope.Global)>
        Public Event TransactionSuccess As EventHandler(Of EventArgs(Of Boolean))

        <EventPublication("GetCardReadBenefits", PublicationScope.Global)>
        Public Event BenefitsRead As EventHandler(Of EventArgs(Of BenefitsData))

        Public Sub New(ByVal dataFolder As String)
            _balancesPath = Path.Combine(dataFolder, "CardBalances.json")
        End Sub

        <EventSubscription("ReadBenefitsFromCard", Thread:=ThreadOption.UserInterface)>
        Public Sub OnReadBenefitsFromCard(ByVal sender As Object, ByVal e As EventArgs(Of String, Boolean))
            Answer(AskForCard(e.Data1), 1)
        End Sub

        <EventSubscription("ReadBenefits", Thread:=ThreadOption.UserInterface)>
        Public Sub OnReadBenefits(ByVal sender As Object, ByVal e As EventArgs(Of Long, cIncomeFamily, String, Boolean))
            Answer(e.Data3, 100)
        End Sub

        ''' <summary>
        ''' Fails for a cancelled prompt (Nothing) or an unknown card; otherwise sends the card's
        ''' balances divided by divisor.
        ''' </summary>
        Private Sub Answer(ByVal cardNr As String, ByVal divisor As Integer)
            Dim cards = JsonConvert.DeserializeObject(Of Dictionary(Of String, Dictionary(Of String, Decimal)))(File.ReadAllText(_balancesPath))
            Dim balances As Dictionary(Of String, Decimal) = Nothing
            Dim known As Boolean = cardNr IsNot Nothing AndAlso cards.TryGetValue(cardNr, balances)
            RaiseEvent TransactionSuccess(Me, New EventArgs(Of Boolean)(known))
            If known Then
                RaiseEvent BenefitsRead(Me, New EventArgs(Of BenefitsData)(New BenefitsData With {.ItemCode = balances.Keys.ToList(),
                                                                                                   .AvailableUnits = balances.Values.Select(Function(u) (u / divisor).ToString()).ToList()}))
            End If
        End Sub

        ''' <summary>
        ''' Asks for the card, its number prefilled; the number entered, or Nothing when cancelled.
        ''' </summary>
        Private Shared Function AskForCard(ByVal cardNr As String) As String
            Using dialog As New Form With {.Text = "Read Card", .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen,
                                           .ClientSize = New Size(300, 95), .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}
                Dim number As New TextBox With {.Name = "txtCardNr", .Text = cardNr, .Location = New Point(12, 30), .Width = 276}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(132, 62)}
                Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(213, 62)}
                dialog.Controls.AddRange({New Label With {.Text = "Insert the EBT card (card number):", .Location = New Point(12, 9), .AutoSize = True}, number, ok, cancel})
                dialog.AcceptButton = ok
                dialog.CancelButton = cancel
                Return If(dialog.ShowDialog() = DialogResult.OK, number.Text.Trim(), Nothing)
            End Using
        End Function

    End Class

End Namespace
