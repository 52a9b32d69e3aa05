' Bundles a tile's icon bitmap with its ownership kind, icon id, revision and a provider-resolved
' flag so a draw pass reads one consistent set of values. Create is the only path to a new
' instance apart from the shared Empty: a missing bitmap collapses to Empty, and an ownership kind
' of None becomes BorrowedDirect. The instance keeps the caller's bitmap reference, and nothing in
' the class disposes it. Before drawing, callers go through TryGetDrawableBitmap, which hands the
' bitmap back only if it has positive width and height.
Imports SkiaSharp
Imports Privarex.UI.Diagnostics

Namespace Components

    ''' <summary>Immutable-ish bitmap snapshot used by tile rendering.</summary>
    Friend NotInheritable Class DRAVOLIOTileBitmapRenderSnapshot

        ''' <summary>
        ''' Nothing only on the Empty instance, because Create returns Empty instead of building a
        ''' snapshot around a missing bitmap.
        ''' </summary>
        Private ReadOnly _bitmap As SKBitmap
        ''' <summary>
        ''' Only Empty carries None here; Create replaces None with BorrowedDirect.
        ''' </summary>
        Private ReadOnly _ownershipKind As DRAVOLIOTileBitmapOwnershipKind
        Private ReadOnly _iconId As Guid
        Private ReadOnly _revision As Integer
        Private ReadOnly _providerResolved As Boolean

        ''' <summary>
        ''' Shared sentinel with no bitmap, Guid.Empty as icon id, revision 0 and ProviderResolved
        ''' False; HasBitmap is False on it.
        ''' </summary>
        Friend Shared ReadOnly [Empty] As New DRAVOLIOTileBitmapRenderSnapshot(Nothing, DRAVOLIOTileBitmapOwnershipKind.None, Guid.Empty, 0, False)

        Private Sub New(ByVal bitmap As SKBitmap, _
                        ByVal ownershipKind As DRAVOLIOTileBitmapOwnershipKind, _
                        ByVal iconId As Guid, _
                        ByVal revision As Integer, _
                        ByVal providerResolved As Boolean)
            _bitmap = bitmap
            _ownershipKind = ownershipKind
            _iconId = iconId
            ' Negative revisions are stored as 0, e.g. -3 becomes 0, so Revision is never
            ' negative.
            _revision = Math.Max(0, revision)
            _providerResolved = providerResolved
        End Sub

        Friend Shared Function Create(ByVal bitmap As SKBitmap, _
                                      ByVal ownershipKind As DRAVOLIOTileBitmapOwnershipKind, _
                                      ByVal iconId As Guid, _
                                      ByVal revision As Integer, _
                                      ByVal providerResolved As Boolean) As DRAVOLIOTileBitmapRenderSnapshot
            ' All other arguments are dropped here, so a caller passing a revision or icon id with
            ' no bitmap gets back Empty's values instead.
            If bitmap Is Nothing Then Return [Empty]

            Dim resolvedKind As DRAVOLIOTileBitmapOwnershipKind = ownershipKind
            ' A bitmap that is present always gets a concrete ownership kind.
            If resolvedKind = DRAVOLIOTileBitmapOwnershipKind.None Then
                resolvedKind = DRAVOLIOTileBitmapOwnershipKind.BorrowedDirect
            End If

            Return New DRAVOLIOTileBitmapRenderSnapshot(bitmap, resolvedKind, iconId, revision, providerResolved)
        End Function

        ''' <summary>
        ''' Behaves exactly like Create; the ownership kind passed in is kept as given, apart from
        ''' None being promoted.
        ''' </summary>
        Friend Shared Function CreateBorrowed(ByVal bitmap As SKBitmap, _
                                              ByVal ownershipKind As DRAVOLIOTileBitmapOwnershipKind, _
                                              ByVal iconId As Guid, _
                                              ByVal revision As Integer, _
                                              ByVal providerResolved As Boolean) As DRAVOLIOTileBitmapRenderSnapshot
            Return Create(bitmap, ownershipKind, iconId, revision, providerResolved)
        End Function

        Friend ReadOnly Property OwnershipKind() As DRAVOLIOTileBitmapOwnershipKind
            Get
                Return _ownershipKind
            End Get
        End Property

        Friend ReadOnly Property IconId() As Guid
            Get
                Return _iconId
            End Get
        End Property

        Friend ReadOnly Property Revision() As Integer
            Get
                Return _revision
            End Get
        End Property

        Friend ReadOnly Property ProviderResolved() As Boolean
            Get
                Return _providerResolved
            End Get
        End Property

        ''' <summary>
        ''' True does not mean the bitmap can be drawn; a zero-sized bitmap still reports True here.
        ''' </summary>
        Friend ReadOnly Property HasBitmap() As Boolean
            Get
                Return _bitmap IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns the stored bitmap itself or Nothing, never a new bitmap.
        ''' </summary>
        Friend Function TryGetDrawableBitmap() As SKBitmap
            Dim bmp As SKBitmap = _bitmap
            If bmp Is Nothing Then Return Nothing

            Try
                Dim info As SKImageInfo = bmp.Info
                ' Zero or negative dimensions count as nothing to draw, so the caller skips the
                ' icon.
                If info.Width <= 0 OrElse info.Height <= 0 Then Return Nothing
                Return bmp
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, _
                                                           "DRAVOLIOTileBitmapRenderSnapshot.TryGetDrawableBitmap", _
                                                           "TryGetDrawableBitmap", _
                                                           "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Surfaces\Tiles\DRAVOLIOTileBitmapRenderSnapshot.vb", _
                                                           115)
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
