' Stand-in for the outside Enterprise Library Validation block, written from the module's callers.
' Only self validation is supported: Validation.Validate runs the target's <SelfValidation> methods.

Imports System.Reflection
Imports System.Runtime.ExceptionServices

Namespace Microsoft.Practices.EnterpriseLibrary.Validation

#Region " Results "

    ''' <summary>
    ''' One validation failure.
    ''' </summary>
    Public Class ValidationResult

        Private ReadOnly _message As String

        Public Sub New(message As String)
            _message = message
        End Sub

        Public ReadOnly Property Message As String
            Get
                Return _message
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The failures of one validation, in the order added; valid when empty.
    ''' </summary>
    Public Class ValidationResults
        Implements IEnumerable(Of ValidationResult)

        Private ReadOnly _results As New List(Of ValidationResult)

        Public Sub AddResult(validationResult As ValidationResult)
            _results.Add(validationResult)
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return _results.Count = 0
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _results.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ValidationResult) Implements IEnumerable(Of ValidationResult).GetEnumerator
            Return _results.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _results.GetEnumerator()
        End Function

    End Class

#End Region

#Region " Validation "

    ''' <summary>
    ''' Entry point of validation.
    ''' </summary>
    Public NotInheritable Class Validation

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs every method of the target's type marked &lt;SelfValidation&gt; (public or not,
        ''' own or inherited) with a shared results list; Nothing gives empty (valid) results.
        ''' </summary>
        Public Shared Function Validate(Of T)(target As T) As ValidationResults
            Dim results As New ValidationResults()
            If target Is Nothing Then Return results
            For Each method In target.GetType().GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                If Not Attribute.IsDefined(method, GetType(Validators.SelfValidationAttribute)) Then Continue For
                Try
                    method.Invoke(target, New Object() {results})
                Catch ex As TargetInvocationException
                    ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                End Try
            Next
            Return results
        End Function

    End Class

#End Region

End Namespace

Namespace Microsoft.Practices.EnterpriseLibrary.Validation.Validators

    ''' <summary>
    ''' Marks a class whose methods carry &lt;SelfValidation&gt; (a marker only).
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class HasSelfValidationAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Marks a method <c>Sub X(results As ValidationResults)</c> run by Validation.Validate.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class SelfValidationAttribute
        Inherits Attribute
    End Class

End Namespace
