' Picks fixed visual tuning values for a surface, in two records: acrylic blend fractions and
' alphas, and edge-fade, grain and stroke sizes in DIPs. A control kind is first mapped to a
' surface family by CommonEnums.MapKindToFamily, and then a Select Case over the family picks a
' row of literal parameters. Every row goes through a factory that clamps each value into its
' range, so callers never see out-of-range fields. Families without their own row get defaults
' identical to the Fenster row. The class keeps no state.
Imports Privarex.UI.Values

Namespace Values
    ''' <summary>
    ''' Cannot be instantiated, because the constructor is private and every member is Shared.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAcrylicEffectTuningProfiles
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Fields ending in T are fractions that CreateAcrylicTuning keeps within 0..1. Fields
        ''' ending in A are byte alphas, clamped to 0..255 from Integer input.
        ''' </summary>
        Friend Structure AcrylicTuning
            Friend BaseMixT As Single
            Friend CoolBotT As Single

            Friend BorderA As Byte
            Friend RimA As Byte
            Friend GlossA As Byte
            Friend ShadeBotA As Byte
            Friend GrainA As Byte
        End Structure

        ''' <summary>
        ''' The two Alpha/Boost fields are clamped bytes. EdgeFadeSizeDip and GrainTileDip are kept
        ''' non-negative, and StrokeDip is kept strictly positive, falling back to 1.05.
        ''' </summary>
        Friend Structure FensterFxTuning
            Friend EdgeFadeAlpha As Byte
            Friend EdgeFadeSizeDip As Single
            Friend EdgeFadeTopBoost As Byte

            Friend GrainTileDip As Single

            Friend StrokeDip As Single
        End Structure

        Friend Shared Function ResolveAcrylic(kind As CommonEnums.ControlKind) As AcrylicTuning
            ' Convenience overload that resolves the family once and reuses the family-based
            ' table, so both entry points always agree.
            Return ResolveAcrylic(CommonEnums.MapKindToFamily(kind))
        End Function

        Friend Shared Function ResolveAcrylic(family As CommonEnums.SurfaceFamily) As AcrylicTuning
            Select Case family
                Case CommonEnums.SurfaceFamily.PanelShell : Return CreateAcrylicTuning(0.12, 0.055, 54, 58, 14, 10, 3)
                Case CommonEnums.SurfaceFamily.Fenster : Return CreateAcrylicTuning(0.11, 0.09, 46, 46, 14, 10, 8)

                Case CommonEnums.SurfaceFamily.DropDown : Return CreateAcrylicTuning(0.16, 0.04, 68, 86, 28, 8, 2)
                ' The three menu-like families share one row, with the highest BaseMixT in the
                ' table (0.24) and a strong RimA (96).
                Case CommonEnums.SurfaceFamily.Menu, CommonEnums.SurfaceFamily.ContextMenu, CommonEnums.SurfaceFamily.DropDownMenu
                    Return CreateAcrylicTuning(0.24, 0.03, 34, 96, 18, 8, 2)
                Case CommonEnums.SurfaceFamily.ListBox : Return CreateAcrylicTuning(0.09, 0.04, 46, 52, 12, 6, 3)

                Case CommonEnums.SurfaceFamily.TopBar : Return CreateAcrylicTuning(0.05, 0.025, 24, 24, 8, 8, 0)
                Case CommonEnums.SurfaceFamily.ButtonDravolio : Return CreateAcrylicTuning(0.07, 0.06, 52, 34, 10, 14, 0)
                Case CommonEnums.SurfaceFamily.ButtonTal : Return CreateAcrylicTuning(0.045, 0.03, 36, 22, 7, 10, 0)
                ' Input and ComboBox have CoolBotT, ShadeBotA and GrainA all at zero, so only the
                ' base mix, border, rim and gloss contribute.
                Case CommonEnums.SurfaceFamily.Input : Return CreateAcrylicTuning(0.025, 0, 56, 24, 8, 0, 0)
                Case CommonEnums.SurfaceFamily.ComboBox : Return CreateAcrylicTuning(0.035, 0, 50, 24, 7, 0, 0)
                Case CommonEnums.SurfaceFamily.ToggleSwitch : Return CreateAcrylicTuning(0.055, 0.025, 44, 30, 8, 6, 0)
                Case CommonEnums.SurfaceFamily.Card : Return CreateAcrylicTuning(0.1, 0.05, 36, 42, 14, 14, 0)
                Case CommonEnums.SurfaceFamily.CheckBox : Return CreateAcrylicTuning(0.045, 0.02, 58, 38, 8, 4, 0)

                Case CommonEnums.SurfaceFamily.Toast : Return CreateAcrylicTuning(0.13, 0.05, 56, 64, 16, 10, 3)
                Case CommonEnums.SurfaceFamily.Tooltip : Return CreateAcrylicTuning(0.08, 0.03, 42, 40, 10, 8, 0)

                Case CommonEnums.SurfaceFamily.TabStrip : Return CreateAcrylicTuning(0.075, 0.045, 36, 34, 9, 8, 0)
                Case CommonEnums.SurfaceFamily.TabItem : Return CreateAcrylicTuning(0.085, 0.05, 40, 40, 12, 10, 0)
                Case CommonEnums.SurfaceFamily.GroupBox : Return CreateAcrylicTuning(0.085, 0.045, 42, 46, 12, 10, 2)
                Case CommonEnums.SurfaceFamily.ColorPicker : Return CreateAcrylicTuning(0.095, 0.045, 42, 46, 12, 10, 2)

                ' Every family in this list shares one row. Moving a family out of the list needs
                ' its own Case, or else it falls to the Fenster-equal default.
                Case CommonEnums.SurfaceFamily.Row,
        CommonEnums.SurfaceFamily.ListSurface,
        CommonEnums.SurfaceFamily.Chip,
        CommonEnums.SurfaceFamily.SegmentedControl,
        CommonEnums.SurfaceFamily.SelectorItem,
        CommonEnums.SurfaceFamily.ScrollBar,
        CommonEnums.SurfaceFamily.Tile,
        CommonEnums.SurfaceFamily.TileBox,
        CommonEnums.SurfaceFamily.ColorPickerSlot,
        CommonEnums.SurfaceFamily.ColorPickerPreview,
        CommonEnums.SurfaceFamily.ColorPickerSVBox,
        CommonEnums.SurfaceFamily.ColorPickerHueBar,
        CommonEnums.SurfaceFamily.ColorPickerSwatch,
        CommonEnums.SurfaceFamily.ColorPickerMarker,
        CommonEnums.SurfaceFamily.GroupBoxTitlePlate,
        CommonEnums.SurfaceFamily.DataGrid
                    Return CreateAcrylicTuning(0.09, 0.065, 40, 38, 10, 10, 4)

                ' Covers any family not listed above, including values added to the enum later.
                ' The default returns exactly the Fenster parameters.
                Case Else
                    Return DefaultAcrylic()
            End Select
        End Function

        Friend Shared Function ResolveFensterFx(kind As CommonEnums.ControlKind) As FensterFxTuning
            Return ResolveFensterFx(CommonEnums.MapKindToFamily(kind))
        End Function

        ''' <summary>
        ''' Only PanelShell, DropDown, the three menu families, ListBox, Fenster and Toast have
        ''' their own rows, and every other family receives the Fenster-equal default. All rows
        ''' share StrokeDip 1.05.
        ''' </summary>
        Friend Shared Function ResolveFensterFx(family As CommonEnums.SurfaceFamily) As FensterFxTuning
            Select Case family
                Case CommonEnums.SurfaceFamily.PanelShell : Return CreateFensterFxTuning(26, 11.5, 18, 22, 1.05)

                Case CommonEnums.SurfaceFamily.DropDown : Return CreateFensterFxTuning(34, 13.5, 28, 24, 1.05)
                Case CommonEnums.SurfaceFamily.Menu, CommonEnums.SurfaceFamily.ContextMenu, CommonEnums.SurfaceFamily.DropDownMenu
                    Return CreateFensterFxTuning(38, 14.5, 32, 26, 1.05)
                Case CommonEnums.SurfaceFamily.ListBox : Return CreateFensterFxTuning(22, 10.5, 14, 23, 1.05)

                Case CommonEnums.SurfaceFamily.Fenster : Return CreateFensterFxTuning(30, 12.5, 24, 22, 1.05)

                Case CommonEnums.SurfaceFamily.Toast : Return CreateFensterFxTuning(26, 11.0, 18, 22, 1.05)

                Case Else
                    Return DefaultFensterFx()
            End Select
        End Function

        ''' <summary>
        ''' Takes Integer alphas so that table literals outside 0..255 saturate instead of
        ''' overflowing. For example, a grainA of 300 becomes 255 and a grainA of -5 becomes 0.
        ''' </summary>
        Private Shared Function CreateAcrylicTuning(
            baseMixT As Single, coolBotT As Single,
            borderA As Integer, rimA As Integer, glossA As Integer, shadeBotA As Integer, grainA As Integer) As AcrylicTuning

            Return New AcrylicTuning With {
                .BaseMixT = Clamp01(baseMixT),
                .CoolBotT = Clamp01(coolBotT),
                .BorderA = ClampByte(borderA),
                .RimA = ClampByte(rimA),
                .GlossA = ClampByte(glossA),
                .ShadeBotA = ClampByte(shadeBotA),
                .GrainA = ClampByte(grainA)}
        End Function

        ''' <summary>
        ''' Sanitises each size independently. For example, (40, -2, 300, 22, 0) gives
        ''' EdgeFadeSizeDip 0, EdgeFadeTopBoost 255 and StrokeDip 1.05, because a zero stroke is
        ''' replaced by the fallback.
        ''' </summary>
        Private Shared Function CreateFensterFxTuning(
            edgeFadeAlpha As Integer, edgeFadeSizeDip As Single, edgeFadeTopBoost As Integer,
            grainTileDip As Single, strokeDip As Single) As FensterFxTuning

            Return New FensterFxTuning With {
                .EdgeFadeAlpha = ClampByte(edgeFadeAlpha),
                .EdgeFadeSizeDip = SafeNonNegative(edgeFadeSizeDip),
                .EdgeFadeTopBoost = ClampByte(edgeFadeTopBoost),
                .GrainTileDip = SafeNonNegative(grainTileDip),
                .StrokeDip = SafePositive(strokeDip, 1.05!)}
        End Function

        ''' <summary>
        ''' Literal values match the Fenster case in ResolveAcrylic, so a change to one should be
        ''' mirrored in the other to keep the fallback consistent.
        ''' </summary>
        Private Shared Function DefaultAcrylic() As AcrylicTuning
            Return CreateAcrylicTuning(0.11!, 0.09!, 46, 46, 14, 10, 8)
        End Function

        Private Shared Function DefaultFensterFx() As FensterFxTuning
            Return CreateFensterFxTuning(30, 12.5, 24, 22, 1.05)
        End Function

        Private Shared Function Clamp01(v As Single) As Single
            ' NaN and both infinities collapse to 0, so +Infinity yields 0 rather than 1.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0!
            If v < 0.0! Then Return 0.0!
            If v > 1.0! Then Return 1.0!
            Return v
        End Function

        ''' <summary>
        ''' The range checks run before CByte, so the conversion can never throw an
        ''' OverflowException.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v < 0 Then Return CByte(0)
            If v > 255 Then Return CByte(255)
            Return CByte(v)
        End Function

        Private Shared Function SafeNonNegative(v As Single) As Single
            ' Zero is accepted here. Negative, NaN or infinite sizes become 0.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0 Then Return 0.0!
            Return v
        End Function

        Private Shared Function SafePositive(v As Single, fallback As Single) As Single
            ' Unlike SafeNonNegative, zero is rejected as well and replaced by the caller's
            ' fallback, because a stroke width must be strictly positive.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0.0! Then Return fallback
            Return v
        End Function
    End Class
End Namespace
