' Describes dialog panels as option objects and turns them into panel specs for
' DRAVOLIOPanelShellRenderer. DRAVOLIOPanelShellDialogOptions holds mutable settings and four
' preset factories, and Clone and SafeClone produce normalized copies.
' DRAVOLIOPanelShellDialogHost always works on such a copy. CreateSpec maps the options onto a
' header spec and a panel spec, and Measure and Draw pass that spec to the renderer with a
' sanitized dpi. IsDragTarget uses an earlier draw or measure result to decide whether a point may
' start a window drag.
Option Explicit On
Option Strict On
Option Infer Off

Imports SkiaSharp

#Region "Window Shell Specs"

Namespace Rendering

''' <summary>
''' These declaration defaults apply only to a bare New instance and differ from the presets; for
''' example, ShowIcon is False here but True in every preset. Assignments are not validated, so
''' out-of-range values remain until Clone normalizes them.
''' </summary>
Friend NotInheritable Class DRAVOLIOPanelShellDialogOptions
    Friend Property Title As String = String.Empty
    Friend Property Subtitle As String = String.Empty
    Friend Property IconKind As Icons.DRAVOLIOIconKind = Icons.DRAVOLIOIconKind.Info
    Friend Property ShowIcon As Boolean = False
    Friend Property ShowCloseButton As Boolean = True

    Friend Property HeaderSize As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Compact
    Friend Property Density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal

    Friend Property BorderStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.Level5
    Friend Property SurfaceStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.Level5
    Friend Property SurfaceVisualStyleKey As String = "platform.dialog-frame"
    Friend Property SurfaceMaterialKey As String = "auto"

    Friend Property PaddingLeftDip As Single = 14.0F
    Friend Property PaddingTopDip As Single = 14.0F
    Friend Property PaddingRightDip As Single = 14.0F
    Friend Property PaddingBottomDip As Single = 14.0F

    ''' <summary>
    ''' No preset sets these five flags or HeaderIconStyle, so every preset keeps True for each flag
    ''' and Outline for the icon style.
    ''' </summary>
    Friend Property DrawSeparator As Boolean = True
    Friend Property DrawGloss As Boolean = True
    Friend Property DrawCrown As Boolean = True
    Friend Property DrawSeam As Boolean = True
    Friend Property DrawInnerRim As Boolean = True

    Friend Property HeaderIconStyle As Icons.DRAVOLIOIconStyle = Icons.DRAVOLIOIconStyle.Outline
    Friend Property AllowHeaderDrag As Boolean = True

    ''' <summary>
    ''' Only this preset uses a 22 dip top inset; the other three sides stay at 14.
    ''' </summary>
    Friend Shared Function SelectionDialog(Optional ByVal title As String = "Selection") As DRAVOLIOPanelShellDialogOptions
        Return New DRAVOLIOPanelShellDialogOptions() With {
            .Title = NormalizeText(title),
            .Subtitle = String.Empty,
            .IconKind = Icons.DRAVOLIOIconKind.Info,
            .ShowIcon = True,
            .ShowCloseButton = True,
            .HeaderSize = DRAVOLIOPanelShellHeaderSize.Compact,
            .Density = DRAVOLIOPanelShellDensity.Normal,
            .BorderStrength = DRAVOLIOPanelShellStrength.Level5,
            .SurfaceStrength = DRAVOLIOPanelShellStrength.Level5,
            .SurfaceVisualStyleKey = "platform.dialog-frame",
            .SurfaceMaterialKey = "auto",
            .PaddingLeftDip = 14.0F,
            .PaddingTopDip = 22.0F,
            .PaddingRightDip = 14.0F,
            .PaddingBottomDip = 14.0F,
            .AllowHeaderDrag = True
        }
    End Function

    ''' <summary>
    ''' Matches SelectionDialog except for the folder icon and 10 dip padding on all sides.
    ''' </summary>
    Friend Shared Function FilePicker(Optional ByVal title As String = "File Picker") As DRAVOLIOPanelShellDialogOptions
        Return New DRAVOLIOPanelShellDialogOptions() With {
            .Title = NormalizeText(title),
            .Subtitle = String.Empty,
            .IconKind = Icons.DRAVOLIOIconKind.Folder,
            .ShowIcon = True,
            .ShowCloseButton = True,
            .HeaderSize = DRAVOLIOPanelShellHeaderSize.Compact,
            .Density = DRAVOLIOPanelShellDensity.Normal,
            .BorderStrength = DRAVOLIOPanelShellStrength.Level5,
            .SurfaceStrength = DRAVOLIOPanelShellStrength.Level5,
            .SurfaceVisualStyleKey = "platform.dialog-frame",
            .SurfaceMaterialKey = "auto",
            .PaddingLeftDip = 10.0F,
            .PaddingTopDip = 10.0F,
            .PaddingRightDip = 10.0F,
            .PaddingBottomDip = 10.0F,
            .AllowHeaderDrag = True
        }
    End Function

    ''' <summary>
    ''' Identical to FilePicker except for 8 dip padding on every side.
    ''' </summary>
    Friend Shared Function FileExplorer(Optional ByVal title As String = "File Explorer") As DRAVOLIOPanelShellDialogOptions
        Return New DRAVOLIOPanelShellDialogOptions() With {
            .Title = NormalizeText(title),
            .Subtitle = String.Empty,
            .IconKind = Icons.DRAVOLIOIconKind.Folder,
            .ShowIcon = True,
            .ShowCloseButton = True,
            .HeaderSize = DRAVOLIOPanelShellHeaderSize.Compact,
            .Density = DRAVOLIOPanelShellDensity.Normal,
            .BorderStrength = DRAVOLIOPanelShellStrength.Level5,
            .SurfaceStrength = DRAVOLIOPanelShellStrength.Level5,
            .SurfaceVisualStyleKey = "platform.dialog-frame",
            .SurfaceMaterialKey = "auto",
            .PaddingLeftDip = 8.0F,
            .PaddingTopDip = 8.0F,
            .PaddingRightDip = 8.0F,
            .PaddingBottomDip = 8.0F,
            .AllowHeaderDrag = True
        }
    End Function

    ''' <summary>
    ''' The only preset with Level3 border and surface strengths. Its default title is empty, and it
    ''' pads 22 dip on each side, 12 at the top and 14 at the bottom.
    ''' </summary>
    Friend Shared Function MessageBox(Optional ByVal title As String = "") As DRAVOLIOPanelShellDialogOptions
        Return New DRAVOLIOPanelShellDialogOptions() With {
            .Title = NormalizeText(title),
            .Subtitle = String.Empty,
            .IconKind = Icons.DRAVOLIOIconKind.Info,
            .ShowIcon = True,
            .ShowCloseButton = True,
            .HeaderSize = DRAVOLIOPanelShellHeaderSize.Compact,
            .Density = DRAVOLIOPanelShellDensity.Normal,
            .BorderStrength = DRAVOLIOPanelShellStrength.Level3,
            .SurfaceStrength = DRAVOLIOPanelShellStrength.Level3,
            .SurfaceVisualStyleKey = "platform.dialog-frame",
            .SurfaceMaterialKey = "auto",
            .PaddingLeftDip = 22.0F,
            .PaddingTopDip = 12.0F,
            .PaddingRightDip = 22.0F,
            .PaddingBottomDip = 14.0F,
            .AllowHeaderDrag = True
        }
    End Function

    ''' <summary>
    ''' Returns a modified copy and leaves this instance's title unchanged; the copy also goes
    ''' through Clone's normalization.
    ''' </summary>
    Friend Function WithTitle(ByVal value As String) As DRAVOLIOPanelShellDialogOptions
        Dim copy As DRAVOLIOPanelShellDialogOptions = Clone()
        copy.Title = NormalizeText(value)
        Return copy
    End Function

    ''' <summary>
    ''' Builds a new instance with every property carried over. Title and subtitle are trimmed, with
    ''' null becoming empty. Header size, density, strengths and both keys pass through
    ''' DRAVOLIOPanelShellValueNormalizer, with "platform.dialog-frame" and "auto" as the key
    ''' fallbacks. Each padding is normalized with 0 as its fallback. The flags, IconKind and
    ''' HeaderIconStyle are copied unchanged.
    ''' </summary>
    Friend Function Clone() As DRAVOLIOPanelShellDialogOptions
        Return New DRAVOLIOPanelShellDialogOptions() With {
            .Title = NormalizeText(Title),
            .Subtitle = NormalizeText(Subtitle),
            .IconKind = IconKind,
            .ShowIcon = ShowIcon,
            .ShowCloseButton = ShowCloseButton,
            .HeaderSize = DRAVOLIOPanelShellValueNormalizer.NormalizeHeaderSize(HeaderSize),
            .Density = DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(Density),
            .BorderStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(BorderStrength),
            .SurfaceStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(SurfaceStrength),
            .SurfaceVisualStyleKey = DRAVOLIOPanelShellValueNormalizer.NormalizeKey(SurfaceVisualStyleKey, "platform.dialog-frame"),
            .SurfaceMaterialKey = DRAVOLIOPanelShellValueNormalizer.NormalizeKey(SurfaceMaterialKey, "auto"),
            .PaddingLeftDip = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(PaddingLeftDip, 0.0F),
            .PaddingTopDip = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(PaddingTopDip, 0.0F),
            .PaddingRightDip = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(PaddingRightDip, 0.0F),
            .PaddingBottomDip = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(PaddingBottomDip, 0.0F),
            .DrawSeparator = DrawSeparator,
            .DrawGloss = DrawGloss,
            .DrawCrown = DrawCrown,
            .DrawSeam = DrawSeam,
            .DrawInnerRim = DrawInnerRim,
            .HeaderIconStyle = HeaderIconStyle,
            .AllowHeaderDrag = AllowHeaderDrag
        }
    End Function

    ''' <summary>
    ''' Example: Nothing becomes "" and "  Files " becomes "Files".
    ''' </summary>
    Private Shared Function NormalizeText(ByVal value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' A null source yields a fresh SelectionDialog preset titled "Selection", so the host always
    ''' has an options object to read.
    ''' </summary>
    Friend Shared Function SafeClone(ByVal source As DRAVOLIOPanelShellDialogOptions) As DRAVOLIOPanelShellDialogOptions
        If source Is Nothing Then
            Return SelectionDialog()
        End If

        Return source.Clone()
    End Function

End Class

''' <summary>
''' Static helpers that turn dialog options into a panel spec and pass it to DRAVOLIOPanelShellRenderer.
''' </summary>
Friend NotInheritable Class DRAVOLIOPanelShellDialogHost

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reads only the clone, so the caller's options object is never changed and can be edited
    ''' between frames. The Copy call fills the icon style, the close button's hover and pressed
    ''' states, and the five draw flags (separator, gloss, crown, seam, inner rim, in that order)
    ''' from the options. Its other slots get Nothing or False.
    ''' </summary>
    Friend Shared Function CreateSpec(ByVal boundsPx As SKRect,
                                      ByVal options As DRAVOLIOPanelShellDialogOptions,
                                      Optional ByVal closeHover As Boolean = False,
                                      Optional ByVal closePressed As Boolean = False) As DRAVOLIOPanelShellSpec
        Dim safeOptions As DRAVOLIOPanelShellDialogOptions = DRAVOLIOPanelShellDialogOptions.SafeClone(options)

        Dim header As DRAVOLIOPanelShellHeaderSpec = DRAVOLIOPanelShellHeaderSpec.Create(
            If(safeOptions.Title, String.Empty), If(safeOptions.Subtitle, String.Empty), safeOptions.IconKind, safeOptions.ShowIcon,
            safeOptions.ShowCloseButton, safeOptions.HeaderSize, safeOptions.Density
        ).Copy(
            Nothing,
            Nothing,
            Nothing,
            Nothing,
            Nothing,
            Nothing,
            safeOptions.HeaderIconStyle,
            Nothing,
            False,
            Nothing,
            closeHover,
            closePressed,
            safeOptions.DrawSeparator,
            safeOptions.DrawGloss,
            safeOptions.DrawCrown,
            safeOptions.DrawSeam,
            safeOptions.DrawInnerRim
        )

        ' WithStrengths takes the border strength first and the surface strength second.
        Return DRAVOLIOPanelShellSpec.Create(boundsPx) _
            .WithDensity(safeOptions.Density) _
            .WithHeader(header) _
            .WithPadding(safeOptions.PaddingLeftDip, safeOptions.PaddingTopDip,
                         safeOptions.PaddingRightDip, safeOptions.PaddingBottomDip) _
            .WithStrengths(safeOptions.BorderStrength, safeOptions.SurfaceStrength) _
            .WithSurfaceVisualStyleKey(safeOptions.SurfaceVisualStyleKey) _
            .WithSurfaceMaterialKey(safeOptions.SurfaceMaterialKey) _
            .Build()
    End Function

    ''' <summary>
    ''' Needs no canvas or theme, so layout can be computed before the first draw. It builds the
    ''' same spec Draw does, so both agree for equal arguments.
    ''' </summary>
    Friend Shared Function Measure(ByVal dpi As Single,
                                   ByVal boundsPx As SKRect,
                                   ByVal options As DRAVOLIOPanelShellDialogOptions,
                                   Optional ByVal closeHover As Boolean = False,
                                   Optional ByVal closePressed As Boolean = False) As DRAVOLIOPanelShellResult
        Dim spec As DRAVOLIOPanelShellSpec = CreateSpec(boundsPx, options, closeHover, closePressed)
        Return DRAVOLIOPanelShellRenderer.Measure(NormalizeDpi(dpi), spec)
    End Function

    ''' <summary>
    ''' Unlike the ready-form renderer, this neither clears the canvas nor checks ctx.Theme, so the
    ''' caller decides what lies underneath.
    ''' </summary>
    Friend Shared Function Draw(ByVal canvas As SKCanvas,
                                ByVal ctx As Theming.DRAVOLIOThemeContext,
                                ByVal dpi As Single,
                                ByVal boundsPx As SKRect,
                                ByVal options As DRAVOLIOPanelShellDialogOptions,
                                Optional ByVal closeHover As Boolean = False,
                                Optional ByVal closePressed As Boolean = False) As DRAVOLIOPanelShellResult
        ' A null canvas or theme context draws nothing and returns DRAVOLIOPanelShellResult.Empty.
        If canvas Is Nothing Then
            Return DRAVOLIOPanelShellResult.Empty
        End If

        If ctx Is Nothing Then
            Return DRAVOLIOPanelShellResult.Empty
        End If

        Dim spec As DRAVOLIOPanelShellSpec = CreateSpec(boundsPx, options, closeHover, closePressed)
        Return DRAVOLIOPanelShellRenderer.Draw(canvas, ctx, NormalizeDpi(dpi), spec)
    End Function

    ''' <summary>
    ''' A null result never starts a drag, but null options do not block one; only an explicit
    ''' AllowHeaderDrag of False does. The point must hit the header of the given result, so pass
    ''' the result from the latest draw or measure with the current bounds.
    ''' </summary>
    Friend Shared Function IsDragTarget(ByVal result As DRAVOLIOPanelShellResult,
                                        ByVal options As DRAVOLIOPanelShellDialogOptions,
                                        ByVal pointPx As SKPoint) As Boolean
        If result Is Nothing Then
            Return False
        End If

        If options IsNot Nothing AndAlso options.AllowHeaderDrag = False Then
            Return False
        End If

        Return result.HitTest(pointPx) = DRAVOLIOPanelShellHitTarget.Header
    End Function

    ''' <summary>
    ''' Zero, negative, NaN and infinite values become 1. Anything else is floored at 0.75, so 0.5
    ''' gives 0.75 and 1.5 stays 1.5.
    ''' </summary>
    Private Shared Function NormalizeDpi(ByVal value As Single) As Single
        If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 1.0F
        End If

        Return Math.Max(0.75F, value)
    End Function

End Class

End Namespace

#End Region
