' Replacement for the scripting runtime's Scripting.Dictionary, which CreateObject makes by its
' ProgID: keys kept in the order they were added, with only the members that Jamila calls.
Namespace Scripting
    Public Class Dictionary
        Private ReadOnly entries As New System.Collections.Specialized.OrderedDictionary()

        ' Raises when the key is already there.
        Public Sub Add(ByVal key As Object, ByVal item As Object)
            entries.Add(key, item)
        End Sub

        ' Setting adds the key or replaces its item.
        Default Public Property Item(ByVal key As Object) As Object
            Get
                Return entries(key)
            End Get
            Set(ByVal value As Object)
                entries(key) = value
            End Set
        End Property

        Public ReadOnly Property Keys() As Object()
            Get
                Dim result(entries.Count - 1) As Object
                entries.Keys.CopyTo(result, 0)
                Return result
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return entries.Count
            End Get
        End Property
    End Class
End Namespace
