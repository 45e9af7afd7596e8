''' <summary>
''' A minimal set for the fixed action-id lists, built on Dictionary so that it needs nothing newer
''' than .NET 2.0.
''' </summary>
Public NotInheritable Class HashSet2(Of T)
    Private ReadOnly _items As New Dictionary(Of T, Boolean)()

    Public Sub New(items As IEnumerable(Of T))
        For Each item As T In items
            _items(item) = True
        Next
    End Sub

    Public Function Contains(item As T) As Boolean
        Return _items.ContainsKey(item)
    End Function
End Class
