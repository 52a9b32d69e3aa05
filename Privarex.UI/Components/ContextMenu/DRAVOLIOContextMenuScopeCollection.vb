' Keeps the ordered list of context-menu scopes and picks the one that owns a point. Entries are
' only appended or cleared all at once; duplicate keys are accepted, and there is no way to remove
' a single scope. Resolution walks from the newest entry backwards, so where regions overlap the
' most recently added scope wins.
Imports SkiaSharp
Imports Privarex.UI.Components.DropDownMenu

Namespace Components.ContextMenu

    Friend NotInheritable Class DRAVOLIOContextMenuScopeCollection

        Private ReadOnly _items As New List(Of DRAVOLIOContextMenuScope)()

        Friend ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Friend Sub Clear()
            _items.Clear()
        End Sub

        Friend Sub Add(key As String,
                       regionLogical As SKRect,
                       buildMenu As Action(Of DRAVOLIODropDownMenuBuilder))
            ' A missing builder is rejected before any scope is created, while a null key is
            ' accepted and stored as empty.
            If buildMenu Is Nothing Then Throw New ArgumentNullException(NameOf(buildMenu))
            _items.Add(New DRAVOLIOContextMenuScope(key, regionLogical, buildMenu))
        End Sub

        Friend Function AddScope(
            key As String,
            regionLogical As SKRect,
            buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)
        ) As DRAVOLIOContextMenuScopeCollection

            Add(key, regionLogical, buildMenu)
            Return Me
        End Function

        Friend Function ClearScopes() As DRAVOLIOContextMenuScopeCollection
            Clear()
            Return Me
        End Function

        Friend Function TryResolve(clientPt As SKPoint, ByRef scope As DRAVOLIOContextMenuScope) As Boolean
            scope = Nothing
            ' Example: a full-window scope added first and a 100×40 toolbar scope added second; a
            ' point inside the toolbar matches the toolbar, and a point anywhere else falls
            ' through to the window.
            For i As Integer = _items.Count - 1 To 0 Step -1
                Dim candidate As DRAVOLIOContextMenuScope = _items(i)
                If candidate Is Nothing Then Continue For
                If candidate.Contains(clientPt) Then
                    scope = candidate
                    Return True
                End If
            Next
            Return False
        End Function

    End Class

End Namespace
