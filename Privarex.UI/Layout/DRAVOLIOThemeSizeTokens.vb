' Holds the layout size tokens for the UI as four static-only classes of Single constants, with
' nothing stored or changed at run time, so callers may read them in any order. The
' floating-surface and surface-layout classes give preferred, minimum and maximum sizes, ratios
' and overflow allowances per surface kind. The two composition classes give spacing values, plus
' shared functions that turn private padding and margin constants into DRAVOLIOLayoutThickness and
' DRAVOLIOSizePolicy values. Both composition classes also carry matching SafeSpacing and
' IsEmptyThickness guards for values passed in by callers.
Imports SkiaSharp
Imports Privarex.UI.Composition

Namespace Layout

    ''' <summary>
    ''' Groups sizes by floating surface kind, with a fallback group closing the class. In every
    ''' group that has them, the minimum is at or below the preferred size, and where a maximum
    ''' exists the preferred size lies below it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatSurfaceSizeTokens
        ''' <summary>
        ''' The private constructor stops instances from being created, so members are reached
        ''' through the class name only. DRAVOLIOSurfaceLayoutSizeTokens and both composition token
        ''' classes use the same pattern.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Generic overflow allowance of 6. Tooltip, toast stack, message box, file picker and file
        ''' explorer declare their own (4, 10, 12, 14, 16), while the two drop-down groups declare
        ''' none.
        ''' </summary>
        Friend Const DefaultVisualOverflowDip As Single = 6.0F

        ''' <summary>
        ''' Menu height is bounded 80 to 420 around a preferred 280, while width has only a
        ''' preferred 260 and no minimum or maximum. Width and height ratios are equal at 0.72.
        ''' </summary>
        Friend Const DropDownMenuPreferredWidthDip As Single = 260.0F
        Friend Const DropDownMenuPreferredHeightDip As Single = 280.0F
        Friend Const DropDownMenuMinHeightDip As Single = 80.0F
        Friend Const DropDownMenuMaxHeightDip As Single = 420.0F
        Friend Const DropDownMenuContentInsetDip As Single = 8.0F
        Friend Const DropDownMenuWidthRatio As Single = 0.72F
        Friend Const DropDownMenuHeightRatio As Single = 0.72F

        ''' <summary>
        ''' The list shares the menu's preferred width of 260 but has no height dips, only a 0.64
        ''' height ratio, lower than the menu's 0.72. Its content inset is 6 against the menu's 8.
        ''' </summary>
        Friend Const DropDownListPreferredWidthDip As Single = 260.0F
        Friend Const DropDownListContentInsetDip As Single = 6.0F
        Friend Const DropDownListWidthRatio As Single = 0.72F
        Friend Const DropDownListHeightRatio As Single = 0.64F

        ''' <summary>
        ''' Tooltip and toast stack carry ratios and an overflow allowance only, with no preferred,
        ''' minimum or maximum dips. The tooltip's 0.3 is the smallest height ratio in the class.
        ''' </summary>
        Friend Const TooltipWidthRatio As Single = 0.52F
        Friend Const TooltipHeightRatio As Single = 0.3F
        Friend Const TooltipVisualOverflowDip As Single = 4.0F

        Friend Const ToastStackWidthRatio As Single = 0.42F
        Friend Const ToastStackHeightRatio As Single = 0.7F
        Friend Const ToastStackVisualOverflowDip As Single = 10.0F

        ''' <summary>
        ''' Message box width runs 360 to 720 around a preferred 520. Height has a minimum of 170
        ''' and a preferred 260 but no maximum constant.
        ''' </summary>
        Friend Const MessageBoxPreferredWidthDip As Single = 520.0F
        Friend Const MessageBoxPreferredHeightDip As Single = 260.0F
        Friend Const MessageBoxMinWidthDip As Single = 360.0F
        Friend Const MessageBoxMinHeightDip As Single = 170.0F
        Friend Const MessageBoxMaxWidthDip As Single = 720.0F
        Friend Const MessageBoxWidthRatio As Single = 0.72F
        Friend Const MessageBoxHeightRatio As Single = 0.72F
        Friend Const MessageBoxVisualOverflowDip As Single = 12.0F

        ''' <summary>
        ''' The file picker is taller than wide (preferred 620 by 720, minimum 460 by 520), and its
        ''' 0.42 width ratio is about half its 0.82 height ratio. Neither dimension has a maximum.
        ''' </summary>
        Friend Const FilePickerPreferredWidthDip As Single = 620.0F
        Friend Const FilePickerPreferredHeightDip As Single = 720.0F
        Friend Const FilePickerMinWidthDip As Single = 460.0F
        Friend Const FilePickerMinHeightDip As Single = 520.0F
        Friend Const FilePickerWidthRatio As Single = 0.42F
        Friend Const FilePickerHeightRatio As Single = 0.82F
        Friend Const FilePickerVisualOverflowDip As Single = 14.0F

        ''' <summary>
        ''' File explorer has the largest preferred and minimum sizes in the class (1040 by 620, at
        ''' least 760 by 480) and the largest overflow allowance, 16.
        ''' </summary>
        Friend Const FileExplorerPreferredWidthDip As Single = 1040.0F
        Friend Const FileExplorerPreferredHeightDip As Single = 620.0F
        Friend Const FileExplorerMinWidthDip As Single = 760.0F
        Friend Const FileExplorerMinHeightDip As Single = 480.0F
        Friend Const FileExplorerWidthRatio As Single = 0.78F
        Friend Const FileExplorerHeightRatio As Single = 0.82F
        Friend Const FileExplorerVisualOverflowDip As Single = 16.0F

        ''' <summary>
        ''' Same member names as the fallbacks in DRAVOLIOSurfaceLayoutSizeTokens but different values.
        ''' Always read them through the class name.
        ''' </summary>
        Friend Const FallbackPreferredWidthDip As Single = 240.0F
        Friend Const FallbackPreferredHeightDip As Single = 160.0F
        Friend Const FallbackMinWidthDip As Single = 120.0F
        Friend Const FallbackMinHeightDip As Single = 80.0F
        Friend Const FallbackWidthRatio As Single = 0.6F
        Friend Const FallbackHeightRatio As Single = 0.6F
    End Class

    ''' <summary>
    ''' Sizes for in-layout surfaces: a fallback set, a panel shell, cards, and ratio-only entries
    ''' for group boxes and color pickers. No group here has overflow or maximum constants.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceLayoutSizeTokens
        Private Sub New()
        End Sub

        ''' <summary>
        ''' These fallback names also exist in DRAVOLIOFloatSurfaceSizeTokens with other values (min
        ''' height 80 vs 96, ratios 0.6 vs 0.8), so the class qualifier decides which set a caller
        ''' gets.
        ''' </summary>
        Friend Const FallbackPreferredWidthDip As Single = 240.0F
        Friend Const FallbackPreferredHeightDip As Single = 160.0F
        Friend Const FallbackMinWidthDip As Single = 120.0F
        Friend Const FallbackMinHeightDip As Single = 96.0F
        Friend Const FallbackWidthRatio As Single = 0.8F
        Friend Const FallbackHeightRatio As Single = 0.8F

        ''' <summary>
        ''' Panel shell height constants are named for the body, unlike every other group in the
        ''' class. Preferred size is 420 by 260, minimums are 240 by 120, and both ratios are 0.86.
        ''' </summary>
        Friend Const PanelShellPreferredWidthDip As Single = 420.0F
        Friend Const PanelShellPreferredBodyHeightDip As Single = 260.0F
        Friend Const PanelShellMinWidthDip As Single = 240.0F
        Friend Const PanelShellMinBodyHeightDip As Single = 120.0F
        Friend Const PanelShellWidthRatio As Single = 0.86F
        Friend Const PanelShellHeightRatio As Single = 0.86F

        ''' <summary>
        ''' The card minimum width 140 is half the preferred 280. The minimum height 96 equals this
        ''' class's fallback minimum height.
        ''' </summary>
        Friend Const CardPreferredWidthDip As Single = 280.0F
        Friend Const CardPreferredHeightDip As Single = 180.0F
        Friend Const CardMinWidthDip As Single = 140.0F
        Friend Const CardMinHeightDip As Single = 96.0F
        Friend Const CardWidthRatio As Single = 0.78F
        Friend Const CardHeightRatio As Single = 0.78F
        ''' <summary>
        ''' Group box and color picker define ratios only, with no preferred or minimum dips. The
        ''' color picker's ratios are unequal: 0.72 wide and 0.86 tall.
        ''' </summary>
        Friend Const GroupBoxWidthRatio As Single = 0.82F
        Friend Const GroupBoxHeightRatio As Single = 0.82F
        Friend Const ColorPickerWidthRatio As Single = 0.72F
        Friend Const ColorPickerHeightRatio As Single = 0.86F
    End Class

    ''' <summary>
    ''' Spacing, padding and bottom-margin values for three section styles, with functions that wrap
    ''' them into DRAVOLIOLayoutThickness values. Settings and details share every value (12, 20,
    ''' 16, 4) but keep separate constants, so either can change alone.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCompositionSectionSizeTokens
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The form section is the tightest style: spacing 10, padding 18 by 14, bottom margin 2.
        ''' </summary>
        Friend Const FormSpacing As Single = 10.0F
        Friend Const FormPaddingX As Single = 18.0F
        Friend Const FormPaddingY As Single = 14.0F
        Friend Const FormMarginBottom As Single = 2.0F

        Friend Const SettingsSpacing As Single = 12.0F
        Friend Const SettingsPaddingX As Single = 20.0F
        Friend Const SettingsPaddingY As Single = 16.0F
        Friend Const SettingsMarginBottom As Single = 4.0F

        Friend Const DetailsSpacing As Single = 12.0F
        Friend Const DetailsPaddingX As Single = 20.0F
        Friend Const DetailsPaddingY As Single = 16.0F
        Friend Const DetailsMarginBottom As Single = 4.0F

        ''' <summary>
        ''' Passes the X constant as the first argument of DRAVOLIOLayoutThickness.Symmetric and the
        ''' Y constant as the second. The settings and details padding functions use the same order.
        ''' </summary>
        Friend Shared Function FormPadding() As DRAVOLIOLayoutThickness
            Return DRAVOLIOLayoutThickness.Symmetric(FormPaddingX, FormPaddingY)
        End Function

        ''' <summary>
        ''' Margins are bottom-only: left, top and right are zero, and the bottom takes
        ''' FormMarginBottom (2). Settings and details margins have the same shape with 4.
        ''' </summary>
        Friend Shared Function FormMargin() As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, FormMarginBottom)
        End Function

        Friend Shared Function SettingsPadding() As DRAVOLIOLayoutThickness
            Return DRAVOLIOLayoutThickness.Symmetric(SettingsPaddingX, SettingsPaddingY)
        End Function

        Friend Shared Function SettingsMargin() As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, SettingsMarginBottom)
        End Function

        Friend Shared Function DetailsPadding() As DRAVOLIOLayoutThickness
            Return DRAVOLIOLayoutThickness.Symmetric(DetailsPaddingX, DetailsPaddingY)
        End Function

        Friend Shared Function DetailsMargin() As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, DetailsMarginBottom)
        End Function

        ''' <summary>
        ''' Maps NaN, both infinities and negatives to 0.0F and keeps every other value, zero
        ''' included. The copy in DRAVOLIOCompositionPageSizeTokens applies the same rule.
        ''' </summary>
        Friend Shared Function SafeSpacing(value As Single) As Single
            ' The IsNaN test is needed because NaN < 0.0F is False, so NaN would otherwise pass
            ' through. IsInfinity catches positive infinity, which the sign test misses. Negative
            ' zero also passes the sign test and is returned as is.
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F, 0.0F, value)
        End Function

        Friend Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
            ' Compares each side with exact equality, so negative zero counts as empty, while NaN
            ' on any side makes the result False.
            Return value.Left = 0.0F AndAlso value.Top = 0.0F AndAlso value.Right = 0.0F AndAlso value.Bottom = 0.0F
        End Function
    End Class

    ''' <summary>
    ''' Page-level tokens: Friend spacing, height and width constants next to Private padding and
    ''' margin constants. The private ones are read only through the shared functions below, which
    ''' return each page style's insets as DRAVOLIOLayoutThickness values.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCompositionPageSizeTokens
        Private Sub New()
        End Sub

        Friend Const PageSpacing As Single = 12.0F
        ''' <summary>
        ''' Not the same value as DRAVOLIOCompositionSectionSizeTokens.FormSpacing, which is 10.0F. The
        ''' class qualifier decides which spacing applies.
        ''' </summary>
        Friend Const FormSpacing As Single = 16.0F
        Friend Const FormSectionSpacing As Single = 14.0F
        Friend Const FormFieldSpacing As Single = 14.0F
        Friend Const FormActionsSpacing As Single = 10.0F
        ''' <summary>
        ''' Page, form and selection-dialog max content widths are 0.0F, while the wizard,
        ''' settings/details and empty-state widths are positive. IsFinitePositive at the end of the
        ''' class returns False for the zero ones and True for 760 or 560.
        ''' </summary>
        Friend Const PageMaxContentWidth As Single = 0.0F
        Friend Const FormMaxContentWidth As Single = 0.0F

        ''' <summary>
        ''' Header, description, actions and field heights are separate constants that all hold 44,
        ''' so changing one leaves the others unchanged.
        ''' </summary>
        Friend Const HeaderHeight As Single = 44.0F
        Friend Const DescriptionHeight As Single = 44.0F
        Friend Const ActionsHeight As Single = 44.0F
        Friend Const ActionsWidth As Single = 220.0F
        Friend Const FieldHeight As Single = 44.0F

        ''' <summary>
        ''' The form label width and the details label column width become fixed policies below. The
        ''' settings editor minimum and maximum become a 220 to 360 range.
        ''' </summary>
        Friend Const FormFieldLabelWidth As Single = 150.0F
        Friend Const SettingsRowSpacing As Single = 18.0F
        Friend Const SettingsEditorMinWidth As Single = 220.0F
        Friend Const SettingsEditorMaxWidth As Single = 360.0F
        Friend Const DetailsRowSpacing As Single = 18.0F
        Friend Const DetailsLabelColumnWidth As Single = 180.0F
        Friend Const RowDescriptionSpacing As Single = 4.0F
        Friend Const RowPaddingY As Single = 6.0F
        Friend Const RowMarginBottom As Single = 2.0F

        Friend Const SettingsPageSpacing As Single = 18.0F
        Friend Const DetailsPageSpacing As Single = 18.0F
        Friend Const SettingsDetailsSectionSpacing As Single = 12.0F
        Friend Const SettingsDetailsMaxContentWidth As Single = 760.0F

        Friend Const WizardPageSpacing As Single = 16.0F
        Friend Const WizardMaxContentWidth As Single = 760.0F
        ''' <summary>
        ''' From here on, private constants are read only through functions in this class. Wizard,
        ''' details and settings page paddings are all 32 by 30, form page padding is smaller at 30
        ''' by 28, and empty-state padding is wider at 34 by 30.
        ''' </summary>
        Private Const WizardPagePaddingX As Single = 32.0F
        Private Const WizardPagePaddingY As Single = 30.0F
        Private Const WizardProgressMarginBottom As Single = 6.0F

        Private Const DetailsPagePaddingX As Single = 32.0F
        Private Const DetailsPagePaddingY As Single = 30.0F

        Friend Const EmptyStateSpacing As Single = 12.0F
        Friend Const EmptyStateMaxContentWidth As Single = 560.0F
        Private Const EmptyStatePaddingX As Single = 34.0F
        Private Const EmptyStatePaddingY As Single = 30.0F
        Private Const EmptyIllustrationMarginBottom As Single = 8.0F
        Private Const EmptyTitleMarginBottom As Single = 2.0F
        Private Const EmptyMessageMarginBottom As Single = 8.0F
        Private Const EmptyActionsMarginTop As Single = 8.0F

        Private Const SettingsPagePaddingX As Single = 32.0F
        Private Const SettingsPagePaddingY As Single = 30.0F

        Private Const FormPagePaddingX As Single = 30.0F
        Private Const FormPagePaddingY As Single = 28.0F
        Private Const ActionsPaddingTop As Single = 8.0F
        Private Const FormTitleMarginBottom As Single = 2.0F
        Private Const FormDescriptionMarginBottom As Single = 10.0F
        Private Const FormActionsMarginTop As Single = 8.0F

        Friend Const SelectionDialogSpacing As Single = 12.0F
        Friend Const SelectionDialogToolbarSpacing As Single = 10.0F
        Friend Const SelectionDialogActionsSpacing As Single = 10.0F
        Friend Const SelectionDialogMaxContentWidth As Single = 0.0F

        ''' <summary>
        ''' Selection dialog padding is the only inset here set side by side, because its top 18 and
        ''' bottom 20 differ while left and right are both 24.
        ''' </summary>
        Private Const SelectionDialogPaddingLeft As Single = 24.0F
        Private Const SelectionDialogPaddingTop As Single = 18.0F
        Private Const SelectionDialogPaddingRight As Single = 24.0F
        Private Const SelectionDialogPaddingBottom As Single = 20.0F
        Private Const SelectionDialogTitleMarginBottom As Single = 2.0F
        Private Const SelectionDialogDescriptionMarginBottom As Single = 4.0F
        Private Const SelectionDialogToolbarMarginTop As Single = 2.0F
        Private Const SelectionDialogToolbarMarginBottom As Single = 4.0F
        Private Const SelectionDialogActionsMarginTop As Single = 10.0F

        ''' <summary>
        ''' Wraps the 150 label width in DRAVOLIOSizePolicy.Fixed, building a new policy on each
        ''' call.
        ''' </summary>
        Friend Shared Function FormFieldLabelWidthPolicy() As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Fixed(FormFieldLabelWidth)
        End Function

        Friend Shared Function SettingsEditorWidthPolicy() As DRAVOLIOSizePolicy
            ' The minimum argument 220 stays below the maximum 360. Both bounds are Friend
            ' constants, so callers can also read them directly.
            Return DRAVOLIOSizePolicy.Range(SettingsEditorMinWidth, SettingsEditorMaxWidth)
        End Function

        Friend Shared Function DetailsLabelColumnWidthPolicy() As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Fixed(DetailsLabelColumnWidth)
        End Function

        Friend Shared Function RowPadding() As DRAVOLIOLayoutThickness
            ' Vertical-only row padding: the first Symmetric argument is 0.0F and the second is
            ' RowPaddingY (6).
            Return DRAVOLIOLayoutThickness.Symmetric(0.0F, RowPaddingY)
        End Function

        Friend Shared Function RowMargin() As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, RowMarginBottom)
        End Function

        Friend Shared Function WizardPagePadding() As DRAVOLIOLayoutThickness
            Return DRAVOLIOLayoutThickness.Symmetric(WizardPagePaddingX, WizardPagePaddingY)
        End Function

        Friend Shared Function WizardProgressMargin() As DRAVOLIOLayoutThickness
            ' Delegates to BottomMargin, giving (0, 0, 0, 6); the other one-sided margin functions
            ' below follow the same pattern.
            Return BottomMargin(WizardProgressMarginBottom)
        End Function

        Friend Shared Function DetailsPagePadding() As DRAVOLIOLayoutThickness
            Return DRAVOLIOLayoutThickness.Symmetric(DetailsPagePaddingX, DetailsPagePaddingY)
        End Function

        Friend Shared Function EmptyStatePadding() As DRAVOLIOLayoutThickness
            Return DRAVOLIOLayoutThickness.Symmetric(EmptyStatePaddingX, EmptyStatePaddingY)
        End Function

        Friend Shared Function EmptyIllustrationMargin() As DRAVOLIOLayoutThickness
            Return BottomMargin(EmptyIllustrationMarginBottom)
        End Function

        Friend Shared Function EmptyTitleMargin() As DRAVOLIOLayoutThickness
            Return BottomMargin(EmptyTitleMarginBottom)
        End Function

        Friend Shared Function EmptyMessageMargin() As DRAVOLIOLayoutThickness
            Return BottomMargin(EmptyMessageMarginBottom)
        End Function

        ''' <summary>
        ''' Empty-state actions take a top margin of 8, unlike the illustration, title and message,
        ''' which take bottom margins.
        ''' </summary>
        Friend Shared Function EmptyActionsMargin() As DRAVOLIOLayoutThickness
            Return TopMargin(EmptyActionsMarginTop)
        End Function

        Friend Shared Function SettingsPagePadding() As DRAVOLIOLayoutThickness
            Return DRAVOLIOLayoutThickness.Symmetric(SettingsPagePaddingX, SettingsPagePaddingY)
        End Function

        Friend Shared Function FormPagePadding() As DRAVOLIOLayoutThickness
            Return DRAVOLIOLayoutThickness.Symmetric(FormPagePaddingX, FormPagePaddingY)
        End Function

        ''' <summary>
        ''' Although it returns a padding, it is built with TopMargin, which only places the value
        ''' in the top slot, giving (0, 8, 0, 0).
        ''' </summary>
        Friend Shared Function ActionsPadding() As DRAVOLIOLayoutThickness
            Return TopMargin(ActionsPaddingTop)
        End Function

        Friend Shared Function FormTitleMargin() As DRAVOLIOLayoutThickness
            Return BottomMargin(FormTitleMarginBottom)
        End Function

        Friend Shared Function FormDescriptionMargin() As DRAVOLIOLayoutThickness
            Return BottomMargin(FormDescriptionMarginBottom)
        End Function

        Friend Shared Function FormActionsMargin() As DRAVOLIOLayoutThickness
            Return TopMargin(FormActionsMarginTop)
        End Function

        Friend Shared Function SelectionDialogPagePadding() As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(
                SelectionDialogPaddingLeft,
                SelectionDialogPaddingTop,
                SelectionDialogPaddingRight,
                SelectionDialogPaddingBottom)
        End Function

        Friend Shared Function SelectionDialogTitleMargin() As DRAVOLIOLayoutThickness
            Return BottomMargin(SelectionDialogTitleMarginBottom)
        End Function

        Friend Shared Function SelectionDialogDescriptionMargin() As DRAVOLIOLayoutThickness
            Return BottomMargin(SelectionDialogDescriptionMarginBottom)
        End Function

        Friend Shared Function SelectionDialogToolbarMargin() As DRAVOLIOLayoutThickness
            ' Built directly because both the top (2) and the bottom (4) are non-zero, which
            ' neither BottomMargin nor TopMargin can produce.
            Return New DRAVOLIOLayoutThickness(0.0F, SelectionDialogToolbarMarginTop, 0.0F, SelectionDialogToolbarMarginBottom)
        End Function

        Friend Shared Function SelectionDialogActionsMargin() As DRAVOLIOLayoutThickness
            Return TopMargin(SelectionDialogActionsMarginTop)
        End Function

        ''' <summary>
        ''' Shared by the one-sided margin functions above. The argument goes into the bottom slot
        ''' as given, with no SafeSpacing step, so a negative or NaN value reaches the thickness
        ''' unchanged.
        ''' </summary>
        Friend Shared Function BottomMargin(bottom As Single) As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, bottom)
        End Function

        ''' <summary>
        ''' Counterpart of BottomMargin that places the value in the second (top) argument.
        ''' ActionsPadding, EmptyActionsMargin, FormActionsMargin and SelectionDialogActionsMargin
        ''' all go through it.
        ''' </summary>
        Friend Shared Function TopMargin(top As Single) As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(0.0F, top, 0.0F, 0.0F)
        End Function

        ''' <summary>
        ''' Same exact-equality rule as DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness. One side
        ''' of 0.001F is enough to make this return False.
        ''' </summary>
        Friend Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
            Return value.Left = 0.0F AndAlso value.Top = 0.0F AndAlso value.Right = 0.0F AndAlso value.Bottom = 0.0F
        End Function

        ''' <summary>
        ''' NaN, positive or negative infinity, and any negative value become 0.0F. Zero and finite
        ''' positives pass through unchanged, so SafeSpacing(-3.0F) is 0.0F and SafeSpacing(12.0F)
        ''' is 12.0F. This matches the rule in DRAVOLIOCompositionSectionSizeTokens.SafeSpacing.
        ''' </summary>
        Friend Shared Function SafeSpacing(value As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F, 0.0F, value)
        End Function

        ''' <summary>
        ''' Stricter than SafeSpacing, which keeps zero: IsFinitePositive(0.0F) is False and
        ''' IsFinitePositive(760.0F) is True. NaN, either infinity and any negative also give False.
        ''' </summary>
        Friend Shared Function IsFinitePositive(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value > 0.0F
        End Function

    End Class

End Namespace
