Namespace TALMEBEX.Infrastructure.Control

    ''' <summary>
    ''' A Binding that shows a missing value (Nothing or DBNull) as an empty text, and writes an
    ''' empty control value back as Nothing (not DBNull), also for a nullable data property.
    ''' </summary>
    Public Class WicBinding
        Inherits Binding

        Public Sub New(ByVal propertyName As String, ByVal dataSource As Object, ByVal dataMember As String, ByVal formattingEnabled As Boolean)
            MyBase.New(propertyName, dataSource, dataMember, formattingEnabled)
            DataSourceNullValue = Nothing
        End Sub

        Public Sub New(ByVal propertyName As String, ByVal dataSource As Object, ByVal dataMember As String, ByVal formattingEnabled As Boolean, ByVal updateMode As DataSourceUpdateMode)
            MyBase.New(propertyName, dataSource, dataMember, formattingEnabled, updateMode)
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
        End Sub

    End Class

End Namespace
