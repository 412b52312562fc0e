Imports System.Runtime.CompilerServices
Imports Microsoft.Practices.EnterpriseLibrary.Validation

Namespace TALMEBEX.Infrastructure.Interface

    ''' <summary>
    ''' A validation finding that names an error message: Message is the message number, Parameters
    ''' fill its placeholders.
    ''' </summary>
    Public Class WICValidationResult
        Inherits ValidationResult

        Private ReadOnly _parameters As String()

        Public Sub New(ByVal parameters As List(Of String), ByVal messageNumber As String, ByVal target As Object, ByVal key As String)
            Me.New(parameters, messageNumber, target, key, Nothing, Nothing)
        End Sub

        Public Sub New(ByVal parameters As List(Of String), ByVal messageNumber As String, ByVal target As Object, ByVal key As String, ByVal tag As String, ByVal validator As Object)
            MyBase.New(messageNumber)
            _parameters = If(parameters Is Nothing, New String() {}, parameters.ToArray())
        End Sub

        Public ReadOnly Property Parameters() As String()
            Get
                Return _parameters
            End Get
        End Property

    End Class

    ''' <summary>
    ''' What a staff member may do with the records of a unit.
    ''' </summary>
    Public Interface IUnitAccess
        ReadOnly Property CanAdd() As Boolean
        ReadOnly Property CanEdit() As Boolean
        ReadOnly Property CanDelete() As Boolean
    End Interface

End Namespace

Namespace TALMEBEX.Infrastructure.Interface.WICExtensions

    Public Module StringExtensions

        ''' <summary>
        ''' Compares two strings ignoring case.
        ''' </summary>
        <Extension()> _
        Public Function IsEqual(ByVal value As String, ByVal other As String) As Boolean
            Return String.Equals(value, other, StringComparison.OrdinalIgnoreCase)
        End Function

    End Module

End Namespace
