' Records immutable descriptions of the content slots a component hosts, and holds the rules for
' placing hosted child controls. The policy class builds one slot snapshot per child. It records
' whether a non-disposed child exists, whether it is visible and whether its bounds are usable.
' The contract snapshot gathers those slots for one owner and answers validity and key lookups.
' PlaceChild turns pixel bounds into logical units by dividing by the dpi, then hands them to the
' child. It hides the child instead when the bounds cannot be used.
Imports Privarex.UI.Controls
Imports SkiaSharp

Namespace Components
    Friend NotInheritable Class DRAVOLIOHostedContentSlotSnapshot

        Friend Sub New(ownerComponentId As String,
                       slotKey As String,
                       slotKind As DRAVOLIOHostedContentSlotKind,
                       childTypeName As String,
                       childName As String,
                       isHosted As Boolean,
                       isVisible As Boolean,
                       hasPlacement As Boolean,
                       boundsLogical As SKRect,
                       clipBoundsLogical As SKRect?,
                       lifecycleGeneration As Integer)
            ' Null text becomes an empty string, so the Length checks in IsStructurallyValid never
            ' meet Nothing.
            _OwnerComponentId = Normalize(ownerComponentId)
            _SlotKey = Normalize(slotKey)
            _SlotKind = slotKind
            _ChildTypeName = Normalize(childTypeName)
            _ChildName = Normalize(childName)
            _IsHosted = isHosted
            _IsVisible = isVisible
            _HasPlacement = hasPlacement
            _BoundsLogical = boundsLogical
            _ClipBoundsLogical = clipBoundsLogical
            ' Negative generations are clamped, so -3 is stored as 0.
            _LifecycleGeneration = Math.Max(0, lifecycleGeneration)
        End Sub

        Friend ReadOnly Property OwnerComponentId As String
        Friend ReadOnly Property SlotKey As String
        Friend ReadOnly Property SlotKind As DRAVOLIOHostedContentSlotKind
        Friend ReadOnly Property ChildTypeName As String
        Friend ReadOnly Property ChildName As String
        Friend ReadOnly Property IsHosted As Boolean
        Friend ReadOnly Property IsVisible As Boolean
        Friend ReadOnly Property HasPlacement As Boolean
        Friend ReadOnly Property BoundsLogical As SKRect
        Friend ReadOnly Property ClipBoundsLogical As SKRect?
        Friend ReadOnly Property LifecycleGeneration As Integer

        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                ' Child name and type are not required, so a slot with no hosted child still
                ' counts as valid. Only the owner, the key and a kind other than Unknown are needed.
                Return OwnerComponentId.Length > 0 AndAlso
                       SlotKey.Length > 0 AndAlso
                       SlotKind <> DRAVOLIOHostedContentSlotKind.Unknown AndAlso
                       LifecycleGeneration >= 0
            End Get
        End Property

        ''' <summary>
        ''' Trims the value and collapses runs of spaces to one, so "  a   b " becomes "a b". The
        ''' loop is needed because a single Replace pass turns three spaces into two. Only the space
        ''' character is affected, not tabs.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            If value Is Nothing Then Return String.Empty

            Dim normalized = value.Trim()
            If normalized.Length = 0 Then Return String.Empty

            Do While normalized.Contains("  ")
                normalized = normalized.Replace("  ", " ")
            Loop

            Return normalized
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOHostedContentContractSnapshot

        Private ReadOnly _slots As IReadOnlyList(Of DRAVOLIOHostedContentSlotSnapshot)

        Friend Sub New(ownerComponentId As String,
                       lifecycleGeneration As Integer,
                       slots As IEnumerable(Of DRAVOLIOHostedContentSlotSnapshot))
            _OwnerComponentId = Normalize(ownerComponentId)
            _LifecycleGeneration = Math.Max(0, lifecycleGeneration)

            ' The caller's sequence is copied into an array and null entries are dropped. Later
            ' changes to that sequence do not reach the snapshot, and a Nothing sequence gives an
            ' empty slot list.
            Dim copy As New List(Of DRAVOLIOHostedContentSlotSnapshot)()
            If slots IsNot Nothing Then
                For Each slot As DRAVOLIOHostedContentSlotSnapshot In slots
                    If slot Is Nothing Then Continue For
                    copy.Add(slot)
                Next
            End If

            _slots = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOHostedContentSlotSnapshot)(copy.ToArray())
        End Sub

        Friend ReadOnly Property OwnerComponentId As String
        Friend ReadOnly Property LifecycleGeneration As Integer
        Friend ReadOnly Property Slots As IReadOnlyList(Of DRAVOLIOHostedContentSlotSnapshot)
            Get
                Return _slots
            End Get
        End Property
        Friend ReadOnly Property SlotCount As Integer
            Get
                Return _slots.Count
            End Get
        End Property
        Friend ReadOnly Property HostedSlotCount As Integer
            Get
                Dim count = 0
                For Each slot As DRAVOLIOHostedContentSlotSnapshot In _slots
                    If slot IsNot Nothing AndAlso slot.IsHosted Then count += 1
                Next
                Return count
            End Get
        End Property
        ''' <summary>
        ''' The contract is valid when the owner is non-empty, every slot is valid on its own and no
        ''' two slot keys are equal ignoring case. For example, "Header" and "header" together fail.
        ''' An owner with no slots is valid.
        ''' </summary>
        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                If OwnerComponentId.Length = 0 Then Return False

                Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each slot As DRAVOLIOHostedContentSlotSnapshot In _slots
                    If slot Is Nothing OrElse Not slot.IsStructurallyValid Then Return False
                    If Not seen.Add(slot.SlotKey) Then Return False
                Next

                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns True at the first hosted slot whose key matches ignoring case. The lookup key is
        ''' only trimmed, while stored keys also had inner space runs collapsed, so "a  b" will not
        ''' find "a b". An empty key never matches.
        ''' </summary>
        Friend Function HasHostedSlot(slotKey As String) As Boolean
            Dim key = Normalize(slotKey)
            If key.Length = 0 Then Return False

            For Each slot As DRAVOLIOHostedContentSlotSnapshot In _slots
                If slot IsNot Nothing AndAlso slot.IsHosted AndAlso String.Equals(slot.SlotKey, key, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Same lookup as HasHostedSlot, but the slot must also be visible. CreateSnapshot marks a
        ''' slot visible only when it has a live child.
        ''' </summary>
        Friend Function HasVisibleHostedSlot(slotKey As String) As Boolean
            Dim key = Normalize(slotKey)
            If key.Length = 0 Then Return False

            For Each slot As DRAVOLIOHostedContentSlotSnapshot In _slots
                If slot IsNot Nothing AndAlso slot.IsHosted AndAlso slot.IsVisible AndAlso String.Equals(slot.SlotKey, key, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private Shared Function Normalize(value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Trim()
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOHostedContentContractPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Trims the value and uses the trimmed fallback when nothing is left. It then turns spaces
        ''' into hyphens and cuts the result to 96 characters. For example, value " " with fallback
        ''' " Main Body " gives "Main-Body". If both are empty the result is empty.
        ''' </summary>
        Friend Shared Function NormalizeSlotKey(value As String, fallback As String) As String
            Dim key = (If(value, String.Empty)).Trim()
            If key.Length = 0 Then
                key = (If(fallback, String.Empty)).Trim()
            End If

            If key.Length = 0 Then Return String.Empty

            key = key.Replace(" "c, "-"c)
            If key.Length > 96 Then key = key.Substring(0, 96)
            Return key
        End Function

        Friend Shared Function CreateSnapshot(ownerComponentId As String,
                                              slotKey As String,
                                              slotKind As DRAVOLIOHostedContentSlotKind,
                                              child As DRAVOLIOControlBase,
                                              isVisible As Boolean,
                                              boundsLogical As SKRect,
                                              clipBoundsLogical As SKRect?,
                                              lifecycleGeneration As Integer) As DRAVOLIOHostedContentSlotSnapshot
            Dim childTypeName As String = String.Empty
            Dim childName As String = String.Empty
            ' A disposed child counts as absent. Then the type and name stay empty, and IsHosted,
            ' IsVisible and HasPlacement are all False, whatever visibility or bounds were passed
            ' in.
            Dim hasChild = child IsNot Nothing AndAlso Not child.IsDisposedInternal

            If hasChild Then
                childTypeName = child.GetType().Name
                childName = If(child.Name, String.Empty)
            End If

            ' Placement needs both a live child and usable bounds. The bounds are still stored in
            ' the snapshot even when HasPlacement is False.
            Dim hasBounds = hasChild AndAlso IsUsableBounds(boundsLogical)
            Return New DRAVOLIOHostedContentSlotSnapshot(ownerComponentId,
                                                    slotKey,
                                                    slotKind,
                                                    childTypeName,
                                                    childName,
                                                    hasChild,
                                                    hasChild AndAlso isVisible,
                                                    hasBounds,
                                                    boundsLogical,
                                                    clipBoundsLogical,
                                                    lifecycleGeneration)
        End Function

        ''' <summary>
        ''' Does nothing for a null or disposed child. Unusable pixel bounds hide the child and
        ''' return before SetLayoutPlacementInternal, so its earlier placement is not touched. An
        ''' unusable clip is dropped rather than hiding the child. For example, bounds (0,0,200,100)
        ''' at dpi 2 become the logical rect (0,0,100,50).
        ''' </summary>
        Friend Shared Sub PlaceChild(child As DRAVOLIOControlBase, boundsPx As SKRect, dpi As Single, Optional clipPx As SKRect? = Nothing)
            If child Is Nothing OrElse child.IsDisposedInternal Then Return

            ' A dpi at or below 0.01, NaN or infinite is replaced by 1, so the division in
            ' ToLogicalRect gives finite, unscaled values.
            If dpi <= 0.01F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            ' The check runs on pixel bounds before scaling. At dpi 2, a 1.5px-wide rect is
            ' rejected even though its logical width would be 0.75.
            If Not IsUsableBounds(boundsPx) Then
                child.Visible = False
                Return
            End If

            Dim boundsLogical = ToLogicalRect(boundsPx, dpi)
            Dim clipLogical As SKRect? = Nothing
            If clipPx.HasValue AndAlso IsUsableBounds(clipPx.Value) Then
                clipLogical = ToLogicalRect(clipPx.Value, dpi)
            End If

            ' Visibility is set before placement, so a child hidden by an earlier unusable-bounds
            ' call is shown again once valid bounds arrive.
            child.Visible = True
            child.SetLayoutPlacementInternal(boundsLogical, clipLogical)
        End Sub

        Friend Shared Function ToLogicalRect(rectPx As SKRect, dpi As Single) As SKRect
            ' Repeats the dpi guard because this function is Friend and can be called without
            ' going through PlaceChild.
            If dpi <= 0.01F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            Return New SKRect(rectPx.Left / dpi,
                              rectPx.Top / dpi,
                              rectPx.Right / dpi,
                              rectPx.Bottom / dpi)
        End Function

        ''' <summary>
        ''' Width and height must both exceed 1, so a 1x1 rect and any rect with Right below Left or
        ''' Bottom below Top are rejected. Any NaN edge also fails.
        ''' </summary>
        Friend Shared Function IsUsableBounds(rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso
                   rect.Width > 1.0F AndAlso
                   rect.Height > 1.0F AndAlso
                   Not Single.IsNaN(rect.Left) AndAlso
                   Not Single.IsNaN(rect.Top) AndAlso
                   Not Single.IsNaN(rect.Right) AndAlso
                   Not Single.IsNaN(rect.Bottom)
        End Function

    End Class
End Namespace
