' Holds one immutable description of a panel shell header: size and density, trimmed title and
' subtitle, icon choice, close-button state and which chrome pieces to draw. The constructor
' normalizes size and density and forces the icon and close-button flags off when the size is
' None. Copy and the With helpers build new instances through that same constructor, so these
' rules hold on every instance. Layout is not stored but recomputed from the flags and text on
' each read, while the painter reads the draw flags and close state directly.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Icons

Namespace Rendering

    ''' <summary>
    ''' Optional semantic header model for Panel Shell.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellHeaderSpec

        ''' <summary>
        ''' Shared header with size None, returned as the same instance on every read; its IsEnabled
        ''' is False and its Layout is None.
        ''' </summary>
        Friend Shared ReadOnly Property None As DRAVOLIOPanelShellHeaderSpec
            Get
                Return _none
            End Get
        End Property

        Friend ReadOnly Property Size As DRAVOLIOPanelShellHeaderSize
            Get
                Return _Size
            End Get
        End Property

        Friend ReadOnly Property Density As DRAVOLIOPanelShellDensity
            Get
                Return _Density
            End Get
        End Property

        Friend ReadOnly Property Title As String
            Get
                Return _Title
            End Get
        End Property

        Friend ReadOnly Property Subtitle As String
            Get
                Return _Subtitle
            End Get
        End Property

        Friend ReadOnly Property ShowIcon As Boolean
            Get
                Return _ShowIcon
            End Get
        End Property

        Friend ReadOnly Property IconKind As DRAVOLIOIconKind
            Get
                Return _IconKind
            End Get
        End Property

        Friend ReadOnly Property IconStyle As DRAVOLIOIconStyle
            Get
                Return _IconStyle
            End Get
        End Property

        ''' <summary>
        ''' Nothing leaves the painter using the plan's icon color.
        ''' </summary>
        Friend ReadOnly Property IconColorOverride As SkiaSharp.SKColor?
            Get
                Return _IconColorOverride
            End Get
        End Property

        Friend ReadOnly Property ShowCloseButton As Boolean
            Get
                Return _ShowCloseButton
            End Get
        End Property

        ''' <summary>
        ''' Hover and press are stored as given even when no close button is shown; they only take
        ''' effect once the painter's ShowCloseButton check passes.
        ''' </summary>
        Friend ReadOnly Property CloseHover As Boolean
            Get
                Return _CloseHover
            End Get
        End Property

        Friend ReadOnly Property ClosePressed As Boolean
            Get
                Return _ClosePressed
            End Get
        End Property

        Friend ReadOnly Property DrawSeparator As Boolean
            Get
                Return _DrawSeparator
            End Get
        End Property

        Friend ReadOnly Property DrawGloss As Boolean
            Get
                Return _DrawGloss
            End Get
        End Property

        Friend ReadOnly Property DrawCrown As Boolean
            Get
                Return _DrawCrown
            End Get
        End Property

        Friend ReadOnly Property DrawSeam As Boolean
            Get
                Return _DrawSeam
            End Get
        End Property

        Friend ReadOnly Property DrawInnerRim As Boolean
            Get
                Return _DrawInnerRim
            End Get
        End Property

        ''' <summary>
        ''' Computed on every read rather than cached, so it always matches the current flags and
        ''' text.
        ''' </summary>
        Friend ReadOnly Property Layout As DRAVOLIOPanelShellHeaderLayout
            Get
                Return ResolveLayout()
            End Get
        End Property

        ''' <summary>
        ''' Title is trimmed in the constructor, so whitespace-only input reads as no title here.
        ''' </summary>
        Friend ReadOnly Property HasTitle As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Title)
            End Get
        End Property

        Friend ReadOnly Property HasSubtitle As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Subtitle)
            End Get
        End Property

        ''' <summary>
        ''' Every normalized size except None enables the header; unknown sizes have already been
        ''' mapped to Normal.
        ''' </summary>
        Friend ReadOnly Property IsEnabled As Boolean
            Get
                Return Size <> DRAVOLIOPanelShellHeaderSize.None
            End Get
        End Property

        ''' <summary>
        ''' Backing fields are assigned only in the constructor, which makes instances immutable;
        ''' any change goes through Copy.
        ''' </summary>
        Private ReadOnly _Size As DRAVOLIOPanelShellHeaderSize
        Private ReadOnly _Density As DRAVOLIOPanelShellDensity
        Private ReadOnly _Title As String
        Private ReadOnly _Subtitle As String
        Private ReadOnly _ShowIcon As Boolean
        Private ReadOnly _IconKind As DRAVOLIOIconKind
        Private ReadOnly _IconStyle As DRAVOLIOIconStyle
        Private ReadOnly _IconColorOverride As SkiaSharp.SKColor?
        Private ReadOnly _ShowCloseButton As Boolean
        Private ReadOnly _CloseHover As Boolean
        Private ReadOnly _ClosePressed As Boolean
        Private ReadOnly _DrawSeparator As Boolean
        Private ReadOnly _DrawGloss As Boolean
        Private ReadOnly _DrawCrown As Boolean
        Private ReadOnly _DrawSeam As Boolean
        Private ReadOnly _DrawInnerRim As Boolean
        ''' <summary>
        ''' Built through the constructor, so the size-None rules also apply to this shared
        ''' instance.
        ''' </summary>
        Private Shared ReadOnly _none As DRAVOLIOPanelShellHeaderSpec =
            New DRAVOLIOPanelShellHeaderSpec(
                DRAVOLIOPanelShellHeaderSize.None,
                DRAVOLIOPanelShellDensity.Normal,
                String.Empty,
                String.Empty)

        ''' <summary>
        ''' The defaults describe a Normal-size header with no icon, no close button and all five
        ''' chrome flags on.
        ''' </summary>
        Friend Sub New(Optional size As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Normal,
                       Optional density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal,
                       Optional title As String = "",
                       Optional subtitle As String = "",
                       Optional showIcon As Boolean = False,
                       Optional iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.Info,
                       Optional iconStyle As DRAVOLIOIconStyle = DRAVOLIOIconStyle.Outline,
                       Optional iconColorOverride As SkiaSharp.SKColor? = Nothing,
                       Optional showCloseButton As Boolean = False,
                       Optional closeHover As Boolean = False,
                       Optional closePressed As Boolean = False,
                       Optional drawSeparator As Boolean = True,
                       Optional drawGloss As Boolean = True,
                       Optional drawCrown As Boolean = True,
                       Optional drawSeam As Boolean = True,
                       Optional drawInnerRim As Boolean = True)

            Dim normalizedSize As DRAVOLIOPanelShellHeaderSize =
                DRAVOLIOPanelShellValueNormalizer.NormalizeHeaderSize(size)
            Dim normalizedDensity As DRAVOLIOPanelShellDensity =
                DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(density)

            _Size = normalizedSize
            _Density = normalizedDensity
            ' Null text becomes empty and surrounding whitespace is removed, so "  Tools  " is
            ' stored as "Tools".
            _Title = If(title, String.Empty).Trim()
            _Subtitle = If(subtitle, String.Empty).Trim()
            ' The icon and close button are tied to size: requesting them with size None stores
            ' False for both.
            _ShowIcon = showIcon AndAlso normalizedSize <> DRAVOLIOPanelShellHeaderSize.None
            _IconKind = iconKind
            _IconStyle = iconStyle
            _IconColorOverride = iconColorOverride
            _ShowCloseButton = showCloseButton AndAlso normalizedSize <> DRAVOLIOPanelShellHeaderSize.None
            _CloseHover = closeHover
            _ClosePressed = closePressed
            _DrawSeparator = drawSeparator
            _DrawGloss = drawGloss
            _DrawCrown = drawCrown
            _DrawSeam = drawSeam
            _DrawInnerRim = drawInnerRim

        End Sub

        ''' <summary>
        ''' Factory for the common header fields. Icon style, color override, close state and the
        ''' draw flags keep the constructor defaults: Outline, no override, neither hovered nor
        ''' pressed, and all chrome drawn.
        ''' </summary>
        Friend Shared Function Create(title As String,
                                      Optional subtitle As String = "",
                                      Optional iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.Info,
                                      Optional showIcon As Boolean = False,
                                      Optional showCloseButton As Boolean = False,
                                      Optional size As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Normal,
                                      Optional density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal) As DRAVOLIOPanelShellHeaderSpec

            Return New DRAVOLIOPanelShellHeaderSpec(
                size:=size,
                density:=density,
                title:=title,
                subtitle:=subtitle,
                showIcon:=showIcon,
                iconKind:=iconKind,
                showCloseButton:=showCloseButton)

        End Function

        ''' <summary>
        ''' Density is normalized here and again by the constructor through Copy; unknown values end
        ''' up as Normal.
        ''' </summary>
        Friend Function WithDensity(value As DRAVOLIOPanelShellDensity) As DRAVOLIOPanelShellHeaderSpec
            Return Copy(density:=DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(value))
        End Function

        Friend Function WithSize(value As DRAVOLIOPanelShellHeaderSize) As DRAVOLIOPanelShellHeaderSpec
            Return Copy(size:=DRAVOLIOPanelShellValueNormalizer.NormalizeHeaderSize(value))
        End Function

        ''' <summary>
        ''' Pushes pointer state into a new spec. Both flags are replaced even when False, so
        ''' passing False, False clears hover and press.
        ''' </summary>
        Friend Function WithCloseState(isHover As Boolean,
                                       isPressed As Boolean) As DRAVOLIOPanelShellHeaderSpec
            Return Copy(
                closeHover:=isHover,
                closePressed:=isPressed)
        End Function

        ''' <summary>
        ''' Each argument left as Nothing keeps the current value. The color override needs the
        ''' separate iconColorOverrideSet flag because Nothing is also a real value meaning no
        ''' override: pass Nothing with iconColorOverrideSet True to clear it. Me.ShowIcon and
        ''' Me.ShowCloseButton are already gated by size, so copying a size-None spec to size Normal
        ''' keeps both False unless they are passed explicitly.
        ''' </summary>
        Friend Function Copy(Optional size As DRAVOLIOPanelShellHeaderSize? = Nothing,
                             Optional density As DRAVOLIOPanelShellDensity? = Nothing,
                             Optional title As String = Nothing,
                             Optional subtitle As String = Nothing,
                             Optional showIcon As Boolean? = Nothing,
                             Optional iconKind As DRAVOLIOIconKind? = Nothing,
                             Optional iconStyle As DRAVOLIOIconStyle? = Nothing,
                             Optional iconColorOverride As SkiaSharp.SKColor? = Nothing,
                             Optional iconColorOverrideSet As Boolean = False,
                             Optional showCloseButton As Boolean? = Nothing,
                             Optional closeHover As Boolean? = Nothing,
                             Optional closePressed As Boolean? = Nothing,
                             Optional drawSeparator As Boolean? = Nothing,
                             Optional drawGloss As Boolean? = Nothing,
                             Optional drawCrown As Boolean? = Nothing,
                             Optional drawSeam As Boolean? = Nothing,
                             Optional drawInnerRim As Boolean? = Nothing) As DRAVOLIOPanelShellHeaderSpec

            Return New DRAVOLIOPanelShellHeaderSpec(
                size:=If(size, Me.Size),
                density:=If(density, Me.Density),
                title:=If(title, Me.Title),
                subtitle:=If(subtitle, Me.Subtitle),
                showIcon:=If(showIcon, Me.ShowIcon),
                iconKind:=If(iconKind, Me.IconKind),
                iconStyle:=If(iconStyle, Me.IconStyle),
                iconColorOverride:=If(iconColorOverrideSet, iconColorOverride, Me.IconColorOverride),
                showCloseButton:=If(showCloseButton, Me.ShowCloseButton),
                closeHover:=If(closeHover, Me.CloseHover),
                closePressed:=If(closePressed, Me.ClosePressed),
                drawSeparator:=If(drawSeparator, Me.DrawSeparator),
                drawGloss:=If(drawGloss, Me.DrawGloss),
                drawCrown:=If(drawCrown, Me.DrawCrown),
                drawSeam:=If(drawSeam, Me.DrawSeam),
                drawInnerRim:=If(drawInnerRim, Me.DrawInnerRim))

        End Function

        ''' <summary>
        ''' Checks run in order: a disabled header gives None, then icon with subtitle, icon alone
        ''' and subtitle alone, and everything else falls to TitleOnly. For example, ShowIcon with a
        ''' blank subtitle gives IconTitle, and a subtitle without an icon gives TitleSubtitle.
        ''' </summary>
        Private Function ResolveLayout() As DRAVOLIOPanelShellHeaderLayout
            If Not IsEnabled Then Return DRAVOLIOPanelShellHeaderLayout.None
            If ShowIcon AndAlso HasSubtitle Then Return DRAVOLIOPanelShellHeaderLayout.IconTitleSubtitle
            If ShowIcon Then Return DRAVOLIOPanelShellHeaderLayout.IconTitle
            If HasSubtitle Then Return DRAVOLIOPanelShellHeaderLayout.TitleSubtitle
            Return If(HasTitle, DRAVOLIOPanelShellHeaderLayout.TitleOnly, DRAVOLIOPanelShellHeaderLayout.TitleOnly)
        End Function

    End Class

End Namespace
