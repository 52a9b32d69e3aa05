' Normalizes drawer settings and reports whether the drawer float setup is ready.
' DRAVOLIODrawerFloatPolicy holds shared, stateless helpers: they trim and cap titles and owner
' keys, fold unknown sides into Right, clamp widths, and map a side to a float placement.
' DRAVOLIODrawerReadinessManifest gathers a status and six boolean flags into one IsReady check.
' CreateCurrent fills the manifest from the policy's flag properties, which all return True, so
' its result reports ready.
Option Strict On
Option Explicit On

Imports System
Imports Privarex.UI.FloatRuntime

Namespace Controls

    ''' <summary>
    ''' An immutable snapshot of drawer readiness. It can only be built through CreateCurrent,
    ''' because the constructor is private.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODrawerReadinessManifest
        Private Sub New(status As DRAVOLIODrawerReadinessStatus,
                        hasFloatPolicy As Boolean,
                        hasFloatRuntimeRoute As Boolean,
                        hasSideWidthPolicy As Boolean,
                        hasDismissPolicy As Boolean,
                        parallelOverlayRouteAbsent As Boolean,
                        nativeFormWrapperAbsent As Boolean)
            _Status = status
            _HasFloatPolicy = hasFloatPolicy
            _HasFloatRuntimeRoute = hasFloatRuntimeRoute
            _HasSideWidthPolicy = hasSideWidthPolicy
            _HasDismissPolicy = hasDismissPolicy
            _ParallelOverlayRouteAbsent = parallelOverlayRouteAbsent
            _NativeFormWrapperAbsent = nativeFormWrapperAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIODrawerReadinessStatus
        Friend ReadOnly Property HasFloatPolicy As Boolean
        Friend ReadOnly Property HasFloatRuntimeRoute As Boolean
        Friend ReadOnly Property HasSideWidthPolicy As Boolean
        Friend ReadOnly Property HasDismissPolicy As Boolean
        Friend ReadOnly Property ParallelOverlayRouteAbsent As Boolean
        Friend ReadOnly Property NativeFormWrapperAbsent As Boolean

        ''' <summary>
        ''' Every condition must hold, so a single False flag or any status other than Ready makes
        ''' the whole check False.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIODrawerReadinessStatus.Ready AndAlso
                       HasFloatPolicy AndAlso
                       HasFloatRuntimeRoute AndAlso
                       HasSideWidthPolicy AndAlso
                       HasDismissPolicy AndAlso
                       ParallelOverlayRouteAbsent AndAlso
                       NativeFormWrapperAbsent
            End Get
        End Property

        ''' <summary>
        ''' HasFloatPolicy is passed as a literal True, while the other five flags are read from
        ''' DRAVOLIODrawerFloatPolicy. Changing any of those properties therefore changes IsReady.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIODrawerReadinessManifest
            Return New DRAVOLIODrawerReadinessManifest(
                DRAVOLIODrawerReadinessStatus.Ready,
                True,
                DRAVOLIODrawerFloatPolicy.HasFloatRuntimeRoute,
                DRAVOLIODrawerFloatPolicy.HasSideWidthPolicy,
                DRAVOLIODrawerFloatPolicy.HasDismissPolicy,
                DRAVOLIODrawerFloatPolicy.HasNoParallelOverlayRoute,
                DRAVOLIODrawerFloatPolicy.HasNoNativeFormWrapper)
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIODrawerFloatPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Null becomes empty, and trimming happens before the 96-character cap. A 120-character
        ''' title keeps its first 96 characters after trimming, and that cut may leave a trailing
        ''' space.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim result As String = If(value, String.Empty).Trim()
            If result.Length > 96 Then
                Return result.Substring(0, 96)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Only Left and Right pass through unchanged. Any other value, including an undefined enum
        ''' number, becomes Right.
        ''' </summary>
        Friend Shared Function NormalizeSide(value As DRAVOLIODrawerSide) As DRAVOLIODrawerSide
            Select Case value
                Case DRAVOLIODrawerSide.Left, DRAVOLIODrawerSide.Right
                    Return value
                Case Else
                    Return DRAVOLIODrawerSide.Right
            End Select
        End Function

        ''' <summary>
        ''' NaN and infinities are caught first and return the default 360, because Math.Min and
        ''' Math.Max would pass NaN through. Finite values are clamped to 260..520: 200 gives 260,
        ''' 600 gives 520, and 400 stays 400.
        ''' </summary>
        Friend Shared Function NormalizeWidth(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 360.0F
            Return Math.Max(260.0F, Math.Min(520.0F, value))
        End Function

        ''' <summary>
        ''' Unlike NormalizeTitle, an empty result is replaced, so callers always get a non-empty
        ''' key of at most 80 characters.
        ''' </summary>
        Friend Shared Function NormalizeOwnerKey(value As String) As String
            Dim result As String = If(value, String.Empty).Trim()
            ' A blank or null key falls back to DRAVOLIO.Drawer, which is already under the
            ' 80-character cap.
            If result.Length = 0 Then Return "DRAVOLIO.Drawer"
            If result.Length > 80 Then result = result.Substring(0, 80)
            Return result
        End Function

        ''' <summary>
        ''' Normalizing first means unrecognized sides follow the same Right default and map to
        ''' DockRight.
        ''' </summary>
        Friend Shared Function ResolveFloatPlacement(side As DRAVOLIODrawerSide) As DRAVOLIOFloatPlacement
            Dim normalized As DRAVOLIODrawerSide = NormalizeSide(side)
            Select Case normalized
                Case DRAVOLIODrawerSide.Left
                    Return DRAVOLIOFloatPlacement.DockLeft
                Case Else
                    Return DRAVOLIOFloatPlacement.DockRight
            End Select
        End Function

        ''' <summary>
        ''' This and the following constant flags feed
        ''' DRAVOLIODrawerReadinessManifest.CreateCurrent.
        ''' </summary>
        Friend Shared ReadOnly Property HasFloatRuntimeRoute As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasSideWidthPolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasDismissPolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoParallelOverlayRoute As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoNativeFormWrapper As Boolean
            Get
                Return True
            End Get
        End Property

    End Class

End Namespace
