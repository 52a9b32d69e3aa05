' Forwards child registration to the owning float host, mapping section-relative rectangles into
' panel coordinates when the section bounds are usable. Fixed content and the scrollable area are
' shifted by the section's top-left corner. Scrollable children go to the owner with their bounds
' unchanged. The area the owner returns is shifted back into section coordinates. Without usable
' section bounds, every rectangle passes through as given, and Remove and Clear delegate directly.
Imports SkiaSharp
Imports Privarex.UI.Controls

Namespace Rendering
    ' DRAVOLIOPanelShellContentHost
    ' DRAVOLIOPanelShellFloatHost より狭い公開面を提供する最小 content ホスト。
    ' 呼出側はセクション座標を使い、固定 content と scrollable area は内部で Panel 座標へ変換してから登録する。
    Friend NotInheritable Class DRAVOLIOPanelShellContentHost
        Private ReadOnly _owner As DRAVOLIOPanelShellFloatHost
        Private ReadOnly _sectionBoundsLogical As SKRect
        Private ReadOnly _hasSectionBounds As Boolean

        ''' <summary>
        ''' Passes SKRect.Empty, which IsUsableBounds rejects, so this host never translates
        ''' anything.
        ''' </summary>
        Friend Sub New(owner As DRAVOLIOPanelShellFloatHost)
            Me.New(owner, SKRect.Empty)
        End Sub

        Friend Sub New(owner As DRAVOLIOPanelShellFloatHost, relativeSectionBoundsLogical As SKRect)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _owner = owner
            _sectionBoundsLogical = relativeSectionBoundsLogical
            ' Decided once here; the section bounds are read-only, so translation behaviour cannot
            ' change later.
            _hasSectionBounds = IsUsableBounds(relativeSectionBoundsLogical)
        End Sub

        Friend ReadOnly Property SectionBoundsLogical As SKRect
            Get
                Return _sectionBoundsLogical
            End Get
        End Property

        ''' <summary>
        ''' Same as AddScrollable, so these bounds are not shifted by the section origin.
        ''' </summary>
        Friend Sub Add(child As DRAVOLIOControlBase,
                       relativeContentBoundsLogical As SKRect)
            AddScrollable(child, relativeContentBoundsLogical)
        End Sub

        Friend Sub AddFixed(child As DRAVOLIOControlBase,
                            relativeContentBoundsLogical As SKRect)
            _owner.AddFixedContent(child, TranslateFromSection(relativeContentBoundsLogical))
        End Sub

        Friend Sub AddScrollable(child As DRAVOLIOControlBase,
                                 relativeScrollableBoundsLogical As SKRect)
            ' Bounds go to the owner exactly as given; unlike AddFixed, no section offset is
            ' applied here.
            _owner.AddScrollableContent(child, relativeScrollableBoundsLogical)
        End Sub

        Friend Function SetScrollableArea(relativeContentBoundsLogical As SKRect) As SKRect
            ' Round trip: with section (10,20,…) a request of (0,0,100,50) becomes panel
            ' (10,20,110,70), and whatever rectangle the owner settles on is shifted back by
            ' (-10,-20).
            Dim absoluteBounds As SKRect = _owner.SetScrollableArea(TranslateFromSection(relativeContentBoundsLogical))
            Return TranslateToSection(absoluteBounds)
        End Function

        Friend Sub Remove(child As DRAVOLIOControlBase)
            _owner.RemoveContent(child)
        End Sub

        Friend Sub Clear()
            _owner.ClearContent()
        End Sub

        Private Function TranslateFromSection(relativeBoundsLogical As SKRect) As SKRect
            If Not _hasSectionBounds Then Return relativeBoundsLogical

            ' Only the section's Left and Top are used, so the section size neither clips nor
            ' limits the result.
            Return New SKRect(_sectionBoundsLogical.Left + relativeBoundsLogical.Left,
                              _sectionBoundsLogical.Top + relativeBoundsLogical.Top,
                              _sectionBoundsLogical.Left + relativeBoundsLogical.Right,
                              _sectionBoundsLogical.Top + relativeBoundsLogical.Bottom)
        End Function

        Private Function TranslateToSection(relativeBoundsLogical As SKRect) As SKRect
            If Not _hasSectionBounds Then Return relativeBoundsLogical

            Return New SKRect(relativeBoundsLogical.Left - _sectionBoundsLogical.Left,
                              relativeBoundsLogical.Top - _sectionBoundsLogical.Top,
                              relativeBoundsLogical.Right - _sectionBoundsLogical.Left,
                              relativeBoundsLogical.Bottom - _sectionBoundsLogical.Top)
        End Function

        Private Shared Function IsUsableBounds(bounds As SKRect) As Boolean
            ' Each side must exceed half a logical unit; a section 0.4 wide counts as absent and
            ' disables translation.
            Return Not bounds.IsEmpty AndAlso bounds.Width > 0.5F AndAlso bounds.Height > 0.5F
        End Function
    End Class
End Namespace
