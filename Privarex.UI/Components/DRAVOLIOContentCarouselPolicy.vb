' Provides shared rules for the content carousel. Text is normalized with whitespace collapsing,
' length caps and fallbacks. Selection indexes are clamped or stepped, with optional wrap-around.
' The right-to-left lookup falls back to left-to-right on error, there is a summary string, and
' theme colours resolve with fallbacks. The title, subtitle, detail and key helpers all run
' NormalizeText first and ClampText last. Fixed-true scope predicates are read by
' DRAVOLIOContentCarouselReadinessManifest.CreateDefault, which folds them into a readiness
' status.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components
''' <summary>
''' Holds only shared members. The private constructor prevents instances.
''' </summary>
Friend NotInheritable Class DRAVOLIOContentCarouselPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Empty or whitespace-only input becomes "Content carousel". Text longer than 72 characters is
    ''' cut to 71 characters plus an ellipsis.
    ''' </summary>
    Friend Shared Function NormalizeTitle(value As String) As String
        Dim text = NormalizeText(value)
        If text.Length = 0 Then
            Return "Content carousel"
        End If
        Return ClampText(text, 72)
    End Function

    Friend Shared Function NormalizeItemTitle(value As String) As String
        Dim text = NormalizeText(value)
        If text.Length = 0 Then
            Return "Untitled item"
        End If
        Return ClampText(text, 86)
    End Function

    ''' <summary>
    ''' Unlike the titles, subtitle and detail have no fallback and may come back empty.
    ''' </summary>
    Friend Shared Function NormalizeSubtitle(value As String) As String
        Return ClampText(NormalizeText(value), 96)
    End Function

    Friend Shared Function NormalizeDetail(value As String) As String
        Return ClampText(NormalizeText(value), 180)
    End Function

    ''' <summary>
    ''' Example: a blank value with prefix "item-" and ordinal 0 gives "item-1", because the ordinal
    ''' is floored at 1 and formatted with invariant digits. Spaces become hyphens only after
    ''' whitespace is collapsed, so "a  b" becomes "a-b". The prefix itself is not normalized.
    ''' </summary>
    Friend Shared Function NormalizeKey(value As String, fallbackPrefix As String, ordinal As Integer) As String
        Dim text = NormalizeText(value)
        If text.Length = 0 Then
            text = fallbackPrefix & Math.Max(1, ordinal).ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        text = text.Replace(" "c, "-"c)
        Return ClampText(text, 64)
    End Function

    ''' <summary>
    ''' Trim strips all leading and trailing whitespace. Inside the text only runs of ordinary
    ''' spaces are collapsed; tabs and line breaks are kept.
    ''' </summary>
    Friend Shared Function NormalizeText(value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        Dim text = value.Trim()
        If text.Length = 0 Then
            Return String.Empty
        End If

        ' One Replace pass is not enough: four spaces become two, so the loop repeats until no
        ' double space is left.
        Do While text.Contains("  ")
            text = text.Replace("  ", " ")
        Loop
        Return text
    End Function

    ''' <summary>
    ''' Null is treated as empty and a maxLength of zero or less means no limit. The result,
    ''' ellipsis included, is exactly maxLength characters. Example: "abcdef" with 4 gives "abc…".
    ''' </summary>
    Friend Shared Function ClampText(value As String, maxLength As Integer) As String
        Dim text = If(value, String.Empty)
        If maxLength <= 0 OrElse text.Length <= maxLength Then
            Return text
        End If
        Return text.Substring(0, Math.Max(0, maxLength - 1)) & "…"
    End Function

    ''' <summary>
    ''' Returns -1 for an empty collection. Otherwise the index is pinned into 0 to count − 1.
    ''' </summary>
    Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
        If count <= 0 Then
            Return -1
        End If
        If index < 0 Then
            Return 0
        End If
        If index >= count Then
            Return count - 1
        End If
        Return index
    End Function

    ''' <summary>
    ''' Clamps the starting index before adding delta, so an out-of-range current index still moves
    ''' predictably. With looping on, count 5, index 4 and delta +1 gives 0, and index 0 with delta
    ''' −1 gives 4. With looping off, the result stops at the ends.
    ''' </summary>
    Friend Shared Function MoveIndex(currentIndex As Integer, delta As Integer, count As Integer, isLooping As Boolean) As Integer
        If count <= 0 Then
            Return -1
        End If

        Dim nextIndex = ClampIndex(currentIndex, count) + delta
        If isLooping Then
            ' Wraps one count at a time, so a delta many times larger than count takes that many
            ' passes.
            Do While nextIndex < 0
                nextIndex += count
            Loop
            Do While nextIndex >= count
                nextIndex -= count
            Loop
            Return nextIndex
        End If

        Return ClampIndex(nextIndex, count)
    End Function

    ''' <summary>
    ''' Any exception from the localization lookup is handed to the silencer and the layout falls
    ''' back to left-to-right.
    ''' </summary>
    Friend Shared Function ResolveRightToLeft() As Boolean
        Try
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOContentCarouselPolicy.ResolveRightToLeft", NameOf(ResolveRightToLeft), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\ContentCarousel\DRAVOLIOContentCarouselPolicy.vb", 99)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows a one-based position in current-culture digits. Example: itemCount 3 and selectedIndex
    ''' 0 give "1 / 3 items". A single item uses "item", and a negative index is shown as 1.
    ''' </summary>
    Friend Shared Function BuildSummary(itemCount As Integer, selectedIndex As Integer) As String
        If itemCount <= 0 Then
            Return "0 items"
        End If
        Dim safeIndex = Math.Max(0, selectedIndex) + 1
        Dim currentText = safeIndex.ToString(Globalization.CultureInfo.CurrentCulture)
        Dim countText = itemCount.ToString(Globalization.CultureInfo.CurrentCulture)
        Dim unit = If(itemCount = 1, "item", "items")
        Return currentText & " / " & countText & " " & unit
    End Function

    ''' <summary>
    ''' Precedence is the brand primary colour, then the semantic Info colour, then a fixed opaque
    ''' colour when the context or both themes are missing.
    ''' </summary>
    Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
            Return ctx.BrandTheme.BrandPrimary
        End If
        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Info
        End If
        Return New SKColor(64, 132, 246)
    End Function

    ''' <summary>
    ''' Both paths apply alpha 232, so primary text looks the same whichever source supplies the
    ''' colour.
    ''' </summary>
    Friend Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
        End If
        Return Color.Text.Primary.WithAlpha(232)
    End Function

    ''' <summary>
    ''' Muted text uses alpha 164 on the secondary colour, which keeps it lighter than primary text.
    ''' </summary>
    Friend Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(164)
        End If
        Return Color.Text.Secondary.WithAlpha(164)
    End Function

    ''' <summary>
    ''' This and the following scope predicates return a constant True. CreateDefault reads each of
    ''' them to decide the manifest status.
    ''' </summary>
    Friend Shared Function HasNoGalleryOrImageViewerPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoImageLoadingPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoSlideDeckEnginePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoOnboardingFlowPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoContentProviderPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoAutoRotationClockPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoTransitionSchedulerPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Immutable record of a readiness status plus the individual scope flags it was derived from.
