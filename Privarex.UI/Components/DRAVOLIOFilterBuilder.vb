' Draws an editable list of filter rules as a card with three regions: a header with a title and
' Add, Remove and Clear buttons, a scrolling column of rule rows, and a footer with a count
' summary. Each rule row shows a one-based step number, up to three condition chips and an on/off
' toggle. Render rebuilds the button rectangles, the toggle hit list, the list rectangle and the
' cached row metrics, and the mouse handlers hit-test against those stored values, so input always
' matches the last painted frame. A click acts only when the release lands on the same toggle,
' button or row as the press. Every change to the rules or the selection goes through a few
' private helpers that clamp the selection, keep the top row in range, request a layout refresh,
' repaint and raise events whose handler exceptions are swallowed.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components
''' <summary>
''' Interactive filter builder composite with stable rule editing and theme-token rendering.
''' </summary>
Partial Public NotInheritable Class DRAVOLIOFilterBuilder
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' Names the header buttons for hover and press tracking and for ApplyAction; None means the
    ''' pointer is over no enabled button.
    ''' </summary>
    Private Enum FilterAction
        None
        AddRule
        RemoveRule
        ClearRules
    End Enum

    ''' <summary>
    ''' Used only to paint the card background in Render.
    ''' </summary>
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
    ''' <summary>
    ''' The builder owns this list. Incoming rules are stored via CloneRules or Clone, or are newly
    ''' constructed. The add paths stop at 64 entries.
    ''' </summary>
    Private ReadOnly _rules As New List(Of DRAVOLIOFilterRule)()
    ''' <summary>
    ''' Rebuilt on every DrawRuleList call, with one entry per row that was painted, so only visible
    ''' toggles can be clicked.
    ''' </summary>
    Private ReadOnly _toggleHits As New List(Of RuleToggleHit)()
    Private _title As String = "Filter builder"
    ''' <summary>
    ''' A value of -1 means no selection; any other value indexes _rules. After every mutation it is
    ''' passed through ClampIndex.
    ''' </summary>
    Private _selectedRuleIndex As Integer = -1
    ''' <summary>
    ''' The first rule index shown in the list, which acts as the scroll offset. Row positions and
    ''' HitTestRule results are relative to it.
    ''' </summary>
    Private _topRuleIndex As Integer
    ''' <summary>
    ''' The hover and pressed rule and toggle indices use -1 for none. Hover, press and toggle
    ''' states are tracked separately so each can tint its own element.
    ''' </summary>
    Private _hoverRuleIndex As Integer = -1
    Private _pressedRuleIndex As Integer = -1
    Private _hoverToggleRuleIndex As Integer = -1
    Private _pressedToggleRuleIndex As Integer = -1
    ''' <summary>
    ''' Only one of the action, rule or toggle states is non-empty at a time; the hit-test priority
    ''' in the mouse handlers enforces this.
    ''' </summary>
    Private _hoverAction As FilterAction = FilterAction.None
    Private _pressedAction As FilterAction = FilterAction.None
    ''' <summary>
    ''' DrawHeader rewrites these each frame and leaves them empty when a button is hidden. An empty
    ''' rectangle contains no point, so hidden buttons cannot be hit.
    ''' </summary>
    Private _addRect As SKRect = SKRect.Empty
    Private _removeRect As SKRect = SKRect.Empty
    Private _clearRect As SKRect = SKRect.Empty
    ''' <summary>
    ''' The card bounds minus padding. OnMouseDown claims presses anywhere inside it, even when no
    ''' target is hit.
    ''' </summary>
    Private _contentRect As SKRect = SKRect.Empty
    Private _ruleListRect As SKRect = SKRect.Empty
    Private _lastDpi As Single = 1.0F
    ''' <summary>
    ''' Row metrics are cached from the last DrawRuleList, so HitTestRule can rebuild row rectangles
    ''' between frames without the layout plan.
    ''' </summary>
    Private _lastRuleRowHeightPx As Single = 38.0F
    Private _lastRuleGapPx As Single = 6.0F
    Private _lastRuleVisibleRows As Integer = 5

    ''' <summary>
    ''' Resolved once per type when the class is first used. If resolution throws, the failure
    ''' appears as a type initialization error on first use.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFilterBuilder))

    ''' <summary>
    ''' Creates a filter builder with optional initial rules.
    ''' </summary>
    Public Shared Function Create(Optional rules As IEnumerable(Of DRAVOLIOFilterRule) = Nothing) As DRAVOLIOFilterBuilder
        ' SetRulesInternal is called without events because no handler can be attached to a
        ' builder that has not been returned yet.
        Dim builder As New DRAVOLIOFilterBuilder()
        builder.SetRulesInternal(rules, shouldRaiseEvents:=False)
        Return builder
    End Function

    ''' <summary>
    ''' Raised when the rule collection changes.
    ''' </summary>
    Public Event RulesChanged As EventHandler

    ''' <summary>
    ''' Raised when the selected rule index changes.
    ''' </summary>
    Public Event SelectedRuleChanged As EventHandler

    ''' <summary>
    ''' Gets or sets the builder title text.
    ''' </summary>
    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' The title is normalized first and then compared ordinally. Assigning a value that
            ' normalizes to the current title is a no-op and triggers no layout pass.
            Dim normalized As String = DRAVOLIOFilterBuilderPolicy.NormalizeTitle(value)
            If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                Return
            End If

            _title = normalized
            ' The title is treated as size-affecting, so layout is requested before the repaint.
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilterBuilder.Title")
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Gets a snapshot of current rules.
    ''' </summary>
    Public ReadOnly Property Rules As IReadOnlyList(Of DRAVOLIOFilterRule)
        Get
            ' ReadOnlyCollection wraps the live list rather than copying it. Later additions and
            ' removals show through, and the rule objects are the same instances the builder draws
            ' and toggles.
            Return New ReadOnlyCollection(Of DRAVOLIOFilterRule)(_rules)
        End Get
    End Property

    ''' <summary>
    ''' Gets number of defined rules.
    ''' </summary>
    Public ReadOnly Property RuleCount As Integer
        Get
            Return _rules.Count
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets selected rule index.
    ''' </summary>
    Public Property SelectedRuleIndex As Integer
        Get
            Return _selectedRuleIndex
        End Get
        Set(value As Integer)
            ' Public assignments raise SelectedRuleChanged. Out-of-range values are clamped by
            ' SetSelectedRuleIndex.
            SetSelectedRuleIndex(value, shouldRaiseEvent:=True)
        End Set
    End Property

    ''' <summary>
    ''' Gets selected rule or null.
    ''' </summary>
    Public ReadOnly Property SelectedRule As DRAVOLIOFilterRule
        Get
            ' The index is range-checked against the current count, so a selection of -1 or an
            ' empty list yields Nothing instead of throwing.
            If _selectedRuleIndex < 0 OrElse _selectedRuleIndex >= _rules.Count Then
                Return Nothing
            End If

            Return _rules(_selectedRuleIndex)
        End Get
    End Property

    ''' <summary>
    ''' Gets compact status summary text.
    ''' </summary>
    Public ReadOnly Property SummaryText As String
        Get
            ' Built only from the rule count, so enabled and disabled rules are counted alike.
            Return DRAVOLIOFilterBuilderPolicy.BuildFooterSummary(_rules.Count)
        End Get
    End Property

    ''' <summary>
    ''' Replaces current rules with supplied values.
    ''' </summary>
    Public Function SetRules(rules As IEnumerable(Of DRAVOLIOFilterRule)) As DRAVOLIOFilterBuilder
        ' Unlike Create, this raises both RulesChanged and SelectedRuleChanged, even when the
        ' selection index ends up the same.
        SetRulesInternal(rules, shouldRaiseEvents:=True)
        Return Me
    End Function

    ''' <summary>
    ''' Adds one rule with provided values.
    ''' </summary>
    Public Function AddRule(fieldName As String,
                            filterOperator As DRAVOLIOFilterOperator,
                            Optional valueText As String = Nothing) As DRAVOLIOFilterBuilder
        ' At the 64-rule cap the call is silently ignored but still returns Me, so fluent chains
        ' keep working.
        If _rules.Count >= 64 Then
            Return Me
        End If

        _rules.Add(New DRAVOLIOFilterRule(fieldName, filterOperator, valueText, True))
        ' The new rule becomes selected without raising SelectedRuleChanged; only RulesChanged
        ' fires. For example, with three rules the new one lands at index 3 and is selected.
        SetSelectedRuleIndex(_rules.Count - 1, shouldRaiseEvent:=False)
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilterBuilder.AddRule")
        InvalidateVisual()
        RaiseRulesChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Adds a copy of the supplied rule if available.
    ''' </summary>
    Public Function AddRule(rule As DRAVOLIOFilterRule) As DRAVOLIOFilterBuilder
        ' A null rule and the 64-rule cap are both ignored silently, in the same way as the other
        ' overload.
        If rule Is Nothing OrElse _rules.Count >= 64 Then
            Return Me
        End If

        ' Stores the result of rule.Clone() instead of the caller's instance.
        _rules.Add(rule.Clone())
        SetSelectedRuleIndex(_rules.Count - 1, shouldRaiseEvent:=False)
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilterBuilder.AddRuleObject")
        InvalidateVisual()
        RaiseRulesChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Removes selected rule.
    ''' </summary>
    Public Function RemoveSelectedRule() As DRAVOLIOFilterBuilder
        If _selectedRuleIndex < 0 OrElse _selectedRuleIndex >= _rules.Count Then
            Return Me
        End If

        _rules.RemoveAt(_selectedRuleIndex)
        ' The removal shortens the list, so the selection is re-clamped to the new count. If
        ' clamping leaves it negative while rules remain, it falls back to the first rule.
        NormalizeSelectionAfterRuleChange()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilterBuilder.RemoveSelectedRule")
        InvalidateVisual()
        RaiseRulesChangedSafe()
        ' Raised unconditionally, because even when the index is unchanged a different rule now
        ' sits at it.
        RaiseSelectedRuleChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Removes all rules.
    ''' </summary>
    Public Function ClearRules() As DRAVOLIOFilterBuilder
        If _rules.Count = 0 Then
            Return Me
        End If

        _rules.Clear()
        ' Selection and scroll are reset directly. With no rules there is nothing to clamp
        ' against.
        _selectedRuleIndex = -1
        _topRuleIndex = 0
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilterBuilder.ClearRules")
        InvalidateVisual()
        RaiseRulesChangedSafe()
        RaiseSelectedRuleChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Sets title and returns this component for fluent composition.
    ''' </summary>
    Public Function WithTitle(value As String) As DRAVOLIOFilterBuilder
        Title = value
        Return Me
    End Function

    ''' <summary>
    ''' Replaces rules and returns this component for fluent composition.
    ''' </summary>
    Public Function WithRules(rules As IEnumerable(Of DRAVOLIOFilterRule)) As DRAVOLIOFilterBuilder
        Return SetRules(rules)
    End Function

    ''' <summary>
    ''' Sets size intent and returns this component for fluent composition.
    ''' </summary>
    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOFilterBuilder
        SetSize(sizeIntent)
        Return Me
    End Function

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Both layout entry points reuse MeasureIntrinsicSize and differ only in which field of
        ' the result they return.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' A missing layout context is replaced by whatever EnsureContext produces for Nothing, so
    ''' measuring still works outside a layout pass.
    ''' </summary>
    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' Preferred 640x320 and minimum 240x150 are fixed. The measured size does not depend on
        ' the title or the rule count, even though those changes request a layout refresh.
        Dim preferred As New SKSize(640.0F, 320.0F)
        Dim minimum As New SKSize(240.0F, 150.0F)
        ' The maximum width is capped at 980 and the height is unbounded. The size intent and
        ' context are applied by the resolver.
        Return DRAVOLIOSizeResolver.FromMeasured(preferred, minimum, New SKSize(980.0F, Single.PositiveInfinity), intent, resolvedContext, True, True)
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        ' Degenerate bounds are ignored. Painting into a rectangle one pixel wide or smaller would
        ' produce nothing useful.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return
        End If

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        _lastDpi = dpi

        ' Snapping can shrink the rectangle, so the size check is repeated after it.
        Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
            Return
        End If

        ' The plan supplies every size and visibility flag used below. It is resolved from the
        ' theme, the snapped bounds and the size intent against the plan's thresholds.
        Dim layoutPlan As DRAVOLIOFilterBuilderLayoutPlan = DRAVOLIOFilterBuilderLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIOFilterBuilderLayoutPlan.Thresholds))

        _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

        ' If padding consumes the card, the method returns after drawing the surface. The stored
        ' hit rectangles then keep their values from the previous frame.
        _contentRect = PixelSnap.SnapRect(Inset(bounds, layoutPlan.PaddingPx), dpi)
        If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then
            Return
        End If

        Dim isRtl As Boolean = DRAVOLIOFilterBuilderPolicy.ResolveRightToLeft()
        Dim accent As SKColor = DRAVOLIOFilterBuilderPolicy.ResolveAccentColor(ctx)
        ' Header, list and footer are drawn in this order. DrawHeader refreshes the button
        ' rectangles and DrawRuleList refreshes the toggle hits, row cache and scroll position
        ' that the input handlers read.
        DrawHeader(canvas, ctx, _contentRect, dpi, accent, isRtl, layoutPlan)
        DrawRuleList(canvas, ctx, _contentRect, dpi, accent, isRtl, layoutPlan)
        DrawFooter(canvas, ctx, _contentRect, dpi, accent, isRtl, layoutPlan)
    End Sub

    Private Sub DrawHeader(canvas As SKCanvas,
                           ctx As DRAVOLIOThemeContext,
                           content As SKRect,
                           dpi As Single,
                           accent As SKColor,
                           isRtl As Boolean,
                           plan As DRAVOLIOFilterBuilderLayoutPlan)
        ' Cleared before the visibility check, so a hidden header leaves no clickable buttons
        ' behind.
        _addRect = SKRect.Empty
        _removeRect = SKRect.Empty
        _clearRect = SKRect.Empty
        If plan Is Nothing OrElse Not plan.ShowHeader Then
            Return
        End If

        Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)

        Dim actionWidth As Single = plan.ActionButtonWidthPx
        Dim actionGap As Single = plan.ActionButtonGapPx
        ' The button height is capped by the plan and otherwise fills the header minus 2 dpi, but
        ' never below 18 dpi. At dpi 1 with a plan height of 28: a 30 px header gives 28, and a 24
        ' px header gives 22.
        Dim actionHeight As Single = Math.Min(plan.ActionButtonHeightPx, Math.Max(18.0F * dpi, headerRect.Height - 2.0F * dpi))
        ' Centers the buttons vertically in the header band.
        Dim actionTop As Single = headerRect.Top + (headerRect.Height - actionHeight) * 0.5F

        ' Right-to-left layouts lay the buttons out from the left edge as Add, Remove, Clear.
        ' Left-to-right layouts mirror this from the right edge.
        If isRtl Then
            _addRect = New SKRect(headerRect.Left, actionTop, headerRect.Left + actionWidth, actionTop + actionHeight)
            If plan.ShowRemoveAction Then
                _removeRect = New SKRect(_addRect.Right + actionGap, actionTop, _addRect.Right + actionGap + actionWidth, actionTop + actionHeight)
            End If
            If plan.ShowClearAction Then
                ' Clear sits after Remove when Remove is shown, otherwise directly after Add. For
                ' example, left-to-right with right edge 600, width 80 and gap 8: Add 520–600,
                ' Remove 432–512, Clear 344–424.
                Dim clearLeft As Single = If(_removeRect.Width > 1.0F, _removeRect.Right + actionGap, _addRect.Right + actionGap)
                _clearRect = New SKRect(clearLeft, actionTop, clearLeft + actionWidth, actionTop + actionHeight)
            End If
        Else
            _addRect = New SKRect(headerRect.Right - actionWidth, actionTop, headerRect.Right, actionTop + actionHeight)
            If plan.ShowRemoveAction Then
                _removeRect = New SKRect(_addRect.Left - actionGap - actionWidth, actionTop, _addRect.Left - actionGap, actionTop + actionHeight)
            End If
            If plan.ShowClearAction Then
                Dim clearRight As Single = If(_removeRect.Width > 1.0F, _removeRect.Left - actionGap, _addRect.Left - actionGap)
                _clearRect = New SKRect(clearRight - actionWidth, actionTop, clearRight, actionTop + actionHeight)
            End If
        End If

        If plan.ShowTitle Then
            If isRtl Then
                ' The title takes the space between the outermost visible button (plus the gap)
                ' and the opposite header edge.
                Dim titleLeft As Single = If(_clearRect.Width > 1.0F, _clearRect.Right + actionGap, If(_removeRect.Width > 1.0F, _removeRect.Right + actionGap, _addRect.Right + actionGap))
                Dim titleRect As New SKRect(titleLeft, headerRect.Top, headerRect.Right, headerRect.Bottom)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOFilterBuilderPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Right, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            Else
                Dim titleRight As Single = If(_clearRect.Width > 1.0F, _clearRect.Left - actionGap, If(_removeRect.Width > 1.0F, _removeRect.Left - actionGap, _addRect.Left - actionGap))
                Dim titleRect As New SKRect(headerRect.Left, headerRect.Top, titleRight, headerRect.Bottom)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOFilterBuilderPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            End If
        End If

        ' The enabled flags match the conditions in HitTestAction. Clear needs at least one rule,
        ' Remove needs a selection, and Add needs fewer than 64 rules.
        If _clearRect.Width > 1.0F Then
            DrawActionButton(canvas, ctx, _clearRect, dpi, "Clear", FilterAction.ClearRules, accent, _rules.Count > 0)
        End If

        If _removeRect.Width > 1.0F Then
            DrawActionButton(canvas, ctx, _removeRect, dpi, "Remove", FilterAction.RemoveRule, accent, _selectedRuleIndex >= 0)
        End If

        If _addRect.Width > 1.0F Then
            DrawActionButton(canvas, ctx, _addRect, dpi, "+ Add", FilterAction.AddRule, accent, _rules.Count < 64)
        End If
    End Sub

    Private Sub DrawActionButton(canvas As SKCanvas,
                                 ctx As DRAVOLIOThemeContext,
                                 rect As SKRect,
                                 dpi As Single,
                                 text As String,
                                 action As FilterAction,
                                 accent As SKColor,
                                 enabled As Boolean)
        If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
            Return
        End If

        ' Background alpha values: disabled 18, enabled 34, hovered 58, pressed 84. Hover tinting
        ' is suppressed while any button is pressed, and disabled buttons never tint.
        Dim bgAlpha As Byte = If(enabled, CByte(34), CByte(18))
        If enabled AndAlso _pressedAction = action Then
            bgAlpha = 84
        ElseIf enabled AndAlso _hoverAction = action AndAlso _pressedAction = FilterAction.None Then
            bgAlpha = 58
        End If

        Dim radius As Single = 12.0F * dpi

        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = accent.WithAlpha(bgAlpha)
        }
            canvas.DrawRoundRect(rect, radius, radius, fill)
        End Using

        Dim textColor As SKColor
        If Not enabled Then
            ' Disabled labels use the muted color at reduced alpha, in addition to the fainter
            ' background.
            textColor = DRAVOLIOFilterBuilderPolicy.ResolveMutedTextColor(ctx).WithAlpha(110)
        Else
            textColor = DRAVOLIOFilterBuilderPolicy.ResolvePrimaryTextColor(ctx)
        End If

        ' The 6 dpi inset keeps centered text clear of the rounded corners.
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, Inset(rect, 6.0F * dpi), dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, textColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    Private Sub DrawRuleList(canvas As SKCanvas,
                             ctx As DRAVOLIOThemeContext,
                             content As SKRect,
                             dpi As Single,
                             accent As SKColor,
                             isRtl As Boolean,
                             plan As DRAVOLIOFilterBuilderLayoutPlan)
        ' Cleared before the empty-list check, so an empty list leaves no toggle targets.
        _toggleHits.Clear()

        ' The list fills the band between header and footer, with one row gap on each side. It
        ' uses the plan's heights whether or not the header and footer are shown.
        Dim listTop As Single = content.Top + plan.HeaderHeightPx + plan.RowGapPx
        Dim listBottom As Single = content.Bottom - plan.FooterHeightPx - plan.RowGapPx
        _ruleListRect = New SKRect(content.Left, listTop, content.Right, listBottom)

        If _rules.Count = 0 Then
            ' When the list is empty the cached row metrics are not updated. HitTestRule returns
            ' -1 anyway because the list has no rules.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No filters added", _ruleListRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Label, DRAVOLIOFilterBuilderPolicy.ResolveMutedTextColor(ctx).WithAlpha(132), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            Return
        End If

        Dim rowHeight As Single = plan.RowHeightPx
        Dim rowGap As Single = plan.RowGapPx
        ' n rows take n*row + (n-1)*gap, so the fit count is floor((H+gap)/(row+gap)). That value
        ' is capped by the plan and kept at least 1. For example, H=200, row 38, gap 6 gives
        ' floor(206/44) = 4.
        Dim visibleRows As Integer = Math.Max(1, Math.Min(plan.MaxVisibleRows, CInt(Math.Floor((_ruleListRect.Height + rowGap) / (rowHeight + rowGap)))))
        ' Cached so HitTestRule can reproduce these row positions between frames.
        _lastRuleRowHeightPx = rowHeight
        _lastRuleGapPx = rowGap
        _lastRuleVisibleRows = visibleRows
        ' The scroll offset is recomputed from the selection, the current top and the count on
        ' every frame, so the selected row tends to stay on screen.
        _topRuleIndex = DRAVOLIOFilterBuilderPolicy.EnsureVisibleTopIndex(_selectedRuleIndex, _topRuleIndex, _rules.Count)

        ' Stops at the last rule, so a short tail leaves empty space instead of reading past the
        ' list.
        Dim maxIndex As Integer = Math.Min(_rules.Count - 1, _topRuleIndex + visibleRows - 1)
        For i As Integer = _topRuleIndex To maxIndex
            Dim row As Integer = i - _topRuleIndex
            Dim top As Single = _ruleListRect.Top + row * (rowHeight + rowGap)
            ' Rows are pixel-snapped for drawing only. HitTestRule rebuilds the unsnapped
            ' rectangles from the same formula.
            Dim rowRect As SKRect = PixelSnap.SnapRect(New SKRect(_ruleListRect.Left, top, _ruleListRect.Right, top + rowHeight), dpi)
            DrawRuleRow(canvas, ctx, rowRect, dpi, accent, isRtl, i, plan)
        Next
    End Sub

    Private Sub DrawRuleRow(canvas As SKCanvas,
                            ctx As DRAVOLIOThemeContext,
                            rect As SKRect,
                            dpi As Single,
                            accent As SKColor,
                            isRtl As Boolean,
                            index As Integer,
                            plan As DRAVOLIOFilterBuilderLayoutPlan)
        Dim selected As Boolean = (index = _selectedRuleIndex)
        Dim hovered As Boolean = (index = _hoverRuleIndex)
        Dim pressed As Boolean = (index = _pressedRuleIndex)

        ' Later assignments win, so the precedence is pressed (58) over hovered (36) over selected
        ' (82) over base (24). Hovering a selected row therefore lightens it.
        Dim fillAlpha As Byte = 24
        If selected Then fillAlpha = 82
        If hovered Then fillAlpha = 36
        If pressed Then fillAlpha = 58

        Dim radius As Single = plan.RowRadiusPx
        Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(fillAlpha)}
            canvas.DrawRoundRect(rect, radius, radius, fill)
        End Using

        ' The stroke is inset by half a dpi unit so the outline sits inside the fill's edge. The
        ' radius is reduced to match and kept at least 1.
        Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(54)}
            canvas.DrawRoundRect(Inset(rect, 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), stroke)
        End Using

        Dim rule As DRAVOLIOFilterRule = _rules(index)
        Dim inner As SKRect = Inset(rect, plan.RowInsetPx)

        Dim toggleText As String = If(rule.IsEnabled, "ON", "OFF")
        Dim toggleWidth As Single = plan.ToggleWidthPx
        Dim stepWidth As Single = plan.StepWidthPx

        Dim toggleRect As SKRect
        Dim stepRailRect As SKRect
        ' Right-to-left puts the toggle on the left and the step rail on the right; left-to-right
        ' mirrors this. The toggle is inset 3 dpi vertically and the rail 4 dpi.
        If isRtl Then
            toggleRect = PixelSnap.SnapRect(New SKRect(inner.Left, inner.Top + 3.0F * dpi, inner.Left + toggleWidth, inner.Bottom - 3.0F * dpi), dpi)
            stepRailRect = PixelSnap.SnapRect(New SKRect(inner.Right - stepWidth, inner.Top + 4.0F * dpi, inner.Right, inner.Bottom - 4.0F * dpi), dpi)
        Else
            stepRailRect = PixelSnap.SnapRect(New SKRect(inner.Left, inner.Top + 4.0F * dpi, inner.Left + stepWidth, inner.Bottom - 4.0F * dpi), dpi)
            toggleRect = PixelSnap.SnapRect(New SKRect(inner.Right - toggleWidth, inner.Top + 3.0F * dpi, inner.Right, inner.Bottom - 3.0F * dpi), dpi)
        End If

        ' The chip body spans the space between rail and toggle, with 8 dpi clearance on each
        ' side.
        Dim bodyRect As SKRect
        If isRtl Then
            bodyRect = New SKRect(toggleRect.Right + 8.0F * dpi, inner.Top, stepRailRect.Left - 8.0F * dpi, inner.Bottom)
        Else
            bodyRect = New SKRect(stepRailRect.Right + 8.0F * dpi, inner.Top, toggleRect.Left - 8.0F * dpi, inner.Bottom)
        End If

        Using railFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(If(selected, CByte(64), CByte(28)))}
            canvas.DrawRoundRect(stepRailRect, stepRailRect.Height * 0.5F, stepRailRect.Height * 0.5F, railFill)
        End Using

        ' The step number is the one-based absolute rule index, not the visible row. Scrolling
        ' therefore does not renumber rows.
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, (index + 1).ToString(System.Globalization.CultureInfo.CurrentCulture), stepRailRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOFilterBuilderPolicy.ResolveMutedTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

        ' The field chip is always attempted. The operator chip needs at least two chip slots in
        ' the plan, and the value chip needs three slots and an operator that takes a value.
        DrawConditionChip(canvas, ctx, BuildFieldChipText(rule), bodyRect, dpi, accent, 0, isRtl, plan)
        If plan.MaxConditionChips >= 2 Then
            DrawConditionChip(canvas, ctx, DRAVOLIOFilterBuilderPolicy.BuildOperatorCaption(rule.FilterOperator), bodyRect, dpi, accent, 1, isRtl, plan)
        End If
        If plan.MaxConditionChips >= 3 AndAlso DRAVOLIOFilterBuilderPolicy.OperatorUsesValue(rule.FilterOperator) Then
            DrawConditionChip(canvas, ctx, BuildValueChipText(rule), bodyRect, dpi, accent, 2, isRtl, plan)
        End If

        DrawToggle(canvas, ctx, toggleRect, dpi, accent, toggleText, rule.IsEnabled, index, plan)
        ' Hits are appended in drawing order, one per visible row, after the toggle is painted.
        ' The rectangle is the snapped one that was drawn.
        _toggleHits.Add(New RuleToggleHit(index, toggleRect))
    End Sub

    Private Sub DrawConditionChip(canvas As SKCanvas,
                                  ctx As DRAVOLIOThemeContext,
                                  text As String,
                                  availableRect As SKRect,
                                  dpi As Single,
                                  accent As SKColor,
                                  order As Integer,
                                  isRtl As Boolean,
                                  plan As DRAVOLIOFilterBuilderLayoutPlan)
        If availableRect.Width <= 1.0F OrElse availableRect.Height <= 1.0F Then
            Return
        End If

        Dim chipGap As Single = plan.ChipGapPx
        ' Each slot width is a dpi cap or a share of the body, whichever is smaller: 50%, 32% and
        ' 38%. The shares add up to 120% before gaps, so narrow bodies cannot hold every chip.
        Dim widths As Single() = New Single() {Math.Min(120.0F * dpi, availableRect.Width * 0.5F), Math.Min(92.0F * dpi, availableRect.Width * 0.32F), Math.Min(160.0F * dpi, availableRect.Width * 0.38F)}
        Dim chipLeft As Single
        ' A chip's edge is found by summing the widths and gaps of the chips before it.
        ' Right-to-left counts inward from the right edge, and left-to-right from the left.
        If isRtl Then
            chipLeft = availableRect.Right
            For i As Integer = 0 To order
                chipLeft -= widths(i)
                If i < order Then chipLeft -= chipGap
            Next
        Else
            chipLeft = availableRect.Left
            For i As Integer = 0 To order - 1
                chipLeft += widths(i) + chipGap
            Next
        End If

        Dim chipRect As SKRect = PixelSnap.SnapRect(New SKRect(chipLeft, availableRect.Top + 4.0F * dpi, chipLeft + widths(order), availableRect.Bottom - 4.0F * dpi), dpi)
        ' A chip that would cross the body edge is dropped rather than clipped. For example, at
        ' dpi 1 with a 200-wide body and a 6 gap, chips sit at 0–100 and 106–170, and the value
        ' chip at 176–252 is skipped.
        If chipRect.Left < availableRect.Left OrElse chipRect.Right > availableRect.Right Then
            Return
        End If

        ' Each later chip is slightly more opaque: alpha 24, 32 and 40 for orders 0, 1 and 2.
        Using chipFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(CByte(24 + order * 8))}
            canvas.DrawRoundRect(chipRect, chipRect.Height * 0.5F, chipRect.Height * 0.5F, chipFill)
        End Using
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, InsetHorizontal(chipRect, 8.0F * dpi), dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, DRAVOLIOFilterBuilderPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    Private Sub DrawToggle(canvas As SKCanvas,
                           ctx As DRAVOLIOThemeContext,
                           rect As SKRect,
                           dpi As Single,
                           accent As SKColor,
                           text As String,
                           enabledRule As Boolean,
                           index As Integer,
                           plan As DRAVOLIOFilterBuilderLayoutPlan)
        ' Hover adds 18 and press adds 32 on top of the enabled (58) or disabled (22) base, and
        ' both can apply at once: 58+18+32 = 108. The arithmetic is done in Integer and capped at
        ' 255 before converting back to Byte.
        Dim fillAlpha As Byte = If(enabledRule, CByte(58), CByte(22))
        If index = _hoverToggleRuleIndex Then fillAlpha = CByte(Math.Min(255, CInt(fillAlpha) + 18))
        If index = _pressedToggleRuleIndex Then fillAlpha = CByte(Math.Min(255, CInt(fillAlpha) + 32))

        Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(fillAlpha)}
            canvas.DrawRoundRect(rect, rect.Height * 0.5F, rect.Height * 0.5F, fill)
        End Using

        ' The knob fills the height minus 8 dpi, never below 4 dpi. It is pinned 4 dpi from the
        ' right edge when the rule is on and from the left edge when it is off.
        Dim knobSize As Single = Math.Max(4.0F * dpi, rect.Height - 8.0F * dpi)
        Dim knobLeft As Single
        If enabledRule Then
            knobLeft = rect.Right - knobSize - 4.0F * dpi
        Else
            knobLeft = rect.Left + 4.0F * dpi
        End If
        Dim knobRect As New SKRect(knobLeft, rect.MidY - knobSize * 0.5F, knobLeft + knobSize, rect.MidY + knobSize * 0.5F)

        Using knobFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(190)}
            canvas.DrawOval(knobRect, knobFill)
        End Using

        ' A missing plan defaults to showing the ON/OFF text.
        If plan Is Nothing OrElse plan.ShowToggleText Then
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, rect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOFilterBuilderPolicy.ResolveMutedTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End If
    End Sub

    Private Shared Function BuildFieldChipText(rule As DRAVOLIOFilterRule) As String
        If rule Is Nothing Then
            ' Placeholder shown when there is no rule object.
            Return "Field"
        End If

        Return DRAVOLIOFilterBuilderPolicy.NormalizeFieldName(rule.FieldName)
    End Function

    Private Shared Function BuildValueChipText(rule As DRAVOLIOFilterRule) As String
        If rule Is Nothing Then
            Return "Value"
        End If

        Dim valueText As String = DRAVOLIOFilterBuilderPolicy.NormalizeValueText(rule.ValueText)
        ' An empty normalized value also shows the placeholder, so the chip never renders blank.
        If valueText.Length = 0 Then
            Return "Value"
        End If
        Return valueText
    End Function

    Private Sub DrawFooter(canvas As SKCanvas,
                           ctx As DRAVOLIOThemeContext,
                           content As SKRect,
                           dpi As Single,
                           accent As SKColor,
                           isRtl As Boolean,
                           plan As DRAVOLIOFilterBuilderLayoutPlan)
        If plan Is Nothing OrElse Not plan.ShowFooter Then
            Return
        End If

        ' The footer is a band of FooterHeightPx at the bottom of the content rectangle, with a
        ' muted divider along its top edge.
        Dim footerRect As New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)

        Using divider As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi)}
            divider.Color = DRAVOLIOFilterBuilderPolicy.ResolveMutedTextColor(ctx).WithAlpha(46)
            canvas.DrawLine(footerRect.Left, footerRect.Top, footerRect.Right, footerRect.Top, divider)
        End Using

        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, footerRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, DRAVOLIOFilterBuilderPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub


    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        ' Hit priority is toggle, then header action, then rule row. A lower tier is only tested
        ' when every higher one missed, so at most one hover kind is set.
        Dim toggleHit As RuleToggleHit = HitTestToggle(ptPx)
        Dim toggleIndex As Integer = If(toggleHit Is Nothing, -1, toggleHit.RuleIndex)
        Dim feature As FilterAction = If(toggleIndex >= 0, FilterAction.None, HitTestAction(ptPx))
        Dim ruleIndex As Integer = If(feature = FilterAction.None AndAlso toggleIndex < 0, HitTestRule(ptPx), -1)
        ' Repainting is skipped when the pointer stays on the same target, which avoids a redraw
        ' on every mouse move.
        If feature = _hoverAction AndAlso ruleIndex = _hoverRuleIndex AndAlso toggleIndex = _hoverToggleRuleIndex Then
            Return
        End If

        _hoverAction = feature
        _hoverRuleIndex = ruleIndex
        _hoverToggleRuleIndex = toggleIndex
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        ' Only the left button is handled; other buttons are reported as not consumed.
        If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then
            Return False
        End If

        Dim toggleHit As RuleToggleHit = HitTestToggle(ptPx)
        ' The press uses the same priority as hover. HitTestAction ignores disabled buttons, so a
        ' press on one can fall through to the row test.
        _pressedToggleRuleIndex = If(toggleHit Is Nothing, -1, toggleHit.RuleIndex)
        _pressedAction = If(_pressedToggleRuleIndex >= 0, FilterAction.None, HitTestAction(ptPx))
        _pressedRuleIndex = If(_pressedAction = FilterAction.None AndAlso _pressedToggleRuleIndex < 0, HitTestRule(ptPx), -1)
        If _pressedToggleRuleIndex >= 0 OrElse _pressedAction <> FilterAction.None OrElse _pressedRuleIndex >= 0 Then
            InvalidateVisual()
            Return True
        End If

        ' A press on blank content is still reported as handled, while presses outside the content
        ' rectangle are not.
        Return _contentRect.Contains(ptPx.X, ptPx.Y)
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then
            Return False
        End If

        ' The pressed state is copied and cleared before any action runs. The repaint then shows
        ' the released look, and the action sees no stale press.
        Dim pressedAction As FilterAction = _pressedAction
        Dim pressedRuleIndex As Integer = _pressedRuleIndex
        Dim pressedToggleRuleIndex As Integer = _pressedToggleRuleIndex
        _pressedAction = FilterAction.None
        _pressedRuleIndex = -1
        _pressedToggleRuleIndex = -1

        Dim releasedToggleHit As RuleToggleHit = HitTestToggle(ptPx)
        ' A toggle flips only if the release lands on the same rule's toggle. This uses the hit
        ' list from the most recent paint.
        If pressedToggleRuleIndex >= 0 AndAlso releasedToggleHit IsNot Nothing AndAlso releasedToggleHit.RuleIndex = pressedToggleRuleIndex Then
            ToggleRuleEnabled(pressedToggleRuleIndex)
            Return True
        End If

        ' The action is re-tested at release, so a button that became disabled meanwhile, or a
        ' drag onto another button, does nothing.
        If pressedAction <> FilterAction.None AndAlso pressedAction = HitTestAction(ptPx) Then
            ApplyAction(pressedAction)
            InvalidateVisual()
            Return True
        End If

        ' A row is selected only when press and release land on the same row index.
        If pressedRuleIndex >= 0 AndAlso pressedRuleIndex = HitTestRule(ptPx) Then
            SetSelectedRuleIndex(pressedRuleIndex, shouldRaiseEvent:=True)
            InvalidateVisual()
            Return True
        End If

        ' The release is still consumed when the pointer left its target, so the cleared pressed
        ' look gets repainted.
        If pressedAction <> FilterAction.None OrElse pressedRuleIndex >= 0 OrElse pressedToggleRuleIndex >= 0 Then
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        ' Leaving and cancelling clear both hover and press state.
        ResetPointerState()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        ResetPointerState()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        ' Losing focus clears only the pressed state; hover tinting is kept.
        _pressedAction = FilterAction.None
        _pressedRuleIndex = -1
        _pressedToggleRuleIndex = -1
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
        If Not Enabled Then
            Return False
        End If

        Select Case keyCode
            Case System.Windows.Forms.Keys.Up
                ' From no selection (-1) this selects index 0. At index 0 it stays at 0, and
                ' SetSelectedRuleIndex then raises no event.
                SetSelectedRuleIndex(Math.Max(0, _selectedRuleIndex - 1), shouldRaiseEvent:=True)
                Return True
            Case System.Windows.Forms.Keys.Down
                ' Capped at the last index. With no rules the target is 0, and ClampIndex decides
                ' what that means for an empty list.
                SetSelectedRuleIndex(Math.Min(Math.Max(0, _rules.Count - 1), _selectedRuleIndex + 1), shouldRaiseEvent:=True)
                Return True
            ' Keyboard add and remove go through ApplyAction, so they obey the same 64-rule cap
            ' and selection rule as the buttons. The key is consumed even when nothing changes.
            Case System.Windows.Forms.Keys.Add, System.Windows.Forms.Keys.Insert
                ApplyAction(FilterAction.AddRule)
                Return True
            Case System.Windows.Forms.Keys.Delete, System.Windows.Forms.Keys.Back
                ApplyAction(FilterAction.RemoveRule)
                Return True
            Case System.Windows.Forms.Keys.Home
                SetSelectedRuleIndex(If(_rules.Count > 0, 0, -1), shouldRaiseEvent:=True)
                Return True
            Case System.Windows.Forms.Keys.End
                ' Yields -1 when the list is empty, which clears the selection.
                SetSelectedRuleIndex(_rules.Count - 1, shouldRaiseEvent:=True)
                Return True
            Case Else
                Return False
        End Select
    End Function



    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
    End Function


    Private Sub SetRulesInternal(rules As IEnumerable(Of DRAVOLIOFilterRule), shouldRaiseEvents As Boolean)
        ' The list is replaced in place so that the Rules wrappers handed out earlier see the new
        ' contents.
        _rules.Clear()
        _rules.AddRange(DRAVOLIOFilterBuilderPolicy.CloneRules(rules))
        NormalizeSelectionAfterRuleChange()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilterBuilder.SetRules")
        InvalidateVisual()
        If shouldRaiseEvents Then
            RaiseRulesChangedSafe()
            RaiseSelectedRuleChangedSafe()
        End If
    End Sub

    Private Sub SetSelectedRuleIndex(value As Integer, shouldRaiseEvent As Boolean)
        ' Clamped before comparing. An out-of-range request that clamps to the current index is a
        ' no-op and raises no event.
        Dim nextIndex As Integer = DRAVOLIOFilterBuilderPolicy.ClampIndex(value, _rules.Count)
        If _selectedRuleIndex = nextIndex Then
            Return
        End If

        _selectedRuleIndex = nextIndex
        ' The scroll offset is updated right away so the newly selected rule is taken into account
        ' before the next paint.
        _topRuleIndex = DRAVOLIOFilterBuilderPolicy.EnsureVisibleTopIndex(_selectedRuleIndex, _topRuleIndex, _rules.Count)
        InvalidateVisual()
        If shouldRaiseEvent Then
            RaiseSelectedRuleChangedSafe()
        End If
    End Sub

    Private Sub NormalizeSelectionAfterRuleChange()
        _selectedRuleIndex = DRAVOLIOFilterBuilderPolicy.ClampIndex(_selectedRuleIndex, _rules.Count)
        ' A missing selection is promoted to the first rule whenever rules exist, so a non-empty
        ' list always ends up with a selection here.
        If _selectedRuleIndex < 0 AndAlso _rules.Count > 0 Then
            _selectedRuleIndex = 0
        End If
        _topRuleIndex = DRAVOLIOFilterBuilderPolicy.EnsureVisibleTopIndex(_selectedRuleIndex, _topRuleIndex, _rules.Count)
    End Sub

    Private Sub ApplyAction(action As FilterAction)
        Select Case action
            Case FilterAction.AddRule
                ' Every header-driven add inserts the same default rule. It goes through the
                ' public AddRule, so the cap, selection and RulesChanged behave the same as for
                ' API callers.
                AddRule("Field", DRAVOLIOFilterOperator.Contains, "Value")
            Case FilterAction.RemoveRule
                RemoveSelectedRule()
            Case FilterAction.ClearRules
                ClearRules()
        End Select
    End Sub

    Private Function HitTestToggle(pt As SKPoint) As RuleToggleHit
        ' Returns the first matching hit. Toggle rectangles of different rows do not overlap, so
        ' order matters only in principle.
        For Each hit As RuleToggleHit In _toggleHits
            If hit Is Nothing Then
                Continue For
            End If
            If hit.RectPx.Contains(pt.X, pt.Y) Then
                Return hit
            End If
        Next

        Return Nothing
    End Function

    Private Sub ToggleRuleEnabled(index As Integer)
        If index < 0 OrElse index >= _rules.Count Then
            Return
        End If

        ' The stored rule is mutated in place, which changes the rule instance seen by anyone
        ' holding it through Rules.
        _rules(index).IsEnabled = Not _rules(index).IsEnabled
        ' The toggled rule becomes selected without raising SelectedRuleChanged; only RulesChanged
        ' fires.
        SetSelectedRuleIndex(index, shouldRaiseEvent:=False)
        InvalidateVisual()
        RaiseRulesChangedSafe()
    End Sub

    Private Function HitTestAction(pt As SKPoint) As FilterAction
        ' Each button reports a hit only under the condition that also draws it enabled, so
        ' disabled buttons act as empty space.
        If _addRect.Contains(pt.X, pt.Y) AndAlso _rules.Count < 64 Then
            Return FilterAction.AddRule
        End If
        If _removeRect.Contains(pt.X, pt.Y) AndAlso _selectedRuleIndex >= 0 Then
            Return FilterAction.RemoveRule
        End If
        If _clearRect.Contains(pt.X, pt.Y) AndAlso _rules.Count > 0 Then
            Return FilterAction.ClearRules
        End If
        Return FilterAction.None
    End Function

    Private Function HitTestRule(pt As SKPoint) As Integer
        ' Points outside the list band, including the row gaps handled below, return -1.
        If _rules.Count = 0 OrElse Not _ruleListRect.Contains(pt.X, pt.Y) Then
            Return -1
        End If

        Dim rowHeight As Single = Math.Max(1.0F, _lastRuleRowHeightPx)
        Dim rowGap As Single = Math.Max(0.0F, _lastRuleGapPx)
        ' The loop is limited to visible rows and to rules remaining below the top. For example,
        ' with 4 visible rows, 10 rules and top 8, the limit is min(3, 1), so only rows 0–1 (rules
        ' 8 and 9) are tested.
        Dim maxVisibleRows As Integer = Math.Min(_lastRuleVisibleRows - 1, _rules.Count - _topRuleIndex - 1)
        For row As Integer = 0 To maxVisibleRows
            Dim top As Single = _ruleListRect.Top + row * (rowHeight + rowGap)
            Dim rowRect As New SKRect(_ruleListRect.Left, top, _ruleListRect.Right, top + rowHeight)
            If rowRect.Contains(pt.X, pt.Y) Then
                Return _topRuleIndex + row
            End If
        Next
        Return -1
    End Function

    Private Sub ResetPointerState()
        ' Returns early when nothing is set, so repeated leave or cancel events do not trigger
        ' repaints.
        If _hoverAction = FilterAction.None AndAlso _pressedAction = FilterAction.None AndAlso _hoverRuleIndex < 0 AndAlso _pressedRuleIndex < 0 AndAlso _hoverToggleRuleIndex < 0 AndAlso _pressedToggleRuleIndex < 0 Then
            Return
        End If

        _hoverAction = FilterAction.None
        _pressedAction = FilterAction.None
        _hoverRuleIndex = -1
        _pressedRuleIndex = -1
        _hoverToggleRuleIndex = -1
        _pressedToggleRuleIndex = -1
        InvalidateVisual()
    End Sub


    ''' <summary>
    ''' The inset is not clamped. An inset larger than half the width or height yields an inverted
    ''' rectangle, which the width checks in several callers then skip.
    ''' </summary>
    Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
        Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
    End Function

    Private Shared Function InsetHorizontal(rect As SKRect, insetPx As Single) As SKRect
        Return New SKRect(rect.Left + insetPx, rect.Top, rect.Right - insetPx, rect.Bottom)
    End Function

    Private Sub RaiseRulesChangedSafe()
        ' Handler exceptions are passed to SwallowInputBoundary rather than propagated. Any rule
        ' or selection change made before the raise remains in effect.
        Try
            RaiseEvent RulesChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFilterBuilder.RulesChanged", "RaiseRulesChangedSafe")
        End Try
    End Sub

    Private Sub RaiseSelectedRuleChangedSafe()
        Try
            RaiseEvent SelectedRuleChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFilterBuilder.SelectedRuleChanged", "RaiseSelectedRuleChangedSafe")
        End Try
    End Sub

    ''' <summary>
    ''' Pairs a rule index with the snapped toggle rectangle drawn for it in the last frame.
    ''' </summary>
    Private NotInheritable Class RuleToggleHit
        Friend Sub New(index As Integer, rect As SKRect)
            RuleIndex = index
            RectPx = rect
        End Sub

        Friend ReadOnly Property RuleIndex As Integer
        Friend ReadOnly Property RectPx As SKRect
    End Class


End Class
End Namespace
