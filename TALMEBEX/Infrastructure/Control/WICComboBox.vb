Namespace TALMEBEX.Infrastructure.Control

    ''' <summary>
    ''' A combo box whose DataSource is MyList, the full list, so that a value no longer active
    ''' still shows. While the list is dropped down it offers MyActiveList (when set) instead, and
    ''' goes back to MyList when it closes, keeping the chosen value (or the old one when nothing
    ''' was chosen). The swaps raise no selection events. ReadOnly blocks mouse and keys while the
    ''' text stays readable.
    ''' </summary>
    Public Class WICComboBox
        Inherits ComboBox

#Region " Member Variables "

        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_LBUTTONDBLCLK As Integer = &H203
        Private Const WM_MOUSEWHEEL As Integer = &H20A

        Private _myList As IList
        Private _myActiveList As IList
        Private _readOnly As Boolean
        ''' <summary>
        ''' True while the DataSource is being swapped; selection events are not raised then.
        ''' </summary>
        Private _swapping As Boolean
        Private _itemBeforeDrop As Object

#End Region

#Region " Properties "

        Public Property MyList() As IList
            Get
                Return _myList
            End Get
            Set(ByVal value As IList)
                _myList = value
                DataSource = value
            End Set
        End Property

        Public Property MyActiveList() As IList
            Get
                Return _myActiveList
            End Get
            Set(ByVal value As IList)
                _myActiveList = value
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

        ' Kept for the designer code; they have no effect here.
        Public Property AllowNull As Boolean
        Public Property Type As AcceptedType

#End Region

#Region " Active List "

        Protected Overrides Sub OnDropDown(ByVal e As EventArgs)
            If _myActiveList IsNot Nothing AndAlso _myList IsNot Nothing AndAlso Not _readOnly Then
                _itemBeforeDrop = SelectedItem
                Swap(_myActiveList, _itemBeforeDrop)
            End If
            MyBase.OnDropDown(e)
        End Sub

        Protected Overrides Sub OnDropDownClosed(ByVal e As EventArgs)
            If _myList IsNot Nothing AndAlso DataSource Is _myActiveList AndAlso _myActiveList IsNot _myList Then
                Swap(_myList, If(SelectedIndex >= 0, SelectedItem, _itemBeforeDrop))
            End If
            MyBase.OnDropDownClosed(e)
        End Sub

        ''' <summary>
        ''' Sets the list and selects the entry whose value equals the item's, silently; the
        ''' list's position follows the selection.
        ''' </summary>
        Private Sub Swap(ByVal list As IList, ByVal item As Object)
            _swapping = True
            Try
                DataSource = list
                Dim index As Integer = -1
                If item IsNot Nothing Then
                    For i As Integer = 0 To list.Count - 1
                        If Object.Equals(ValueOf(list(i)), ValueOf(item)) Then index = i : Exit For
                    Next
                End If
                SelectedIndex = index
                If DataManager IsNot Nothing AndAlso index >= 0 AndAlso DataManager.Position <> index Then DataManager.Position = index
            Finally
                _swapping = False
            End Try
        End Sub

        Private Function ValueOf(ByVal item As Object) As Object
            Return If(String.IsNullOrEmpty(ValueMember), item, FilterItemOnProperty(item, ValueMember))
        End Function

        Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
            If Not _swapping Then MyBase.OnSelectedIndexChanged(e)
        End Sub

        Protected Overrides Sub OnSelectedValueChanged(ByVal e As EventArgs)
            If Not _swapping Then MyBase.OnSelectedValueChanged(e)
        End Sub

#End Region

#Region " Read Only "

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
