Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Immutable responsive facts for one surface: its mode, DPI scale, available size in DIP and
    ''' pixels, and the chrome, content and gap scales that its layout plan multiplies DIP
    ''' metrics by. Built by DRAVOLIOResponsiveLayoutResolver.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOResponsiveLayoutProfile

        Friend Sub New(mode As DRAVOLIOResponsiveLayoutMode,
                       sizeProfile As DRAVOLIOSizeProfile,
                       intent As DRAVOLIOSize,
                       dpiScale As Single,
                       availableSizeDip As SKSize,
                       availableBoundsPx As SKRect,
                       chromeScale As Single,
                       contentScale As Single,
                       gapScale As Single,
                       widthPressure As Single,
                       heightPressure As Single)
            Me.Mode = mode
            Me.SizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
            Me.Intent = DRAVOLIOSize.Normalize(intent)
            Me.DpiScale = dpiScale
            Me.AvailableSizeDip = availableSizeDip
            Me.AvailableBoundsPx = availableBoundsPx
            Me.ChromeScale = chromeScale
            Me.ContentScale = contentScale
            Me.GapScale = gapScale
            Me.WidthPressure = widthPressure
            Me.HeightPressure = heightPressure
        End Sub

        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property SizeProfile As DRAVOLIOSizeProfile
        Friend ReadOnly Property Intent As DRAVOLIOSize
        Friend ReadOnly Property DpiScale As Single
        Friend ReadOnly Property AvailableSizeDip As SKSize
        Friend ReadOnly Property AvailableBoundsPx As SKRect
        Friend ReadOnly Property ChromeScale As Single
        Friend ReadOnly Property ContentScale As Single
        Friend ReadOnly Property GapScale As Single

        ''' <summary>
        ''' How far the width sits below the Full threshold, from 0 (Full or wider) to 1 (at or
        ''' below the Minimal threshold).
        ''' </summary>
        Friend ReadOnly Property WidthPressure As Single
        Friend ReadOnly Property HeightPressure As Single

        Friend ReadOnly Property IsCollapsed As Boolean
            Get
                Return Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
            End Get
        End Property

        ''' <summary>
        ''' Compact, Minimal or Collapsed (the enum runs from Full down to Collapsed).
        ''' </summary>
        Friend ReadOnly Property IsCompactOrSmaller As Boolean
            Get
                Return Mode >= DRAVOLIOResponsiveLayoutMode.Compact
            End Get
        End Property

        Friend ReadOnly Property IsMinimalOrSmaller As Boolean
            Get
                Return Mode >= DRAVOLIOResponsiveLayoutMode.Minimal
            End Get
        End Property

        Friend Function ScaleChromeDip(valueDip As Single) As Single
            Return DRAVOLIOLayoutSafeNumber.NonNegative(valueDip) * ChromeScale
        End Function

        Friend Function ScaleContentDip(valueDip As Single) As Single
            Return DRAVOLIOLayoutSafeNumber.NonNegative(valueDip) * ContentScale
        End Function

        Friend Function ScaleGapDip(valueDip As Single) As Single
            Return DRAVOLIOLayoutSafeNumber.NonNegative(valueDip) * GapScale
        End Function

        ''' <summary>
        ''' The chrome-scaled DIP value in device pixels, e.g. 8 DIP at chrome 0.9 and DPI 2 gives
        ''' 14.4 px.
        ''' </summary>
        Friend Function ChromeDipToPx(valueDip As Single) As Single
            Return ScaleChromeDip(valueDip) * DpiScale
        End Function

        Friend Function ContentDipToPx(valueDip As Single) As Single
            Return ScaleContentDip(valueDip) * DpiScale
        End Function

        Friend Function GapDipToPx(valueDip As Single) As Single
            Return ScaleGapDip(valueDip) * DpiScale
        End Function

    End Class

End Namespace
