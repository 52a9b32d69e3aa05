' Pairs an arbitrary bound item, stored as given, with a stable key string.
Namespace DataBinding
    Friend NotInheritable Class DRAVOLIOItemsSourceItem
        Private ReadOnly _StableKey As String
        Private ReadOnly _Item As Object

        Friend Sub New(stableKey As String, item As Object)
            ' A null key becomes an empty string and surrounding spaces are removed.
            _StableKey = If(stableKey, String.Empty).Trim()
            _Item = item
        End Sub

        Friend ReadOnly Property StableKey As String
            Get
                Return _StableKey
            End Get
        End Property

        Friend ReadOnly Property Item As Object
            Get
                Return _Item
            End Get
        End Property
    End Class
End Namespace
