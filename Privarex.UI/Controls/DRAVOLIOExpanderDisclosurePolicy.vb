' Holds shared rules for an expander control: cleaning and capping the header title, checking
' relative rectangles, mapping keys to an expanded state, and limiting the header to a fixed
' height. Each member is a pure function of its arguments, except ResolveRightToLeft, which reads
' the current localization. The constant True flags at the end feed
' DRAVOLIOExpanderReadinessManifest.CreateCurrent, which turns them into a readiness report.
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Localization

Namespace Controls

    Friend NotInheritable Class DRAVOLIOExpanderDisclosurePolicy

        ''' <summary>
        ''' The private constructor blocks instances, so members are reached only through the class
        ''' name.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Null becomes empty and surrounding whitespace is trimmed before the 96-character cap. A
        ''' 120-character title keeps its first 96 characters, and an all-space title returns empty.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then Return String.Empty
            If normalized.Length > 96 Then normalized = normalized.Substring(0, 96)
            Return normalized
        End Function

        Friend Shared Function ResolveRenderTitle(value As String) As String
            Dim normalized As String = NormalizeTitle(value)
            ' A null, empty or whitespace-only title falls back to the literal "Details".
            Return If(normalized.Length = 0, "Details", normalized)
        End Function

        Friend Shared Function NormalizeRelativeBounds(value As SKRect) As SKRect
            ' A NaN or infinite edge gives SKRect.Empty instead of a rectangle that would spread
            ' bad values into later arithmetic.
            If Single.IsNaN(value.Left) OrElse Single.IsNaN(value.Top) OrElse
               Single.IsNaN(value.Right) OrElse Single.IsNaN(value.Bottom) OrElse
               Single.IsInfinity(value.Left) OrElse Single.IsInfinity(value.Top) OrElse
               Single.IsInfinity(value.Right) OrElse Single.IsInfinity(value.Bottom) Then
                Return SKRect.Empty
            End If

            ' Edges are reordered so an inverted rectangle is still accepted: (10, 20, 0, 5)
            ' becomes (0, 5, 10, 20).
            Dim left As Single = System.Math.Min(value.Left, value.Right)
            Dim top As Single = System.Math.Min(value.Top, value.Bottom)
            Dim right As Single = System.Math.Max(value.Left, value.Right)
            Dim bottom As Single = System.Math.Max(value.Top, value.Bottom)
            ' A rectangle with zero width or height, after reordering, also counts as Empty.
            If right <= left OrElse bottom <= top Then Return SKRect.Empty
            Return New SKRect(left, top, right, bottom)
        End Function

        ''' <summary>
        ''' Returns the new expanded state, or Nothing for keys it does not handle so the caller can
        ''' leave the state as it is.
        ''' </summary>
        Friend Shared Function ResolveKeyboardExpandedState(
            keyCode As Keys,
            currentExpanded As Boolean,
            isRtl As Boolean) As Boolean?

            Select Case keyCode
                Case Keys.Space, Keys.Enter
                    Return Not currentExpanded
                Case Keys.Up
                    Return False
                Case Keys.Down
                    Return True
                ' Horizontal arrows follow reading direction. In left-to-right Right expands and
                ' Left collapses, and in right-to-left layouts the two are swapped.
                Case Keys.Left
                    Return isRtl
                Case Keys.Right
                    Return Not isRtl
                Case Else
                    Return Nothing
            End Select
        End Function

        Friend Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        ''' <summary>
        ''' Trims only the bottom edge so the header is at most 42 DIP times the DPI. With dpi 1.5
        ''' and bounds top 10, bottom 200, the bottom becomes 73. Shorter bounds come back
        ''' unchanged.
        ''' </summary>
        Friend Shared Function ResolveHeaderBoundsPx(bounds As SKRect, dpi As Single) As SKRect
            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            Return New SKRect(bounds.Left, bounds.Top, bounds.Right, System.Math.Min(bounds.Bottom, bounds.Top + 42.0! * safeDpi))
        End Function

        ''' <summary>
        ''' The True values here pass straight into the readiness manifest, so changing one to False
        ''' makes IsReady false.
        ''' </summary>
        Friend Shared ReadOnly Property HasKeyboardDisclosurePolicy() As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasRtlHeaderPolicy() As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoAnimationClockOwner() As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property UsesOfficialMotionRouteOnly() As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoNativePanelWrapper() As Boolean
            Get
                Return True
            End Get
        End Property

    End Class

End Namespace
