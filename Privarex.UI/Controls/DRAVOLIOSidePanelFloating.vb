' Computes the side panel's surface geometry and reports its readiness.
' DRAVOLIOSidePanelSurfacePolicy is a set of stateless helpers. They clean up the title and fall
' back to a default render title. They reject rectangles that are non-finite or empty and reorder
' ones with swapped edges. They shrink panel bounds by a fixed inset to get the content area. They
' place a DPI-scaled, pixel-snapped close button in the header. DRAVOLIOSidePanelReadinessManifest
' combines a status and six flags into IsReady, and CreateCurrent builds it from the policy's flag
' properties.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Layout

Namespace Controls

    ''' <summary>
    ''' An immutable readiness snapshot whose only construction path is CreateCurrent.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSidePanelReadinessManifest
        Private Sub New(status As DRAVOLIOSidePanelReadinessStatus,
                        hasSurfacePolicy As Boolean,
                        hasHeaderFooterSlotPolicy As Boolean,
                        hasContentSlotPolicy As Boolean,
                        hasCloseAffordancePolicy As Boolean,
                        nativePanelWrapperAbsent As Boolean,
                        floatLifecycleOwnerAbsent As Boolean)
            _Status = status
            _HasSurfacePolicy = hasSurfacePolicy
            _HasHeaderFooterSlotPolicy = hasHeaderFooterSlotPolicy
            _HasContentSlotPolicy = hasContentSlotPolicy
            _HasCloseAffordancePolicy = hasCloseAffordancePolicy
            _NativePanelWrapperAbsent = nativePanelWrapperAbsent
            _FloatLifecycleOwnerAbsent = floatLifecycleOwnerAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOSidePanelReadinessStatus
        Friend ReadOnly Property HasSurfacePolicy As Boolean
        Friend ReadOnly Property HasHeaderFooterSlotPolicy As Boolean
        Friend ReadOnly Property HasContentSlotPolicy As Boolean
        Friend ReadOnly Property HasCloseAffordancePolicy As Boolean
        Friend ReadOnly Property NativePanelWrapperAbsent As Boolean
        Friend ReadOnly Property FloatLifecycleOwnerAbsent As Boolean

        ''' <summary>
        ''' All six flags must be True and the status must be Ready, or the result is False.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOSidePanelReadinessStatus.Ready AndAlso
                       HasSurfacePolicy AndAlso
                       HasHeaderFooterSlotPolicy AndAlso
                       HasContentSlotPolicy AndAlso
                       HasCloseAffordancePolicy AndAlso
                       NativePanelWrapperAbsent AndAlso
                       FloatLifecycleOwnerAbsent
            End Get
        End Property

        ''' <summary>
        ''' HasSurfacePolicy is a literal True. The other flags come from
        ''' DRAVOLIOSidePanelSurfacePolicy, which currently returns True for each of them.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOSidePanelReadinessManifest
            Return New DRAVOLIOSidePanelReadinessManifest(
                DRAVOLIOSidePanelReadinessStatus.Ready,
                True,
                DRAVOLIOSidePanelSurfacePolicy.HasHeaderFooterSlotPolicy,
                DRAVOLIOSidePanelSurfacePolicy.HasContentSlotPolicy,
                DRAVOLIOSidePanelSurfacePolicy.HasCloseAffordancePolicy,
                DRAVOLIOSidePanelSurfacePolicy.HasNoNativePanelWrapper,
                DRAVOLIOSidePanelSurfacePolicy.HasNoFloatLifecycleOwner)
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOSidePanelSurfacePolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Null becomes empty, and the text is trimmed before being capped at 96 characters. An
        ''' empty result is kept here and is only replaced in ResolveRenderTitle.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim result As String = If(value, String.Empty).Trim()
            If result.Length > 96 Then
                Return result.Substring(0, 96)
            End If
            Return result
        End Function

        ''' <summary>
        ''' A null, empty or whitespace-only title renders as "Details", so the header never shows a
        ''' blank caption.
        ''' </summary>
        Friend Shared Function ResolveRenderTitle(value As String) As String
            Dim title As String = NormalizeTitle(value)
            If title.Length = 0 Then Return "Details"
            Return title
        End Function

        ''' <summary>
        ''' Any NaN or infinite edge yields SKRect.Empty. Otherwise the edges are reordered, so (10,
        ''' 50, 0, 20) becomes left 0, top 20, right 10, bottom 50. A zero width or zero height also
        ''' yields Empty.
        ''' </summary>
        Friend Shared Function NormalizeRelativeBounds(value As SKRect) As SKRect
            If Single.IsNaN(value.Left) OrElse
               Single.IsNaN(value.Top) OrElse
               Single.IsNaN(value.Right) OrElse
               Single.IsNaN(value.Bottom) OrElse
               Single.IsInfinity(value.Left) OrElse
               Single.IsInfinity(value.Top) OrElse
               Single.IsInfinity(value.Right) OrElse
               Single.IsInfinity(value.Bottom) Then
                Return SKRect.Empty
            End If

            Dim left As Single = Math.Min(value.Left, value.Right)
            Dim top As Single = Math.Min(value.Top, value.Bottom)
            Dim right As Single = Math.Max(value.Left, value.Right)
            Dim bottom As Single = Math.Max(value.Top, value.Bottom)
            If right <= left OrElse bottom <= top Then Return SKRect.Empty
            Return New SKRect(left, top, right, bottom)
        End Function

        ''' <summary>
        ''' These are fixed layout values, and ResolveContentBounds applies them without any DPI
        ''' scaling.
        ''' </summary>
        Friend Shared Function ResolveContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(18.0F, 72.0F, 18.0F, 18.0F)
        End Function

        ''' <summary>
        ''' The size is checked both before and after the inset is applied. A panel too small to
        ''' keep more than 1 unit of width or height inside the inset returns Empty rather than an
        ''' inverted rectangle.
        ''' </summary>
        Friend Shared Function ResolveContentBounds(bounds As SKRect) As SKRect
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return SKRect.Empty
            Dim inset As DRAVOLIOLayoutInset = ResolveContentInset()
            Dim result As New SKRect(
                bounds.Left + inset.Left,
                bounds.Top + inset.Top,
                bounds.Right - inset.Right,
                bounds.Bottom - inset.Bottom)
            If result.Width <= 1.0F OrElse result.Height <= 1.0F Then Return SKRect.Empty
            Return result
        End Function

        ''' <summary>
        ''' The button is a square of 32 × scale, with its right edge 12 × scale in from the
        ''' header's right edge, and it is centred vertically. For example, with a scale of 1.5 and
        ''' a header of (0, 0, 400, 60), the size is 48, right is 382 and top is 6. That gives (334,
        ''' 6, 382, 54) before PixelSnap.SnapRect aligns it. A header of 1 unit or less in either
        ''' dimension yields Empty.
        ''' </summary>
        Friend Shared Function ResolveCloseButtonBoundsPx(header As SKRect, dpi As Single) As SKRect
            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            If header.Width <= 1.0F OrElse header.Height <= 1.0F Then Return SKRect.Empty
            Dim size As Single = 32.0F * scale
            Dim right As Single = header.Right - 12.0F * scale
            Dim top As Single = header.MidY - size / 2.0F
            Return PixelSnap.SnapRect(New SKRect(right - size, top, right, top + size), scale)
        End Function

        ''' <summary>
        ''' This and the following constant flags are read by
        ''' DRAVOLIOSidePanelReadinessManifest.CreateCurrent.
        ''' </summary>
        Friend Shared ReadOnly Property HasHeaderFooterSlotPolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasContentSlotPolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasCloseAffordancePolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoNativePanelWrapper As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoFloatLifecycleOwner As Boolean
            Get
                Return True
            End Get
        End Property

    End Class

End Namespace
