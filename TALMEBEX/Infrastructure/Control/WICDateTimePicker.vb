Imports System.Globalization

Namespace TALMEBEX.Infrastructure.Control

    ''' <summary>
    ''' A date picker whose value can be empty: NullableDateOnly is Nothing (shown blank) or a
    ''' date (shown in CustomFormat, the short date by default). Bindings follow it through
    ''' NullableDateOnlyChanged. With CanBeNull, Delete or Backspace empties it; ReadOnly blocks
    ''' mouse and keys while the date stays readable.
    ''' </summary>
    Public Class WICDateTimePicker
        Inherits DateTimePicker

#Region " Enums "

        Public Enum BindTypes
            DateOnly
        End Enum

        Public Enum DateTypes
            DateOnly
        End Enum

#End Region

#Region " Member Variables "

        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_LBUTTONDBLCLK As Integer = &H203
        Private Const WM_MOUSEWHEEL As Integer = &H20A

        Private _isNull As Boolean = True
        Private _readOnly As Boolean
        Private _dateFormat As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        ''' <summary>
        ''' True while the value is set from code, so the change is not taken for a user's.
        ''' </summary>
        Private _settingValue As Boolean

#End Region

        Public Event NullableDateOnlyChanged As EventHandler

        Public Sub New()
            ApplyDisplay()
        End Sub

#Region " Properties "

        Public Property NullableDateOnly() As Date?
            Get
                If _isNull Then Return Nothing
                Return MyBase.Value.Date
            End Get
            Set(ByVal value As Date?)
                If value.HasValue <> _isNull AndAlso (Not value.HasValue OrElse value.Value.Date = MyBase.Value.Date) Then Return
                _settingValue = True
                _isNull = Not value.HasValue
                If value.HasValue Then MyBase.Value = If(value.Value < MinDate, MinDate, If(value.Value > MaxDate, MaxDate, value.Value.Date))
                ApplyDisplay()
                _settingValue = False
                RaiseEvent NullableDateOnlyChanged(Me, System.EventArgs.Empty)
            End Set
        End Property

        ''' <summary>
        ''' A value outside MinDate..MaxDate (the designer writes Date.MinValue) is ignored.
        ''' </summary>
        Public Shadows Property Value() As Date
            Get
                Return MyBase.Value
            End Get
            Set(ByVal value As Date)
                If value >= MinDate AndAlso value <= MaxDate Then MyBase.Value = value
            End Set
        End Property

        ''' <summary>
        ''' The format of a date that is present; an empty value always shows blank.
        ''' </summary>
        Public Shadows Property CustomFormat() As String
            Get
                Return _dateFormat
            End Get
            Set(ByVal value As String)
                _dateFormat = value
                ApplyDisplay()
            End Set
        End Property

        Public Property [ReadOnly]() As Boolean
            Get
                Return _readOnly
            End Get
            Set(ByVal value As Boolean)
                _readOnly = value
            End Set
        End Property

        Public Property CanBeNull As Boolean

        ' Kept for the designer code; they have no effect here.
        Public Property BindType As BindTypes
        Public Property DateType As DateTypes
        Public Property DateOnly As Date
        Public Property DateAsSaved As DateTimeOffset
        Public Property NullableDateAsSaved As DateTimeOffset?
        Public Property Offset As DateTimeOffset
        Public Property IncompleteDate As Boolean
        Public Property SuppressValidation As Boolean
        Public Property UseTime As Boolean
        Public Property UseUTC As Boolean
        Public Property UsingShortDate As Boolean

#End Region

#Region " Overrides "

        Private Sub ApplyDisplay()
            Format = DateTimePickerFormat.Custom
            MyBase.CustomFormat = If(_isNull, " ", _dateFormat)
        End Sub

        ''' <summary>
        ''' A date picked by the user (also the one already shown, picked on an empty value)
        ''' becomes the value.
        ''' </summary>
        Private Sub OnUserPick()
            _isNull = False
            ApplyDisplay()
            RaiseEvent NullableDateOnlyChanged(Me, System.EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnValueChanged(ByVal eventargs As EventArgs)
            MyBase.OnValueChanged(eventargs)
            If Not _settingValue Then OnUserPick()
        End Sub

        Protected Overrides Sub OnCloseUp(ByVal eventargs As EventArgs)
            MyBase.OnCloseUp(eventargs)
            If _isNull AndAlso Not _readOnly Then OnUserPick()
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If _readOnly AndAlso (m.Msg = WM_LBUTTONDOWN OrElse m.Msg = WM_LBUTTONDBLCLK OrElse m.Msg = WM_MOUSEWHEEL) Then Return
            MyBase.WndProc(m)
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If _readOnly Then
                e.Handled = True
                e.SuppressKeyPress = True
                Return
            End If
            If CanBeNull AndAlso (e.KeyCode = Keys.Delete OrElse e.KeyCode = Keys.Back) Then
                NullableDateOnly = Nothing
                e.Handled = True
                Return
            End If
            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            If _readOnly Then
                e.Handled = True
                Return
            End If
            MyBase.OnKeyPress(e)
        End Sub

#End Region

    End Class

End Namespace
