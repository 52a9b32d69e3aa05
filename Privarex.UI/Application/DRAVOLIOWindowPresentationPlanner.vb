' Computes the bounds and window state a form should start with, and captures its current
' placement for storage. Plan normalizes the profile and options, then picks the first case that
' applies: keep the form's current placement, maximize over profile-sized bounds, restore a stored
' state when allowed and still on a screen, or centre a profile-sized rectangle on the form's
' screen. Every rectangle returned passes through SanitizeAgainstWorkArea, which clamps size and
' position into the working area minus a 24-pixel guard inset. Screen lookups that throw go to the
' exception silencer and are replaced by a fallback.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics

Namespace Application

    Friend NotInheritable Class DRAVOLIOWindowPresentationPlanner

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Throws only for a null owner. A null profile becomes Standard, null options become
        ''' defaults, and a null stored state means nothing is restored.
        ''' </summary>
        Friend Shared Function Plan(ByVal owner As Form,
                                    ByVal profile As DRAVOLIOWindowPresentationProfile,
                                    ByVal options As DRAVOLIOWindowPresentationOptions,
                                    ByVal storedState As DRAVOLIOWindowPresentationState) As DRAVOLIOWindowPresentationState
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))

            Dim normalizedProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Normalize(profile)
            Dim normalizedOptions As DRAVOLIOWindowPresentationOptions = DRAVOLIOWindowPresentationOptions.Normalize(options, normalizedProfile)
            Dim fallbackState As New DRAVOLIOWindowPresentationState() With {
                .ProfileKind = normalizedProfile.Kind,
                .WindowState = FormWindowState.Normal
            }

            ' PreserveCurrent keeps the form where it is, only clamping it inside its screen, and
            ' carries over its current window state, Minimized included.
            If normalizedOptions.StartupPlacement = DRAVOLIOWindowStartupPlacement.PreserveCurrent Then
                fallbackState.Bounds = SanitizeAgainstWorkArea(owner.Bounds,
                                                               ResolveWorkingArea(owner),
                                                               normalizedProfile)
                fallbackState.WindowState = owner.WindowState
                Return fallbackState
            End If

            ' Maximized ignores any stored state. The profile bounds are still computed, so the
            ' state carries a normal-size rectangle alongside Maximized.
            If normalizedOptions.StartupPlacement = DRAVOLIOWindowStartupPlacement.Maximized Then
                fallbackState.Bounds = PlanProfileBounds(owner, normalizedProfile)
                fallbackState.WindowState = FormWindowState.Maximized
                Return fallbackState
            End If

            ' RestoreUserChoice is already False here when the options had no persistence key. A
            ' stored state without bounds, or a normal one lying off every screen, yields Nothing
            ' and falls through to the profile bounds.
            If normalizedOptions.RestoreUserChoice AndAlso storedState IsNot Nothing Then
                Dim restoredState As DRAVOLIOWindowPresentationState = TryRestoreStoredState(owner, normalizedProfile, storedState)

                If restoredState IsNot Nothing Then
                    Return restoredState
                End If
            End If

            fallbackState.Bounds = PlanProfileBounds(owner, normalizedProfile)

            If normalizedOptions.StartupPlacement = DRAVOLIOWindowStartupPlacement.Maximized Then
                fallbackState.WindowState = FormWindowState.Maximized
            End If

            Return fallbackState
        End Function

        ''' <summary>
        ''' Records the form's placement for saving. For a maximized or minimized form it stores
        ''' RestoreBounds, the normal-state rectangle, so a later restore gets a usable size; the
        ''' window state is stored as is. Returns Nothing for a null owner.
        ''' </summary>
        Friend Shared Function Capture(ByVal owner As Form,
                                       ByVal profile As DRAVOLIOWindowPresentationProfile) As DRAVOLIOWindowPresentationState
            If owner Is Nothing Then Return Nothing

            Dim normalizedProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Normalize(profile)
            Dim result As New DRAVOLIOWindowPresentationState() With {
                .ProfileKind = normalizedProfile.Kind,
                .WindowState = owner.WindowState
            }

            If owner.WindowState = FormWindowState.Normal Then
                result.Bounds = SanitizeAgainstWorkArea(owner.Bounds,
                                                        ResolveWorkingArea(owner),
                                                        normalizedProfile)
            Else
                result.Bounds = SanitizeAgainstWorkArea(owner.RestoreBounds,
                                                        ResolveWorkingArea(owner),
                                                        normalizedProfile)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Turns a stored state into a plan. A maximized state with bounds skips the on-screen
        ''' test, and its rectangle is clamped into the screen Screen.FromRectangle picks for it.
        ''' Any other state, Minimized included, comes back as Normal, and only if its bounds
        ''' overlap some screen's working area.
        ''' </summary>
        Private Shared Function TryRestoreStoredState(ByVal owner As Form,
                                                      ByVal profile As DRAVOLIOWindowPresentationProfile,
                                                      ByVal storedState As DRAVOLIOWindowPresentationState) As DRAVOLIOWindowPresentationState
            If storedState Is Nothing Then
                Return Nothing
            End If

            Dim normalizedProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Normalize(profile)
            Dim storedBounds As Rectangle = storedState.Bounds

            If storedState.WindowState = FormWindowState.Maximized AndAlso storedState.HasBounds Then
                Return New DRAVOLIOWindowPresentationState() With {
                    .ProfileKind = normalizedProfile.Kind,
                    .WindowState = FormWindowState.Maximized,
                    .Bounds = SanitizeAgainstWorkArea(storedBounds,
                                                      ResolveWorkingAreaForBounds(owner, storedBounds),
                                                      normalizedProfile)
                }
            End If

            If Not storedState.HasBounds Then
                Return Nothing
            End If

            If Not IntersectsAnyWorkingArea(storedBounds) Then
                Return Nothing
            End If

            Dim workingArea As Rectangle = ResolveWorkingAreaForBounds(owner, storedBounds)
            Dim resolvedBounds As Rectangle = SanitizeAgainstWorkArea(storedBounds,
                                                                      workingArea,
                                                                      normalizedProfile)
            Return New DRAVOLIOWindowPresentationState() With {
                .ProfileKind = normalizedProfile.Kind,
                .WindowState = FormWindowState.Normal,
                .Bounds = resolvedBounds
            }
        End Function

        ''' <summary>
        ''' Sizes the window as a fraction of the guard-inset working area and centres it. Example:
        ''' a 1920x1040 work area at 0,0 gives a usable area of 1872x992 at 24,24. Standard's ratios
        ''' 0.68 and 0.72 give 1273x714, which is above the 860x560 minimums, so x = 24 + 599 \ 2 =
        ''' 323 and y = 24 + 278 \ 2 = 163.
        ''' </summary>
        Private Shared Function PlanProfileBounds(ByVal owner As Form,
                                                  ByVal profile As DRAVOLIOWindowPresentationProfile) As Rectangle
            Dim normalizedProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Normalize(profile)
            Dim workingArea As Rectangle = ResolveWorkingArea(owner)
            Dim usableArea As Rectangle = ApplyGuardInset(workingArea)
            Dim width As Integer = CInt(usableArea.Width * normalizedProfile.WidthRatio)
            Dim height As Integer = CInt(usableArea.Height * normalizedProfile.HeightRatio)
            width = System.Math.Max(normalizedProfile.MinimumWidth, width)
            height = System.Math.Max(normalizedProfile.MinimumHeight, height)
            ' The usable area caps the profile minimums, but the 320x240 floors applied after it
            ' win even over that cap. A very small screen can therefore get a window wider than
            ' its usable area until SanitizeAgainstWorkArea trims it.
            width = System.Math.Min(usableArea.Width, width)
            height = System.Math.Min(usableArea.Height, height)
            width = System.Math.Max(320, width)
            height = System.Math.Max(240, height)
            Dim x As Integer = usableArea.Left + (usableArea.Width - width) \ 2
            Dim y As Integer = usableArea.Top + (usableArea.Height - height) \ 2

            Return SanitizeAgainstWorkArea(New Rectangle(x, y, width, height),
                                           workingArea,
                                           normalizedProfile)
        End Function

        ''' <summary>
        ''' Clamps a rectangle to fit inside the work area shrunk by the guard inset, using the
        ''' primary screen when the given area is empty. Sizes are floored at 320x240 and then
        ''' capped by the usable area, so on a tiny screen the cap wins. The position is then pushed
        ''' inward past the left and top edges and back from the right and bottom edges.
        ''' </summary>
        Private Shared Function SanitizeAgainstWorkArea(ByVal bounds As Rectangle,
                                                        ByVal workArea As Rectangle,
                                                        ByVal profile As DRAVOLIOWindowPresentationProfile) As Rectangle
            Dim normalizedProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Normalize(profile)
            Dim usableArea As Rectangle = ApplyGuardInset(If(workArea.Width > 0 AndAlso workArea.Height > 0,
                                                             workArea,
                                                             Screen.PrimaryScreen.WorkingArea))
            Dim width As Integer = bounds.Width
            Dim height As Integer = bounds.Height

            ' A missing size becomes the profile minimum limited to the usable area, for example
            ' 860 wide for Standard on a 1872-wide area.
            If width <= 0 Then
                width = System.Math.Min(usableArea.Width, normalizedProfile.MinimumWidth)
            End If

            If height <= 0 Then
                height = System.Math.Min(usableArea.Height, normalizedProfile.MinimumHeight)
            End If

            width = System.Math.Max(320, width)
            height = System.Math.Max(240, height)
            width = System.Math.Min(usableArea.Width, width)
            height = System.Math.Min(usableArea.Height, height)

            Dim x As Integer = bounds.X
            Dim y As Integer = bounds.Y

            If x < usableArea.Left Then
                x = usableArea.Left
            End If

            If y < usableArea.Top Then
                y = usableArea.Top
            End If

            ' Example: bounds 1800,100,400,300 in a usable area of 24,24,1872,992 overrun the
            ' right edge (2200 > 1896), so x becomes 1496 while y stays 100.
            If x + width > usableArea.Right Then
                x = usableArea.Right - width
            End If

            If y + height > usableArea.Bottom Then
                y = usableArea.Bottom - height
            End If

            If x < usableArea.Left Then
                x = usableArea.Left
            End If

            If y < usableArea.Top Then
                y = usableArea.Top
            End If

            Return New Rectangle(x, y, width, height)
        End Function

        ''' <summary>
        ''' Uses the screen that shows most of the owner; a null owner or a failing lookup gives the
        ''' primary screen's working area.
        ''' </summary>
        Private Shared Function ResolveWorkingArea(ByVal owner As Form) As Rectangle
            Try
                If owner IsNot Nothing Then
                    Return Screen.FromControl(owner).WorkingArea
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "WindowPresentation.ResolveWorkingArea", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Return Screen.PrimaryScreen.WorkingArea
        End Function

        ''' <summary>
        ''' Picks the screen for a stored rectangle rather than for the form's current position, so
        ''' a window saved on a second monitor is clamped there. Empty bounds or a failed lookup
        ''' fall back to the owner's screen.
        ''' </summary>
        Private Shared Function ResolveWorkingAreaForBounds(ByVal owner As Form, ByVal bounds As Rectangle) As Rectangle
            Try
                If bounds.Width > 0 AndAlso bounds.Height > 0 Then
                    Return Screen.FromRectangle(bounds).WorkingArea
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "WindowPresentation.ResolveWorkingAreaForBounds", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Return ResolveWorkingArea(owner)
        End Function

        ''' <summary>
        ''' Shrinks the area by 24 pixels on every side. An area of 48 pixels or less in either
        ''' dimension is returned whole, because insetting it would leave no room.
        ''' </summary>
        Private Shared Function ApplyGuardInset(ByVal workArea As Rectangle) As Rectangle
            Dim inset As Integer = 24

            If workArea.Width <= inset * 2 OrElse workArea.Height <= inset * 2 Then
                Return workArea
            End If

            Return New Rectangle(workArea.Left + inset,
                                 workArea.Top + inset,
                                 workArea.Width - inset * 2,
                                 workArea.Height - inset * 2)
        End Function

        ''' <summary>
        ''' Any overlap with a working area counts, even a sliver. If enumerating the screens
        ''' throws, it answers True, so the stored placement is kept and clamped rather than
        ''' discarded.
        ''' </summary>
        Private Shared Function IntersectsAnyWorkingArea(ByVal bounds As Rectangle) As Boolean
            If bounds.Width <= 0 OrElse bounds.Height <= 0 Then
                Return False
            End If

            Try
                For Each currentScreen As Screen In Screen.AllScreens
                    If currentScreen IsNot Nothing AndAlso currentScreen.WorkingArea.IntersectsWith(bounds) Then
                        Return True
                    End If
                Next
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "WindowPresentation.IntersectsAnyWorkingArea", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                Return True
            End Try

            Return False
        End Function

    End Class

End Namespace
