Imports System.ComponentModel
Imports System.Reflection

Namespace TALMEBEX.Infrastructure.Control

    ''' <summary>
    ''' A Binding that shows a missing value (Nothing or DBNull) as an empty text, and writes an
    ''' empty control value back as Nothing (not DBNull), also for a nullable data property. When
    ''' it changes the current item of a BindingSource, the source announces that item as changed
    ''' (as .NET's BindingSource does for its current item; Mono's does not).
    ''' </summary>
    Public Class WicBinding
        Inherits Binding

        ''' <summary>
        ''' The data member's value before the control's value is written to it.
        ''' </summary>
        Private _valueBefore As Object

        Public Sub New(ByVal propertyName As String, ByVal dataSource As Object, ByVal dataMember As String, ByVal formattingEnabled As Boolean)
            MyBase.New(propertyName, dataSource, dataMember, formattingEnabled)
            Me.FormattingEnabled = formattingEnabled
            DataSourceNullValue = Nothing
        End Sub

        Public Sub New(ByVal propertyName As String, ByVal dataSource As Object, ByVal dataMember As String, ByVal formattingEnabled As Boolean, ByVal updateMode As DataSourceUpdateMode)
            MyBase.New(propertyName, dataSource, dataMember, formattingEnabled, updateMode)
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
                AnnounceCurrentItemChanged(source)
            End If
        End Sub

        ''' <summary>
        ''' Raises the source's ItemChanged for its current item and CurrentItemChanged (Mono's
        ''' CurrencyManager raises the latter only while an IEditableObject item is in edit).
        ''' </summary>
        Private Shared Sub AnnounceCurrentItemChanged(ByVal source As BindingSource)
            Dim raised As Boolean = False
            Dim handler As EventHandler = Sub(sender, e) raised = True
            AddHandler source.CurrentItemChanged, handler
            source.ResetCurrentItem()
            RemoveHandler source.CurrentItemChanged, handler
            If Not raised Then GetType(BindingSource).GetMethod("OnCurrentItemChanged", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(source, {EventArgs.Empty})
        End Sub

        Private Function MemberValue() As Object
            Dim item As Object = If(BindingManagerBase Is Nothing OrElse BindingManagerBase.Count = 0, Nothing, BindingManagerBase.Current)
            Dim member As PropertyDescriptor = If(item Is Nothing, Nothing, TypeDescriptor.GetProperties(item).Find(BindingMemberInfo.BindingField, True))
            Return If(member Is Nothing, Nothing, member.GetValue(item))
        End Function

    End Class

End Namespace
