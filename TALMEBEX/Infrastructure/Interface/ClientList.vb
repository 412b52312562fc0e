Imports System.ComponentModel
Imports System.Reflection

Namespace TALMEBEX.Infrastructure.Interface.BusinessEntities

    ''' <summary>
    ''' The list of business objects the screens bind to: a List(Of T) with look-ups and sorting by
    ''' property name.
    ''' </summary>
    Public Class ClientList(Of T)
        Inherits List(Of T)

#Region " Constructors "

        Public Sub New()
        End Sub

        Public Sub New(ByVal items As IEnumerable(Of T))
            MyBase.New(items)
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Returns the first item whose properties named by the criteria's keys equal their values.
        ''' </summary>
        Public Function FindFirstInTheList(ByVal criteria As Hashtable) As T
            For Each item As T In Me
                If Matches(item, criteria) Then Return item
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Appends every item that matches the criteria to results.
        ''' </summary>
        Public Sub FindIntheList(ByVal criteria As Hashtable, ByVal results As ClientList(Of T))
            For Each item As T In Me
                If Matches(item, criteria) Then results.Add(item)
            Next
        End Sub

        Public Sub SortList(ByVal propertyName As String, ByVal direction As ListSortDirection)
            Dim prop As PropertyInfo = GetType(T).GetProperty(propertyName)
            Dim sorted As List(Of T) = Me.OrderBy(Function(i) prop.GetValue(i, Nothing)).ToList()
            If direction = ListSortDirection.Descending Then sorted.Reverse()
            Me.Clear()
            Me.AddRange(sorted)
        End Sub

#End Region

#Region " Private Methods "

        Private Shared Function Matches(ByVal item As T, ByVal criteria As Hashtable) As Boolean
            If item Is Nothing Then Return False
            For Each entry As DictionaryEntry In criteria
                Dim prop As PropertyInfo = item.GetType().GetProperty(CStr(entry.Key))
                Dim value As Object = prop.GetValue(item, Nothing)
                If Not Object.Equals(value, entry.Value) Then Return False
            Next
            Return True
        End Function

#End Region

    End Class

End Namespace