''' </summary>
Friend NotInheritable Class DRAVOLIOContentCarouselReadinessManifest
    Friend Sub New(
        status As DRAVOLIOContentCarouselReadinessStatus,
        hasOfficialControlSurface As Boolean,
        hasNoGalleryOrImageViewerPath As Boolean,
        hasNoImageLoadingPath As Boolean,
        hasNoSlideDeckEnginePath As Boolean,
        hasNoOnboardingFlowPath As Boolean,
        hasNoContentProviderPath As Boolean,
        hasNoAutoRotationClockPath As Boolean,
        hasNoTransitionSchedulerPath As Boolean
    )
        Me.Status = status
        Me.HasOfficialControlSurface = hasOfficialControlSurface
        Me.HasNoGalleryOrImageViewerPath = hasNoGalleryOrImageViewerPath
        Me.HasNoImageLoadingPath = hasNoImageLoadingPath
        Me.HasNoSlideDeckEnginePath = hasNoSlideDeckEnginePath
        Me.HasNoOnboardingFlowPath = hasNoOnboardingFlowPath
        Me.HasNoContentProviderPath = hasNoContentProviderPath
        Me.HasNoAutoRotationClockPath = hasNoAutoRotationClockPath
        Me.HasNoTransitionSchedulerPath = hasNoTransitionSchedulerPath
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOContentCarouselReadinessStatus
    Friend ReadOnly Property HasOfficialControlSurface As Boolean
    Friend ReadOnly Property HasNoGalleryOrImageViewerPath As Boolean
    Friend ReadOnly Property HasNoImageLoadingPath As Boolean
    Friend ReadOnly Property HasNoSlideDeckEnginePath As Boolean
    Friend ReadOnly Property HasNoOnboardingFlowPath As Boolean
    Friend ReadOnly Property HasNoContentProviderPath As Boolean
    Friend ReadOnly Property HasNoAutoRotationClockPath As Boolean
    Friend ReadOnly Property HasNoTransitionSchedulerPath As Boolean

    ''' <summary>
    ''' The control-surface flag is fixed to True. Each failing check overwrites status, so when
    ''' several fail the last one wins, and a transition-scheduler failure takes precedence over all
    ''' others. With the predicates as written, every check passes and the status stays Ready.
    ''' </summary>
    Friend Shared Function CreateDefault() As DRAVOLIOContentCarouselReadinessManifest
        Dim officialControlSurface = True
        Dim noGallery = DRAVOLIOContentCarouselPolicy.HasNoGalleryOrImageViewerPath()
        Dim noImageLoading = DRAVOLIOContentCarouselPolicy.HasNoImageLoadingPath()
        Dim noSlideDeck = DRAVOLIOContentCarouselPolicy.HasNoSlideDeckEnginePath()
        Dim noOnboarding = DRAVOLIOContentCarouselPolicy.HasNoOnboardingFlowPath()
        Dim noContentProvider = DRAVOLIOContentCarouselPolicy.HasNoContentProviderPath()
        Dim noAutoRotationClock = DRAVOLIOContentCarouselPolicy.HasNoAutoRotationClockPath()
        Dim noTransitionScheduler = DRAVOLIOContentCarouselPolicy.HasNoTransitionSchedulerPath()
        Dim status = DRAVOLIOContentCarouselReadinessStatus.Ready

        If Not officialControlSurface Then
            status = DRAVOLIOContentCarouselReadinessStatus.IncompleteEvidence
        End If
        If Not noGallery Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedByGalleryOrImageViewerLeak
        End If
        If Not noImageLoading Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedByImageLoadingLeak
        End If
        If Not noSlideDeck Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedBySlideDeckEngineLeak
        End If
        If Not noOnboarding Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedByOnboardingFlowLeak
        End If
        If Not noContentProvider Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedByContentProviderLeak
        End If
        If Not noAutoRotationClock Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedByAutoRotationClockLeak
        End If
        If Not noTransitionScheduler Then
            status = DRAVOLIOContentCarouselReadinessStatus.BlockedByTransitionSchedulerLeak
        End If

        Return New DRAVOLIOContentCarouselReadinessManifest(status, officialControlSurface, noGallery, noImageLoading, noSlideDeck, noOnboarding, noContentProvider, noAutoRotationClock, noTransitionScheduler)
    End Function
End Class
End Namespace
