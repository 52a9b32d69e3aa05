' Declares the tile box control, its nested tile item model and the control's lifecycle cleanup.
' An item carries title text, an optional IconId used as its selection identity, and a bitmap that
' is either given directly or produced by a provider callback; an optional disposer callback
' decides whether the item owns that bitmap. Paint reads an immutable bitmap snapshot guarded by a
' lock, and a provider bitmap with a disposer is retained until a later refresh replaces or
' releases it or the item is disposed. Detach and dispose both stop the selection animation and
' cancel pointer and scroll interaction, and dispose then releases the adapter, painters, items
' and frame cache.
Imports System.Linq
Imports SkiaSharp
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Scroll
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Performance
Imports Privarex.UI.Virtualization

Namespace Components
''' <summary>
''' DRAVOLIOTileBox — native host for DRAVOLIO tile rendering.
''' Hosts the live tile scene, owns tile renderer/shadow runtime, and manages layout, themes, and input.
''' </summary>
Partial Public NotInheritable Class DRAVOLIOTileBox
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract
    Implements IMASScrollContentSizeContract
    Implements IMASControlRuntimeServicesConsumer
    ''' <summary>
    ''' Resolved once per type and shared by all instances; RenderCore asserts both before drawing,
    ''' and _tileContract is passed to each DrawTile call.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTileBox))

    Private Shared ReadOnly _tileContract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTileItemContract))

    ''' <summary>
    ''' Tile item model with an optional direct or provider-backed bitmap payload.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOTileItem
        Implements IDisposable

        Public Property Title As String = ""
        Public Property Subtitle As String = ""
        Public Property Tag As Object = Nothing
        ''' <summary>
        ''' Guid.Empty marks an item that is selected by reference; any other value is matched
        ''' against SelectedId.
        ''' </summary>
        Public Property IconId As Guid = Guid.Empty

        ''' <summary>
        ''' Guards the snapshot and the owned provider bitmap fields; providers and disposers are
        ''' called outside it.
        ''' </summary>
        Private ReadOnly _bitmapGate As New Object()
        ''' <summary>Optional bitmap payload used to render an image into the icon area.</summary>
        Private _bitmap As SKBitmap

        ''' <summary>Optional callback used to release a caller-owned bitmap.</summary>
        Private _bitmapDisposer As Action(Of SKBitmap)

        ''' <summary>Optional provider that resolves a bitmap when the item needs to paint.</summary>
        Private _bitmapProvider As Func(Of SKBitmap)

        ''' <summary>Disposal callback for provider-produced bitmaps retained by the item.</summary>
        Private _providerBitmapDisposer As Action(Of SKBitmap)

        ''' <summary>Latest provider-produced bitmap that this item owns via the provider dispose contract.</summary>
        Private _ownedProviderSnapshotBitmap As SKBitmap

        ''' <summary>Disposal callback paired with the currently retained provider-produced bitmap.</summary>
        Private _ownedProviderSnapshotDisposer As Action(Of SKBitmap)

        ''' <summary>Immutable render snapshot used by DRAVOLIOTileBox paint and virtualization decisions.</summary>
        Private _bitmapSnapshot As DRAVOLIOTileBitmapRenderSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Empty

        ''' <summary>Monotonic render snapshot revision increased after bitmap source/disposal contract changes.</summary>
        Private _bitmapSnapshotRevision As Integer = 0
        ''' <summary>
        ''' Once this is set, snapshot reads return Empty, GetBitmap returns Nothing and Dispose
        ''' returns early.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New()
        End Sub

        ''' <summary>Creates a tile item around a caller-owned bitmap without taking lifetime responsibility for it.</summary>
        Public Sub New(title As String, subtitle As String, bmp As SKBitmap)
            ' No disposer means the bitmap stays caller-owned: the snapshot reports it as
            ' borrowed, and releases never touch it.
            Me.New(title, subtitle, bmp, DirectCast(Nothing, Action(Of SKBitmap)))
        End Sub

        ''' <summary>Creates a tile item and explicitly selects whether standard disposal should dispose the bitmap.</summary>
        Public Sub New(title As String, subtitle As String, bmp As SKBitmap, takeOwnership As Boolean)
            ' takeOwnership True supplies a disposer that calls SKBitmap.Dispose; False supplies
            ' none, which leaves the bitmap borrowed.
            Me.New(title, subtitle, bmp, ResolveDefaultBitmapDisposer(takeOwnership))
        End Sub

        ''' <summary>Creates a tile item with a caller-defined bitmap disposal policy.</summary>
        Public Sub New(title As String, subtitle As String, bmp As SKBitmap, bitmapDisposer As Action(Of SKBitmap))
            Me.Title = If(title, String.Empty)
            Me.Subtitle = If(subtitle, String.Empty)
            Me.IconId = Guid.Empty
            _bitmap = bmp
            _bitmapDisposer = bitmapDisposer
            _bitmapProvider = Nothing
            _providerBitmapDisposer = Nothing
            ' Direct-bitmap items build their snapshot here, while provider items wait for
            ' RefreshBitmapRenderSnapshot, which AddItem calls.
            RefreshBitmapRenderSnapshot()
        End Sub

        Public Sub New(title As String, subtitle As String, iconId As Guid, provider As Func(Of SKBitmap))
            Me.New(title, subtitle, iconId, provider, DirectCast(Nothing, Action(Of SKBitmap)))
        End Sub

        Public Sub New(title As String, subtitle As String, iconId As Guid, provider As Func(Of SKBitmap), takeOwnership As Boolean)
            Me.New(title, subtitle, iconId, provider, ResolveDefaultBitmapDisposer(takeOwnership))
        End Sub

        Public Sub New(title As String, subtitle As String, iconId As Guid, provider As Func(Of SKBitmap), bitmapDisposer As Action(Of SKBitmap))
            If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
            Me.Title = If(title, String.Empty)
            Me.Subtitle = If(subtitle, String.Empty)
            Me.IconId = iconId
            _bitmapProvider = provider
            _providerBitmapDisposer = bitmapDisposer
            _bitmap = Nothing
            _bitmapDisposer = Nothing
        End Sub

        ''' <summary>Resolves the currently available item bitmap without mutating native resources.</summary>
        Public Function GetBitmap() As SKBitmap
            ' Direct items return the field as is. Provider items return the snapshot's drawable
            ' bitmap when there is one, and otherwise call the provider and store the result as a
            ' new snapshot.
            If _disposed Then Return Nothing
            If _bitmapProvider Is Nothing Then Return _bitmap
            Dim cachedBitmap = GetBitmapRenderSnapshot().TryGetDrawableBitmap()
            If cachedBitmap IsNot Nothing Then Return cachedBitmap
            Return ResolveProviderBitmapForExternalDemand()
        End Function

        ''' <summary>Refreshes the immutable render snapshot from the current bitmap source.</summary>
        Friend Sub RefreshBitmapRenderSnapshot()
            ' A disposed item ends with an empty snapshot, whatever its sources held.
            If _disposed Then
                SyncLock _bitmapGate
                    _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Empty
                End SyncLock
                Return
            End If

            Dim bitmap As SKBitmap = Nothing
            Dim ownershipKind As DRAVOLIOTileBitmapOwnershipKind = DRAVOLIOTileBitmapOwnershipKind.None
            Dim usesProvider As Boolean = False

            If _bitmapProvider Is Nothing Then
                ' Without a provider, any retained provider bitmap is released before the direct
                ' bitmap is snapshotted.
                ReleaseOwnedProviderSnapshot()
                bitmap = _bitmap
                ownershipKind = ResolveDirectBitmapOwnership(bitmap)
            Else
                ' The provider runs outside the lock; a throwing provider yields Nothing and
                ' ownership None.
                bitmap = ResolveProviderBitmap("DRAVOLIOTileItem.RefreshBitmapRenderSnapshot")
                ownershipKind = ResolveProviderBitmapOwnership(bitmap)
                usesProvider = True
            End If

            SyncLock _bitmapGate
                ' The revision rises with each new snapshot and wraps from Integer.MaxValue to 1,
                ' so 0 appears only before the first snapshot.
                _bitmapSnapshotRevision = NextBitmapSnapshotRevision(_bitmapSnapshotRevision)
                _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Create(bitmap, ownershipKind, IconId, _bitmapSnapshotRevision, usesProvider)
            End SyncLock
        End Sub

        ''' <summary>Returns the immutable render snapshot used by DRAVOLIOTileBox paint.</summary>
        Friend Function GetBitmapRenderSnapshot() As DRAVOLIOTileBitmapRenderSnapshot
            If _disposed Then Return DRAVOLIOTileBitmapRenderSnapshot.Empty
            SyncLock _bitmapGate
                If _bitmapSnapshot Is Nothing Then Return DRAVOLIOTileBitmapRenderSnapshot.Empty
                Return _bitmapSnapshot
            End SyncLock
        End Function

        ''' <summary>Releases bitmap resources owned according to the current disposal contract without releasing caller-owned resources.</summary>
        Friend Sub ReleaseOwnedBitmapResources()
            ' The provider bitmap is released first, then the direct bitmap; bitmaps without a
            ' disposer are left to their caller.
            ReleaseOwnedProviderSnapshot()
            ReleaseOwnedDirectBitmap()
        End Sub

        Private Function ResolveProviderBitmap(context As String) As SKBitmap
            Dim provider = _bitmapProvider
            If provider Is Nothing Then Return Nothing
            Try
                Return provider.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, context)
                Return Nothing
            End Try
        End Function

        Private Function ResolveProviderBitmapForExternalDemand() As SKBitmap
            Dim bitmap = ResolveProviderBitmap("DRAVOLIOTileItem.GetBitmap.ExternalDemand")
            If bitmap Is Nothing Then Return Nothing

            ' Resolving ownership can dispose the previously retained provider bitmap before the
            ' new snapshot is stored below.
            Dim ownershipKind = ResolveProviderBitmapOwnership(bitmap)
            SyncLock _bitmapGate
                _bitmapSnapshotRevision = NextBitmapSnapshotRevision(_bitmapSnapshotRevision)
                _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Create(bitmap, ownershipKind, IconId, _bitmapSnapshotRevision, True)
            End SyncLock
            Return bitmap
        End Function

        Private Function ResolveDirectBitmapOwnership(bitmap As SKBitmap) As DRAVOLIOTileBitmapOwnershipKind
            If bitmap Is Nothing Then Return DRAVOLIOTileBitmapOwnershipKind.None
            If _bitmapDisposer Is Nothing Then Return DRAVOLIOTileBitmapOwnershipKind.BorrowedDirect
            Return DRAVOLIOTileBitmapOwnershipKind.OwnedDirect
        End Function

        ''' <summary>
        ''' There are three outcomes: no bitmap gives None, no disposer gives borrowed, and a
        ''' disposer makes the item retain and own the bitmap. The first two release any bitmap
        ''' retained earlier.
        ''' </summary>
        Private Function ResolveProviderBitmapOwnership(bitmap As SKBitmap) As DRAVOLIOTileBitmapOwnershipKind
            If bitmap Is Nothing Then
                ReleaseOwnedProviderSnapshot()
                Return DRAVOLIOTileBitmapOwnershipKind.None
            End If

            If _providerBitmapDisposer Is Nothing Then
                ReleaseOwnedProviderSnapshot()
                Return DRAVOLIOTileBitmapOwnershipKind.BorrowedProviderSnapshot
            End If

            ReplaceOwnedProviderSnapshot(bitmap, _providerBitmapDisposer)
            Return DRAVOLIOTileBitmapOwnershipKind.OwnedProviderSnapshot
        End Function

        Private Sub ReplaceOwnedProviderSnapshot(bitmap As SKBitmap, disposer As Action(Of SKBitmap))
            Dim oldBitmap As SKBitmap = Nothing
            Dim oldDisposer As Action(Of SKBitmap) = Nothing
            SyncLock _bitmapGate
                ' When the provider returns the bitmap already retained, only the disposer is
                ' updated, so the bitmap in use is not disposed.
                If ReferenceEquals(_ownedProviderSnapshotBitmap, bitmap) Then
                    _ownedProviderSnapshotDisposer = disposer
                    Return
                End If

                oldBitmap = _ownedProviderSnapshotBitmap
                oldDisposer = _ownedProviderSnapshotDisposer
                _ownedProviderSnapshotBitmap = bitmap
                _ownedProviderSnapshotDisposer = disposer
                ' Clearing the snapshot keeps paint from drawing the old bitmap that is about to
                ' be disposed.
                _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Empty
            End SyncLock
            ' The old bitmap is disposed after leaving the lock, so disposer callbacks never run
            ' while the gate is held.
            DisposeBitmapWithDisposer(oldBitmap, oldDisposer, "DRAVOLIOTileItem.ProviderSnapshot.Replace")
        End Sub

        Private Sub ReleaseOwnedProviderSnapshot()
            Dim oldBitmap As SKBitmap = Nothing
            Dim oldDisposer As Action(Of SKBitmap) = Nothing
            SyncLock _bitmapGate
                oldBitmap = _ownedProviderSnapshotBitmap
                oldDisposer = _ownedProviderSnapshotDisposer
                _ownedProviderSnapshotBitmap = Nothing
                _ownedProviderSnapshotDisposer = Nothing
                _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Empty
            End SyncLock
            DisposeBitmapWithDisposer(oldBitmap, oldDisposer, "DRAVOLIOTileItem.ProviderSnapshot.Release")
        End Sub

        Private Sub ReleaseOwnedDirectBitmap()
            Dim oldBitmap As SKBitmap = Nothing
            Dim oldDisposer As Action(Of SKBitmap) = Nothing
            SyncLock _bitmapGate
                ' A caller-owned direct bitmap, one without a disposer, is left untouched along
                ' with its snapshot.
                If _bitmap Is Nothing OrElse _bitmapDisposer Is Nothing Then Return
                oldBitmap = _bitmap
                oldDisposer = _bitmapDisposer
                _bitmap = Nothing
                _bitmapDisposer = Nothing
                _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Empty
            End SyncLock
            DisposeBitmapWithDisposer(oldBitmap, oldDisposer, "DRAVOLIOTileItem.DirectBitmap.Release")
        End Sub

        Private Shared Function ResolveDefaultBitmapDisposer(takeOwnership As Boolean) As Action(Of SKBitmap)
            If Not takeOwnership Then Return Nothing
            Return AddressOf DisposeBitmapDirectly
        End Function

        Private Shared Sub DisposeBitmapDirectly(bitmap As SKBitmap)
            If bitmap IsNot Nothing Then bitmap.Dispose()
        End Sub

        Private Shared Sub DisposeBitmapWithDisposer(bitmap As SKBitmap, disposer As Action(Of SKBitmap), context As String)
            ' A missing bitmap or a missing disposer means nothing to release, and an exception
            ' from a disposer is swallowed.
            If bitmap Is Nothing OrElse disposer Is Nothing Then Return
            Try
                disposer.Invoke(bitmap)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End Sub

        Private Shared Function NextBitmapSnapshotRevision(current As Integer) As Integer
            If current = Integer.MaxValue Then Return 1
            Return current + 1
        End Function

        Public Overrides Function ToString() As String
            Return Title
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Idempotent. Owned bitmaps are released while the fields still point at them, and
            ' then every source is cleared so later refreshes produce Empty.
            If _disposed Then Return
            _disposed = True
            ReleaseOwnedBitmapResources()
            SyncLock _bitmapGate
                _bitmap = Nothing
                _bitmapDisposer = Nothing
                _bitmapProvider = Nothing
                _providerBitmapDisposer = Nothing
                _bitmapSnapshot = DRAVOLIOTileBitmapRenderSnapshot.Empty
            End SyncLock
            Tag = Nothing
        End Sub
    End Class

    ' Creation / Lifecycle
    Private Sub SafeInvalidate()
        ' Passed as the repaint callback to the scroll adapter and the motion runner; the cache is
        ' marked dirty before invalidating.
        Try
            MarkFrameCacheDirty()
            InvalidateVisual()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
        End Try
    End Sub

    Protected Overrides Sub OnDetached()
        ' Detach stops the animation and cancels interactions but keeps the items and the adapter,
        ' so the control can render again after reattaching.
        MyBase.OnDetached()
        StopSelectionMotion()
        CancelVirtualizationLifecycleInteractions()
    End Sub

    Private Sub CancelVirtualizationLifecycleInteractions()
        _pressedIndex = -1
        _hoverIndex = -1
        _isOverScrollbar = False
        ' The plan is dropped so the next render asks the coordinator for a fresh one.
        _lastVirtualizationPlan = Nothing
        Try
            If _scroll IsNot Nothing Then _scroll.CancelInteraction()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
        End Try
        MarkFrameCacheDirty()
    End Sub

    ''' <summary>
    ''' Animation and interaction are cancelled for both disposing values, and managed resources are
    ''' released only when disposing is True.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        StopSelectionMotion()
        CancelVirtualizationLifecycleInteractions()
        MyBase.Dispose(disposing)
        If disposing Then
            If _scroll IsNot Nothing Then
                Try
                    _scroll.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try
                _scroll = Nothing
            End If
            If _tilePainter IsNot Nothing Then
                Try
                    _tilePainter.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try
                _tilePainter = Nothing
            End If
            Try
                ' Each item is disposed, which releases only the bitmaps its disposal contract
                ' owns; one failing item does not stop the rest.
                For Each item In _items
                    Try
                        item?.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                    End Try
                Next
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
            ' The frame cache bitmap is released after the items, and the two painters are
            ' disposed last.
            DisposeFrameCache()
            Try
                _shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try

            Try
                _primitives.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End If
    End Sub

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTileBox
        SetSize(sizeIntent)
        Return Me
    End Function
End Class ' DRAVOLIOTileBox
End Namespace
