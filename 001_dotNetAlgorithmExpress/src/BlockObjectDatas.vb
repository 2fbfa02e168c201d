''' <summary>
''' Holds one block definition name; two instances count as equal through IEquatable exactly when
''' their BlockName strings match, since no other state exists.
''' </summary>
Public Class BlockObjectDatas
    Implements IEquatable(Of BlockObjectDatas)

    Private n_Block As String
    Public Property BlockName As String
        Get
            Return n_Block
        End Get
        Set(value As String)
            n_Block = value
        End Set
    End Property

    Public Overloads Function Equals(other As BlockObjectDatas) As Boolean Implements IEquatable(Of BlockObjectDatas).Equals
        Return BlockName = other.BlockName
    End Function
End Class
