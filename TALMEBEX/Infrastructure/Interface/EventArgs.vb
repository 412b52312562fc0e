Namespace TALMEBEX.Infrastructure.Interface

    ''' <summary>
    ''' Event arguments carrying one value.
    ''' </summary>
    Public Class EventArgs(Of TData)
        Inherits System.EventArgs

        ''' <summary>
        ''' Being ReadOnly, the field is set only by the constructor, so every handler that receives
        ''' the same arguments sees the same value.
        ''' </summary>
        Private ReadOnly _data As TData

        Public Sub New(ByVal data As TData)
            _data = data
        End Sub

        ''' <summary>
        ''' The one-value class exposes its value as the property Data, while the classes below
        ''' expose public fields named Data1, Data2, and so on, so callers read them differently.
        ''' </summary>
        Public ReadOnly Property Data() As TData
            Get
                Return _data
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Event arguments carrying two values.
    ''' </summary>
    Public Class EventArgs(Of T1, T2)
        Inherits System.EventArgs

        ''' <summary>
        ''' Public ReadOnly fields can be assigned only in the constructor, so the values are fixed
        ''' once the arguments are built.
        ''' </summary>
        Public ReadOnly Data1 As T1
        Public ReadOnly Data2 As T2

        Public Sub New(ByVal data1 As T1, ByVal data2 As T2)
            Me.Data1 = data1
            Me.Data2 = data2
        End Sub
    End Class

    ''' <summary>
    ''' Event arguments carrying three values.
    ''' </summary>
    Public Class EventArgs(Of T1, T2, T3)
        Inherits System.EventArgs

        ''' <summary>
        ''' The fields are fixed after construction, in constructor order.
        ''' </summary>
        Public ReadOnly Data1 As T1
        Public ReadOnly Data2 As T2
        Public ReadOnly Data3 As T3

        Public Sub New(ByVal data1 As T1, ByVal data2 As T2, ByVal data3 As T3)
            Me.Data1 = data1
            Me.Data2 = data2
            Me.Data3 = data3
        End Sub
    End Class

    ''' <summary>
    ''' Event arguments carrying four values.
    ''' </summary>
    Public Class EventArgs(Of T1, T2, T3, T4)
        Inherits System.EventArgs

        ''' <summary>
        ''' The same pattern as above, with four fixed values in constructor order.
        ''' </summary>
        Public ReadOnly Data1 As T1
        Public ReadOnly Data2 As T2
        Public ReadOnly Data3 As T3
        Public ReadOnly Data4 As T4

        Public Sub New(ByVal data1 As T1, ByVal data2 As T2, ByVal data3 As T3, ByVal data4 As T4)
            Me.Data1 = data1
            Me.Data2 = data2
            Me.Data3 = data3
            Me.Data4 = data4
        End Sub
    End Class

End Namespace
