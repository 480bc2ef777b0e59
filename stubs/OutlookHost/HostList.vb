' Part of the host stand-ins (Outlook and Office cannot be had here): a collection as theirs are,
' with Count and a 1-based Item.
Public Class HostList(Of T)
    Implements IEnumerable

    Friend ReadOnly list As New List(Of T)

    Public ReadOnly Property Count() As Integer
        Get
            Return list.Count
        End Get
    End Property

    Public Function Item(ByVal Index As Object) As T
        Return list(CInt(Index) - 1)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator()
    End Function
End Class
