Imports System.ComponentModel
Imports System.Reflection

Namespace TALMEBEX.Infrastructure.Control

    ''' <summary>
    ''' A Binding that shows a missing value (Nothing or DBNull) as an empty text, and writes an
    ''' empty control value back as Nothing (not DBNull), also for a nullable data property. When
    ''' it changes the current item of a BindingSource, the source announces that item as changed.
    ''' An item changed at the source's current position is read again into the control and raises
    ''' the source's CurrentItemChanged, as .NET's CurrencyManager does (Mono's does neither, e.g.
    ''' after ResetCurrentItem).
    ''' </summary>
    Public Class WicBinding
        Inherits Binding

        ''' <summary>
        ''' The data member's value before the control's value is written to it.
        ''' </summary>
        Private _valueBefore As Object

        Public Sub New(ByVal propertyName As String, ByVal dataSource As Object, ByVal dataMember As String, ByVal formattingEnabled As Boolean)
            MyBase.New(propertyName, dataSource, dataMember, formattingEnabled)
            Follow(TryCast(dataSource, BindingSource))
            Me.FormattingEnabled = formattingEnabled
            DataSourceNullValue = Nothing
        End Sub

        Public Sub New(ByVal propertyName As String, ByVal dataSource As Object, ByVal dataMember As String, ByVal formattingEnabled As Boolean, ByVal updateMode As DataSourceUpdateMode)
            MyBase.New(propertyName, dataSource, dataMember, formattingEnabled, updateMode)
            Follow(TryCast(dataSource, BindingSource))
            Me.FormattingEnabled = formattingEnabled
            DataSourceNullValue = Nothing
        End Sub

        ''' <summary>
        ''' Only text-like targets (String, or Object as ComboBox.SelectedValue) get the empty
        ''' text; other targets keep the standard handling.
        ''' </summary>
        Protected Overrides Sub OnFormat(ByVal cevent As ConvertEventArgs)
            If (cevent.Value Is Nothing OrElse IsDBNull(cevent.Value)) AndAlso
               (cevent.DesiredType Is GetType(String) OrElse cevent.DesiredType Is GetType(Object)) Then
                cevent.Value = String.Empty
            End If
            MyBase.OnFormat(cevent)
        End Sub

        Protected Overrides Sub OnParse(ByVal cevent As ConvertEventArgs)
            If TypeOf cevent.Value Is String AndAlso CStr(cevent.Value).Trim().Length = 0 AndAlso
               cevent.DesiredType IsNot Nothing AndAlso Nullable.GetUnderlyingType(cevent.DesiredType) IsNot Nothing Then
                cevent.Value = Nothing
            End If
            MyBase.OnParse(cevent)
            _valueBefore = MemberValue()
        End Sub

        Protected Overrides Sub OnBindingComplete(ByVal e As BindingCompleteEventArgs)
            MyBase.OnBindingComplete(e)
            Dim source As BindingSource = TryCast(DataSource, BindingSource)
            If source IsNot Nothing AndAlso e.BindingCompleteContext = BindingCompleteContext.DataSourceUpdate AndAlso
               e.BindingCompleteState = BindingCompleteState.Success AndAlso Not Object.Equals(_valueBefore, MemberValue()) Then
                _valueBefore = MemberValue()
                source.ResetCurrentItem()
            End If
        End Sub

        Private Sub Follow(ByVal source As BindingSource)
            If source IsNot Nothing Then AddHandler source.ListChanged, AddressOf SourceListChanged
        End Sub

        ''' <summary>
        ''' The last change already announced as CurrentItemChanged: every binding of a source gets
        ''' the same arguments, and only the first raises it.
        ''' </summary>
        Private Shared _announced As ListChangedEventArgs

        Private Sub SourceListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            If e.ListChangedType <> ListChangedType.ItemChanged OrElse e.NewIndex <> CType(sender, BindingSource).Position Then Return
            If IsBinding Then ReadValue()
            If e IsNot _announced Then
                _announced = e
                GetType(BindingSource).GetMethod("OnCurrentItemChanged", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(sender, {EventArgs.Empty})
            End If
        End Sub

        Private Function MemberValue() As Object
            Dim item As Object = If(BindingManagerBase Is Nothing OrElse BindingManagerBase.Count = 0, Nothing, BindingManagerBase.Current)
            Dim member As PropertyDescriptor = If(item Is Nothing, Nothing, TypeDescriptor.GetProperties(item).Find(BindingMemberInfo.BindingField, True))
            Return If(member Is Nothing, Nothing, member.GetValue(item))
        End Function

    End Class

End Namespace
