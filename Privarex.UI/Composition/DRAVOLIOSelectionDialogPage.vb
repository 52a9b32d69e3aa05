' Assembles a selection dialog page as a single vertical stack of title, description, toolbar,
' content and actions sections, and provides helpers that build those pieces. Create does the
' stacking, and FromText turns strings into title and description labels before calling Create.
' Content, ToolbarRow and ActionsRow build nodes that fit Create's content, toolbar and actions
' arguments. The useDefaultVisualPolish flag chooses between margins and padding taken from
' DRAVOLIOCompositionPageSizeTokens and zero or caller-supplied values. Content can be capped to a
' fixed width or wrapped in a vertical scroll node.
Option Explicit On
Option Strict On
Option Infer off

Imports System.ComponentModel
Imports System.Globalization
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Composition
    ''' <summary>
    ''' Internal composition preset for selection dialog pages.
    ''' This keeps dialog-specific layout out of DRAVOLIOComposition while still
    ''' producing the normal DRAVOLIOLayoutItem tree.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSelectionDialogPage
        ''' <summary>
        ''' Gap between stacked page sections; Create runs the spacing through SafeSpacing before
        ''' using it.
        ''' </summary>
        Private Const DEFAULT_SPACING As Single = 12.0F
        ''' <summary>
        ''' Default gap between toolbar controls in ToolbarRow.
        ''' </summary>
        Private Const DEFAULT_TOOLBAR_SPACING As Single = 10.0F
        ''' <summary>
        ''' Default gap for both ActionsRow overloads, forwarded to DRAVOLIOPage.ActionsRow.
        ''' </summary>
        Private Const DEFAULT_ACTIONS_SPACING As Single = 10.0F
        ''' <summary>
        ''' Default for maxContentWidth. WrapMaxContentWidth caps the content only when
        ''' IsFinitePositive accepts the value; otherwise it returns the content unwrapped.
        ''' </summary>
        Private Const DEFAULT_MAX_CONTENT_WIDTH As Single = 0.0F

        ''' <summary>
        ''' The constructor is private because every member is Shared and no instance is needed.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Adds the sections that are present in the fixed order title, description, toolbar,
        ''' content, actions, and skips any passed as Nothing. A call with every section Nothing
        ''' yields an empty vertical stack that still carries spacing and padding. Each slot uses a
        ''' fixed key string, so two pages built here give their matching slots the same keys.
        ''' </summary>
        Friend Shared Function Create(Optional title As DRAVOLIOControlBase = Nothing,
                                      Optional description As DRAVOLIOControlBase = Nothing,
                                      Optional toolbar As IMASLayoutNode = Nothing,
                                      Optional content As IMASLayoutNode = Nothing,
                                      Optional actions As IMASLayoutNode = Nothing,
                                      Optional spacing As Single = DEFAULT_SPACING,
                                      Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                      Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                      Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                      Optional toolbarHeight As DRAVOLIOSizePolicy = Nothing,
                                      Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
                                      Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                      Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                      Optional maxContentWidth As Single = DEFAULT_MAX_CONTENT_WIDTH,
                                      Optional scrollEnabled As Boolean = False,
                                      Optional scrollKey As String = "",
                                      Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            If title IsNot Nothing Then
                ' Title and description span the full width and size their height to their content
                ' unless a height policy is given; the controls are added as Borrowed.
                items.Add(DRAVOLIOComposition.Item(
                    title,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveTitleMargin(useDefaultVisualPolish),
                    "DRAVOLIOSelectionDialogPage.Title",
                    DRAVOLIOLayoutControlOwnership.Borrowed))
            End If

            If description IsNot Nothing Then
                items.Add(DRAVOLIOComposition.Item(
                    description,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveDescriptionMargin(useDefaultVisualPolish),
                    "DRAVOLIOSelectionDialogPage.Description",
                    DRAVOLIOLayoutControlOwnership.Borrowed))
            End If

            If toolbar IsNot Nothing Then
                items.Add(DRAVOLIOComposition.NodeItem(
                    toolbar,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    If(toolbarHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveToolbarMargin(useDefaultVisualPolish),
                    "DRAVOLIOSelectionDialogPage.Toolbar"))
            End If

            ' Content is the one section whose height defaults to filling the remaining space. It
            ' never gets a polish margin, so its distance from neighbours comes from the stack
            ' spacing and their own margins.
            If content IsNot Nothing Then
                Dim contentSlot As IMASLayoutNode = WrapContentSlot(
                    content,
                    maxContentWidth,
                    scrollEnabled,
                    scrollKey)

                ' The slot key stays the same whether or not the content was wrapped for width or
                ' scrolling; a scroll node carries its own separate key.
                items.Add(DRAVOLIOComposition.NodeItem(
                    contentSlot,
                    DRAVOLIOSizePolicy.Fill(1.0F),
                    If(contentHeight, DRAVOLIOSizePolicy.Fill(1.0F)),
                    DRAVOLIOLayoutAlignment.Stretch,
                    New DRAVOLIOLayoutThickness(),
                    "DRAVOLIOSelectionDialogPage.Content"))
            End If

            ' By default, actions keep their natural width and are aligned to the End of the
            ' stack's cross axis instead of being stretched.
            If actions IsNot Nothing Then
                items.Add(DRAVOLIOComposition.NodeItem(
                    actions,
                    If(actionsWidth, DRAVOLIOSizePolicy.Auto()),
                    If(actionsHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.End,
                    ResolveActionsMargin(useDefaultVisualPolish),
                    "DRAVOLIOSelectionDialogPage.Actions"))
            End If

            ' Spacing is sanitized by SafeSpacing. The page padding falls back to the token
            ' padding only when polish is on and the given padding counts as empty.
            Return DRAVOLIOComposition.Vertical(
                items.ToArray(),
                SafeSpacing(spacing),
                ResolvePagePadding(padding, useDefaultVisualPolish),
                DRAVOLIOLayoutAlignment.Stretch)
        End Function

        ''' <summary>
        ''' String-based entry point to Create. Empty or whitespace-only text produces no label at
        ''' all, so that section is left out rather than shown blank; every other argument passes
        ''' through unchanged.
        ''' </summary>
        Friend Shared Function FromText(Optional titleText As String = "",
                                        Optional descriptionText As String = "",
                                        Optional toolbar As IMASLayoutNode = Nothing,
                                        Optional content As IMASLayoutNode = Nothing,
                                        Optional actions As IMASLayoutNode = Nothing,
                                        Optional spacing As Single = DEFAULT_SPACING,
                                        Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
                                        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
                                        Optional toolbarHeight As DRAVOLIOSizePolicy = Nothing,
                                        Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
                                        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
                                        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
                                        Optional maxContentWidth As Single = DEFAULT_MAX_CONTENT_WIDTH,
                                        Optional scrollEnabled As Boolean = False,
                                        Optional scrollKey As String = "",
                                        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            Dim titleControl As DRAVOLIOLabel = Nothing
            Dim descriptionControl As DRAVOLIOLabel = Nothing

            If Not String.IsNullOrWhiteSpace(titleText) Then
                ' Labels made here are flagged CompositionLifetimeOwnedInternal, a flag Create
                ' does not set on caller-supplied controls.
                titleControl = CreateTitleLabel(titleText)
            End If

            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                descriptionControl = CreateDescriptionLabel(descriptionText)
            End If

            Return Create(
                titleControl,
                descriptionControl,
                toolbar,
                content,
                actions,
                spacing,
                padding,
                titleHeight,
                descriptionHeight,
                toolbarHeight,
                contentHeight,
                actionsWidth,
                actionsHeight,
                maxContentWidth,
                scrollEnabled,
                scrollKey,
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Wraps a single control into a node suitable for Create's content argument. A Nothing
        ''' control returns Nothing, which Create then treats as having no content section. Width
        ''' and height default to Fill(1), the stack has zero spacing and no padding, and a Nothing
        ''' key becomes empty; the margin is passed as given.
        ''' </summary>
        Friend Shared Function Content(control As DRAVOLIOControlBase,
                                        Optional width As DRAVOLIOSizePolicy = Nothing,
                                        Optional height As DRAVOLIOSizePolicy = Nothing,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "") As IMASLayoutNode
            If control Is Nothing Then
                Return Nothing
            End If

            Return DRAVOLIOComposition.Vertical(
                New DRAVOLIOLayoutItem() {
                    DRAVOLIOComposition.Item(
                        control,
                        If(width, DRAVOLIOSizePolicy.Fill(1.0F)),
                        If(height, DRAVOLIOSizePolicy.Fill(1.0F)),
                        DRAVOLIOLayoutAlignment.Stretch,
                        margin,
                        If(key, String.Empty),
                        DRAVOLIOLayoutControlOwnership.Borrowed)},
                0.0F,
                DRAVOLIOLayoutThickness.None(),
                DRAVOLIOLayoutAlignment.Stretch)
        End Function

        ''' <summary>
        ''' Creates a horizontal toolbar row for selection mode/search/sort/filter/options controls.
        ''' </summary>
        Friend Shared Function ToolbarRow(controls As IEnumerable(Of DRAVOLIOControlBase),
                                          Optional spacing As Single = DEFAULT_TOOLBAR_SPACING,
                                          Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                          Optional key As String = "",
                                          Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' Each non-Nothing control is added at Auto size, centered on the row's cross axis,
            ' with zero margin and Borrowed ownership.
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            If controls IsNot Nothing Then
                Dim index As Integer = 0

                For Each control As DRAVOLIOControlBase In controls
                    If control IsNot Nothing Then
                        ' Keys count only non-Nothing controls, so they have no gaps: with key
                        ' "search" and controls a, Nothing, b, the items get "search.0" and
                        ' "search.1". An empty or Nothing key gives every item an empty key.
                        Dim itemKey As String = If(
                            String.IsNullOrEmpty(key),
                            String.Empty,
                            key & "." & index.ToString(CultureInfo.InvariantCulture))

                        items.Add(
                            DRAVOLIOComposition.Item(
                                control,
                                DRAVOLIOSizePolicy.Auto(),
                                DRAVOLIOSizePolicy.Auto(),
                                DRAVOLIOLayoutAlignment.Center,
                                New DRAVOLIOLayoutThickness(),
                                itemKey,
                                DRAVOLIOLayoutControlOwnership.Borrowed))

                        index += 1
                    End If
                Next
            End If

            ' With polish on, an empty padding becomes DRAVOLIOLayoutThickness.None(). With polish off,
            ' the padding argument is passed through unchanged, including Nothing.
            Return DRAVOLIOComposition.Horizontal(
                items.ToArray(),
                SafeSpacing(spacing),
                ResolveToolbarPadding(padding, useDefaultVisualPolish),
                DRAVOLIOLayoutAlignment.Center)
        End Function

        ''' <summary>
        ''' Creates a common right-aligned action row. The primary button is placed last.
        ''' </summary>
        Friend Shared Function ActionsRow(primary As DRAVOLIOControlBase,
                                          Optional secondary As DRAVOLIOControlBase = Nothing,
                                          Optional spacing As Single = DEFAULT_ACTIONS_SPACING,
                                          Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                          Optional key As String = "",
                                          Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' Forwards to DRAVOLIOPage.ActionsRow. The only thing this overload contributes is this
            ' class's DEFAULT_ACTIONS_SPACING as the default.
            Return DRAVOLIOPage.ActionsRow(
                primary,
                secondary,
                spacing,
                padding,
                key,
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Creates a common right-aligned action row from an actions collection.
        ''' </summary>
        Friend Shared Function ActionsRow(controls As IEnumerable(Of DRAVOLIOControlBase),
                                          Optional spacing As Single = DEFAULT_ACTIONS_SPACING,
                                          Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                          Optional key As String = "",
                                          Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' Collection form of ActionsRow; like the single-button overload, it only forwards to
            ' DRAVOLIOPage.ActionsRow, with this class's default spacing.
            Return DRAVOLIOPage.ActionsRow(
                controls,
                spacing,
                padding,
                key,
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Builds a heading label with primary text that wraps over several lines. FromText calls
        ''' this only for non-blank text, so the Nothing fallback is not reached from there.
        ''' </summary>
        Private Shared Function CreateTitleLabel(text As String) As DRAVOLIOLabel
            Return New DRAVOLIOLabel(If(text, String.Empty)) With {
                .LabelVariant = DRAVOLIOLabelVariant.Heading,
                .TextRole = DRAVOLIOLabelTextRole.Primary,
                .HorizontalAlignment = DRAVOLIOHorizontalAlignment.Left,
                .VerticalAlignment = DRAVOLIOVerticalAlignment.Center,
                .MultiLine = True,
                .WordWrap = True,
                .CompositionLifetimeOwnedInternal = True
            }
        End Function

        ''' <summary>
        ''' Body-text, secondary-role counterpart of CreateTitleLabel, with the same wrapping and
        ''' ownership flag.
        ''' </summary>
        Private Shared Function CreateDescriptionLabel(text As String) As DRAVOLIOLabel
            Return New DRAVOLIOLabel(If(text, String.Empty)) With {
                .LabelVariant = DRAVOLIOLabelVariant.Body,
                .TextRole = DRAVOLIOLabelTextRole.Secondary,
                .HorizontalAlignment = DRAVOLIOHorizontalAlignment.Left,
                .VerticalAlignment = DRAVOLIOVerticalAlignment.Center,
                .MultiLine = True,
                .WordWrap = True,
                .CompositionLifetimeOwnedInternal = True
            }
        End Function

        ''' <summary>
        ''' With polish on, an empty page padding is replaced by the selection-dialog token padding
        ''' and any non-empty padding is kept. With polish off, the argument is returned unchanged
        ''' even when it is empty.
        ''' </summary>
        Private Shared Function ResolvePagePadding(value As DRAVOLIOLayoutThickness,
                                                   useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionPageSizeTokens.SelectionDialogPagePadding()
            End If

            Return value
        End Function

        Private Shared Function ResolveToolbarPadding(value As DRAVOLIOLayoutThickness,
                                                      useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return value
        End Function

        ''' <summary>
        ''' All four margin resolvers share one rule: polish off gives
        ''' DRAVOLIOLayoutThickness.None(), and polish on gives the matching selection-dialog token
        ''' margin. Create offers no parameter for callers to pass their own section margins.
        ''' </summary>
        Private Shared Function ResolveTitleMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.SelectionDialogTitleMargin()
        End Function

        Private Shared Function ResolveDescriptionMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.SelectionDialogDescriptionMargin()
        End Function

        Private Shared Function ResolveToolbarMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.SelectionDialogToolbarMargin()
        End Function

        Private Shared Function ResolveActionsMargin(useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If Not useDefaultVisualPolish Then
                Return DRAVOLIOLayoutThickness.None()
            End If

            Return DRAVOLIOCompositionPageSizeTokens.SelectionDialogActionsMargin()
        End Function

        ''' <summary>
        ''' Chooses between scrolling and width capping. With scrolling on, maxContentWidth goes to
        ''' the scroll node itself instead of through WrapMaxContentWidth, and the scroll node gets
        ''' no padding.
        ''' </summary>
        Private Shared Function WrapContentSlot(node As IMASLayoutNode,
                                                maxContentWidth As Single,
                                                scrollEnabled As Boolean,
                                                scrollKey As String) As IMASLayoutNode
            If node Is Nothing Then
                Return Nothing
            End If

            ' A blank scroll key falls back to "DRAVOLIOSelectionDialogPage.Scroll". Scrolling pages
            ' created without a key therefore all share that key.
            If scrollEnabled Then
                Return New DRAVOLIOVerticalScrollLayoutNode(
                    node,
                    NormalizeScrollKey(scrollKey),
                    maxContentWidth,
                    DRAVOLIOLayoutThickness.None())
            End If

            Return WrapMaxContentWidth(node, maxContentWidth)
        End Function

        ''' <summary>
        ''' Caps the content width by placing the node, centered, in a zero-spacing vertical wrapper
        ''' with a Fixed width and a Fill height. Example: a maxContentWidth of 640 gives a 640-wide
        ''' slot aligned to the center. A value that IsFinitePositive rejects returns the node as
        ''' is.
        ''' </summary>
        Private Shared Function WrapMaxContentWidth(node As IMASLayoutNode,
                                                    maxContentWidth As Single) As IMASLayoutNode
            If node Is Nothing Then
                Return Nothing
            End If

            If Not IsFinitePositive(maxContentWidth) Then
                Return node
            End If

            Return DRAVOLIOComposition.Vertical(
                New DRAVOLIOLayoutItem() {
                    DRAVOLIOComposition.NodeItem(
                        node,
                        DRAVOLIOSizePolicy.Fixed(maxContentWidth),
                        DRAVOLIOSizePolicy.Fill(1.0F),
                        DRAVOLIOLayoutAlignment.Center,
                        New DRAVOLIOLayoutThickness(),
                        String.Empty)},
                0.0F,
                DRAVOLIOLayoutThickness.None(),
                DRAVOLIOLayoutAlignment.Center)
        End Function

        ''' <summary>
        ''' Non-blank keys are trimmed, so " list " and "list" name the same scroll key.
        ''' </summary>
        Private Shared Function NormalizeScrollKey(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return "DRAVOLIOSelectionDialogPage.Scroll"
            End If

            Return value.Trim()
        End Function

        ''' <summary>
        ''' These thin wrappers keep the dialog on the same empty, spacing and finiteness rules as
        ''' DRAVOLIOCompositionPageSizeTokens.
        ''' </summary>
        Private Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
            Return DRAVOLIOCompositionPageSizeTokens.IsEmptyThickness(value)
        End Function

        Private Shared Function SafeSpacing(value As Single) As Single
            Return DRAVOLIOCompositionPageSizeTokens.SafeSpacing(value)
        End Function

        Private Shared Function IsFinitePositive(value As Single) As Boolean
            Return DRAVOLIOCompositionPageSizeTokens.IsFinitePositive(value)
        End Function
    End Class
End Namespace
