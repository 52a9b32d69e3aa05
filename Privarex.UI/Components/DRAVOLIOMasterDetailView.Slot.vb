' Hosts at most one child control per item key as detail content, registering each as a child of
' the view. The dictionary is keyed by normalized item key. Placement shows only the selected
' item's child within the detail area and hides the rest. Every host, unhost or clear that changes
' the dictionary increments a generation number that snapshots report. Snapshots describe each
' slot with its bounds, clip, and whether it is the visible selected one.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports SkiaSharp

Namespace Components


    Partial Public NotInheritable Class DRAVOLIOMasterDetailView

        Friend Function HostDetailContent(itemKey As String, child As DRAVOLIOControlBase) As Boolean
            If child Is Nothing Then Return False

            Dim key As String = DRAVOLIOMasterDetailViewPolicy.NormalizeKey(itemKey, "item", 1)
            ' Only keys of existing items can host content.
            If FindItemIndex(key) < 0 Then Return False

            Dim existing As DRAVOLIOControlBase = Nothing
            If _hostedDetailContent.TryGetValue(key, existing) Then
                ' Hosting the same child again is a successful no-op and does not increment the
                ' generation.
                If ReferenceEquals(existing, child) Then Return True
                ' A different child for the same key replaces the old one, which is unregistered
                ' but not disposed.
                If existing IsNot Nothing Then UnregisterChild(existing)
                _hostedDetailContent.Remove(key)
            End If

            RegisterChild(child)
            ' A child without a name gets one built from the key.
            If String.IsNullOrWhiteSpace(child.Name) Then child.Name = "MasterDetailHost_" & key
            _hostedDetailContent.Add(key, child)
            _hostedDetailLifecycleGeneration += 1
            InvalidateVisual()
            Return True
        End Function

        Friend Function UnhostDetailContent(itemKey As String, Optional disposeChild As Boolean = False) As Boolean
            Dim key As String = DRAVOLIOMasterDetailViewPolicy.NormalizeKey(itemKey, "item", 1)
            Dim child As DRAVOLIOControlBase = Nothing
            If Not _hostedDetailContent.TryGetValue(key, child) Then Return False

            _hostedDetailContent.Remove(key)
            If child IsNot Nothing Then
                UnregisterChild(child)
                ' Disposal is opt-in; by default the caller keeps ownership of the removed child.
                If disposeChild Then child.Dispose()
            End If

            _hostedDetailLifecycleGeneration += 1
            InvalidateVisual()
            Return True
        End Function

        Friend Function ClearHostedDetailContent(Optional disposeChildren As Boolean = False) As Boolean
            ' An empty host reports success without incrementing the generation.
            If _hostedDetailContent.Count = 0 Then Return True

            ' Values are copied so the dictionary can be cleared before the children are
            ' unregistered and disposed.
            Dim children As List(Of DRAVOLIOControlBase) = New List(Of DRAVOLIOControlBase)(_hostedDetailContent.Values)
            _hostedDetailContent.Clear()
            For Each child As DRAVOLIOControlBase In children
                If child Is Nothing Then Continue For
                UnregisterChild(child)
                If disposeChildren Then child.Dispose()
            Next

            _hostedDetailLifecycleGeneration += 1
            InvalidateVisual()
            Return True
        End Function

        Friend Function CreateHostedDetailContentSnapshot() As DRAVOLIOHostedContentContractSnapshot
            Dim slots As List(Of DRAVOLIOHostedContentSlotSnapshot) = New List(Of DRAVOLIOHostedContentSlotSnapshot)()
            For Each kv As KeyValuePair(Of String, DRAVOLIOControlBase) In _hostedDetailContent
                Dim child As DRAVOLIOControlBase = kv.Value
                slots.Add(DRAVOLIOHostedContentContractPolicy.CreateSnapshot(
                    "masterdetail",
                    kv.Key,
                    DRAVOLIOHostedContentSlotKind.MasterDetailDetail,
                    child,
                    String.Equals(kv.Key, SelectedItemKey, StringComparison.Ordinal) AndAlso child IsNot Nothing AndAlso child.Visible,
                    If(child Is Nothing, SKRect.Empty, child.BoundsLogical),
                    ResolveHostedContentClip(child),
                    _hostedDetailLifecycleGeneration))
            Next

            Return New DRAVOLIOHostedContentContractSnapshot("masterdetail", _hostedDetailLifecycleGeneration, slots)
        End Function

        Friend Function HasDetailHostingContractForTests() As Boolean
            ' Needs at least one item. It hosts a button in the first item's slot, selects that
            ' item and places it in a 180x90 rectangle, then checks the snapshot. Finally it
            ' unhosts and disposes the button and checks that no slot remains. The selection is
            ' left on the first item.
            If _items.Count = 0 Then Return False
            Dim itemKey As String = _items(0).Key
            Dim child As DRAVOLIOControlBase = DRAVOLIOButton.Create("Detail host")
            If Not HostDetailContent(itemKey, child) Then Return False
            SelectItem(itemKey)
            PlaceMasterDetailHostedDetailContent(itemKey, New SKRect(0.0F, 0.0F, 180.0F, 90.0F), 1.0F, True)

            Dim snapshot As DRAVOLIOHostedContentContractSnapshot = CreateHostedDetailContentSnapshot()
            Dim hostedOk As Boolean = snapshot IsNot Nothing AndAlso snapshot.IsStructurallyValid AndAlso snapshot.HasHostedSlot(itemKey) AndAlso snapshot.HasVisibleHostedSlot(itemKey) AndAlso snapshot.HostedSlotCount = 1
            Dim unhosted As Boolean = UnhostDetailContent(itemKey, True)
            Dim afterSnapshot As DRAVOLIOHostedContentContractSnapshot = CreateHostedDetailContentSnapshot()
            Return hostedOk AndAlso unhosted AndAlso afterSnapshot IsNot Nothing AndAlso afterSnapshot.HostedSlotCount = 0
        End Function

        Private Sub PlaceMasterDetailHostedDetailContent(itemKey As String, boundsPx As SKRect, dpi As Single, isVisible As Boolean)
            Dim selectedKey As String = DRAVOLIOMasterDetailViewPolicy.NormalizeKey(itemKey, "item", 1)
            For Each kv As KeyValuePair(Of String, DRAVOLIOControlBase) In _hostedDetailContent
                Dim child As DRAVOLIOControlBase = kv.Value
                If child Is Nothing Then Continue For
                ' Every child except the one for the given key is hidden. With isVisible False,
                ' all children are hidden.
                If Not String.Equals(kv.Key, selectedKey, StringComparison.Ordinal) OrElse Not isVisible Then
                    child.Visible = False
                    Continue For
                End If

                ' Placing the selected child is left to the contract policy, which receives the
                ' detail pane rect along with the target bounds.
                DRAVOLIOHostedContentContractPolicy.PlaceChild(child, boundsPx, dpi, _detailRect)
            Next
        End Sub

        Private Sub HideAllHostedDetailContent()
            For Each child As DRAVOLIOControlBase In _hostedDetailContent.Values
                If child Is Nothing Then Continue For
                child.Visible = False
            Next
        End Sub

        Private Shared Function ResolveHostedContentClip(child As DRAVOLIOControlBase) As SKRect?
            If child Is Nothing Then Return Nothing
            Return child.ClipBoundsLogicalInternal
        End Function

    End Class

End Namespace
