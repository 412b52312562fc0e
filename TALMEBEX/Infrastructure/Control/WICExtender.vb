Imports System.ComponentModel
Imports System.Text.RegularExpressions

Namespace TALMEBEX.Infrastructure.Control

    ''' <summary>
    ''' Adds entry rules to the controls of a form: required markers (bold caption) and the kind
    ''' of value a text box accepts (digits, a decimal number, an integer part of limited length,
    ''' an optional minus sign).
    ''' </summary>
    Public Class WICExtender
        Inherits Component

#Region " Member Variables "

        ''' <summary>
        ''' The font each control had before it was marked required.
        ''' </summary>
        Private ReadOnly _requiredFonts As New Dictionary(Of System.Windows.Forms.Control, Font)
        Private ReadOnly _entryRules As New Dictionary(Of System.Windows.Forms.Control, EntryRule)
        ''' <summary>
        ''' Flags kept for the designer code; they change nothing on screen.
        ''' </summary>
        Private ReadOnly _neverResize As New Dictionary(Of System.Windows.Forms.Control, Boolean)
        Private ReadOnly _toggle As New Dictionary(Of System.Windows.Forms.Control, Boolean)

        Private Class EntryRule
            Public ValueType As AcceptedType
            Public IntegerLength As Byte
            Public CanBeNegative As Boolean
        End Class

#End Region

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

#Region " Public Methods "

        ''' <summary>
        ''' Shows the control's text in bold while it is required; the original font comes back
        ''' when the mark is removed.
        ''' </summary>
        Public Sub SetRequired(ByVal control As System.Windows.Forms.Control, ByVal value As Boolean)
            If value AndAlso Not _requiredFonts.ContainsKey(control) Then
                _requiredFonts(control) = control.Font
                control.Font = New Font(control.Font, control.Font.Style Or FontStyle.Bold)
            ElseIf Not value AndAlso _requiredFonts.ContainsKey(control) Then
                control.Font = _requiredFonts(control)
                _requiredFonts.Remove(control)
            End If
        End Sub

        Public Sub SetValueType(ByVal control As System.Windows.Forms.Control, ByVal value As AcceptedType)
            Rule(control).ValueType = value
        End Sub

        ''' <summary>
        ''' The most digits allowed before the decimal point; 0 means no limit.
        ''' </summary>
        Public Sub SetIntegerLength(ByVal control As System.Windows.Forms.Control, ByVal value As Byte)
            Rule(control).IntegerLength = value
        End Sub

        Public Sub SetCanBeNegative(ByVal control As System.Windows.Forms.Control, ByVal value As Boolean)
            Rule(control).CanBeNegative = value
        End Sub

        Public Sub SetNeverResize(ByVal control As System.Windows.Forms.Control, ByVal value As Boolean)
            _neverResize(control) = value
        End Sub

        Public Sub SetToggle(ByVal control As System.Windows.Forms.Control, ByVal value As Boolean)
            _toggle(control) = value
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' The control's rule, created on first use; a text box gets the key check then.
        ''' </summary>
        Private Function Rule(ByVal control As System.Windows.Forms.Control) As EntryRule
            If Not _entryRules.ContainsKey(control) Then
                _entryRules(control) = New EntryRule()
                If TypeOf control Is TextBoxBase Then AddHandler control.KeyPress, AddressOf OnEntryKeyPress
            End If
            Return _entryRules(control)
        End Function

        ''' <summary>
        ''' Rejects a typed character when the text it would give does not fit the rule. Control
        ''' keys (backspace, copy, paste) always pass.
        ''' </summary>
        Private Sub OnEntryKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
            Dim rule As EntryRule = _entryRules(CType(sender, System.Windows.Forms.Control))
            If Char.IsControl(e.KeyChar) OrElse rule.ValueType = AcceptedType.String OrElse rule.ValueType = AcceptedType.Text Then Return
            Dim box As TextBoxBase = CType(sender, TextBoxBase)
            Dim newText As String = box.Text.Remove(box.SelectionStart, box.SelectionLength).Insert(box.SelectionStart, e.KeyChar)
            Dim pattern As String = "^" & If(rule.CanBeNegative, "-?", "") &
                                    If(rule.IntegerLength > 0, "\d{0," & rule.IntegerLength & "}", "\d*") &
                                    If(rule.ValueType = AcceptedType.AcceptedTypeDecimal, "(\.\d*)?", "") & "$"
            e.Handled = Not Regex.IsMatch(newText, pattern)
        End Sub

#End Region

    End Class

End Namespace
