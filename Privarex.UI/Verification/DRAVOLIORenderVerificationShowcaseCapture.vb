' Builds the component showcase snapshots for render verification: each scenario's ComponentKey
' picks a scene builder from a shared registry, and that builder fills a controls layer or paints
' straight onto the capture canvas. Capture gives the capture host a page background and one
' callback. The callback paints the header, runs the chosen scene, then queues the footer as an
' after-layer renderer. Some scenes vary by the scenario's StateKey (data grid, surface material,
' responsive matrix) or by its Tags (descriptor proof). All layout uses fixed logical coordinates,
' and shared helpers such as AddTitle put the title band in the same place on each page.
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.FileSystem
Imports Privarex.UI.Layout
Imports Privarex.UI.Localization
Imports Privarex.UI.Rendering
Imports Privarex.UI.TextInput
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Verification
    ''' <summary>
    ''' Renders the readable Privarex UI component showcase snapshot.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationShowcaseCapture

        ''' <summary>
        ''' Clear color handed to the capture host in Capture. The header ink, caption ink and rule
        ''' color below are all drawn on top of it by DrawSceneHeader and DrawSceneFooter.
        ''' </summary>
        Private Shared ReadOnly PageBackground As SKColor = New SKColor(245, 248, 252)
        Private Shared ReadOnly HeaderInk As SKColor = New SKColor(31, 44, 61)
        Private Shared ReadOnly CaptionInk As SKColor = New SKColor(96, 111, 132)
        Private Shared ReadOnly RuleColor As SKColor = New SKColor(214, 224, 238)
        ''' <summary>
        ''' Built once, on first use of the class. Registration only stores delegates, so no scene
        ''' code runs until Capture calls Build. Every key query below reads this single instance.
        ''' </summary>
        Private Shared ReadOnly SceneRegistry As DRAVOLIORenderVerificationCaptureSceneRegistry = CreateSceneRegistry()

        ''' <summary>
        ''' Private constructor: every member is Shared, so the class is used only through its
        ''' static entry points.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Lets callers check a component key before asking Capture to build it. The match rules
        ''' are those of the registry's Contains.
        ''' </summary>
        Friend Shared Function HasRegisteredScene(componentKey As String) As Boolean
            Return SceneRegistry.Contains(componentKey)
        End Function

        Friend Shared ReadOnly Property RegisteredSceneCount As Integer
            Get
                Return SceneRegistry.Count
            End Get
        End Property

        Friend Shared ReadOnly Property RegisteredSceneKeys As IReadOnlyList(Of String)
            Get
                Return SceneRegistry.Keys
            End Get
        End Property

        ''' <summary>
        ''' Produces the bitmap for one scenario, and the order inside the callback matters. The
        ''' header is painted directly onto the canvas first. The builder for scenario.ComponentKey
        ''' then fills the layer or the canvas. The footer is only registered here, so it is painted
        ''' in the after-layer pass, after whatever the layer renders, rather than immediately.
        ''' </summary>
        Friend Shared Function Capture(scenario As DRAVOLIORenderVerificationScenario) As SKBitmap
            ' The callback reads scenario for the header, the key and the footer, so null is
            ' refused up front rather than failing inside the host.
            If scenario Is Nothing Then Throw New ArgumentNullException(NameOf(scenario))

            Return DRAVOLIORenderVerificationCaptureHost.Capture(
                scenario,
                PageBackground,
                Sub(context)
                    DrawSceneHeader(context.Canvas, scenario)
                    ' Dispatches on the component key. The scenario is passed along so builders
                    ' can read StateKey, Tags and the pixel size.
                    SceneRegistry.Build(scenario.ComponentKey, context, scenario)
                    context.AddAfterLayerRenderer(Sub(afterContext) DrawSceneFooter(afterContext.Canvas, scenario))
                End Sub)
        End Function

        ''' <summary>
        ''' Maps each component key to a builder delegate. Most builders need only context.Layer.
        ''' The top bar, surface matrix and surface material proof scenes also paint with the canvas
        ''' and theme directly. The data grid, responsive matrix and descriptor proof scenes read
        ''' extra state from the scenario. Adding a scene means adding one Register line with a new
        ''' key here.
        ''' </summary>
        Private Shared Function CreateSceneRegistry() As DRAVOLIORenderVerificationCaptureSceneRegistry
            Dim registry As New DRAVOLIORenderVerificationCaptureSceneRegistry()
            registry.Register("DRAVOLIOTopBar", Sub(context, scenario) BuildTopBarScene(context.Canvas, context.ThemeContext, scenario))
            registry.Register("DRAVOLIOToolbar", Sub(context, scenario) BuildToolbarScene(context.Layer))
            registry.Register("DRAVOLIOButton", Sub(context, scenario) BuildButtonScene(context.Layer))
            registry.Register("DRAVOLIOChoiceControls", Sub(context, scenario) BuildChoiceControlsScene(context.Layer))
            registry.Register("DRAVOLIOTextInputs", Sub(context, scenario) BuildTextInputsScene(context.Layer))
            registry.Register("DRAVOLIOSelectors", Sub(context, scenario) BuildSelectorsScene(context.Layer))
            registry.Register("DRAVOLIOProgress", Sub(context, scenario) BuildProgressScene(context.Layer))
            registry.Register("DRAVOLIOInteractionStates", Sub(context, scenario) BuildInteractionStatesScene(context.Layer))
            registry.Register("DRAVOLIOSurfaces", Sub(context, scenario) BuildSurfaceMatrixScene(context))
            registry.Register("DRAVOLIOSurfaceMaterialProof", Sub(context, scenario) BuildSurfaceMaterialProofScene(context))
            registry.Register("DRAVOLIOAdvancedInputs", Sub(context, scenario) BuildAdvancedInputsScene(context.Layer))
            registry.Register("DRAVOLIOLocalizationRtl", Sub(context, scenario) BuildLocalizationRtlScene(context.Layer))
            ' The tooltip scene runs in two phases. Its controls go into the layer, and the
            ' tooltip float is queued as an after-layer renderer, so it is painted after the layer
            ' content, above the hover target.
            registry.Register("DRAVOLIOTooltip", Sub(context, scenario)
                                                 BuildTooltipScene(context.Layer)
                                                 context.AddAfterLayerRenderer(Sub(afterContext) RenderTooltipOverlay(afterContext.Canvas, afterContext.ThemeContext))
                                             End Sub)
            registry.Register("DRAVOLIOListBox", Sub(context, scenario) BuildListBoxScene(context.Layer))
            registry.Register("DRAVOLIOListView", Sub(context, scenario) BuildListViewScene(context.Layer))
            registry.Register("DRAVOLIOTreeView", Sub(context, scenario) BuildTreeViewScene(context.Layer))
            registry.Register("DRAVOLIOTileBox", Sub(context, scenario) BuildTileBoxScene(context.Layer))
            ' The data grid and responsive matrix builders receive the state key, so one component
            ' key can produce several different snapshots.
            registry.Register("DRAVOLIODataGrid", Sub(context, scenario) BuildDataGridScene(context.Layer, scenario.StateKey))
            registry.Register("DRAVOLIOFileExplorer", Sub(context, scenario) BuildFileExplorerScene(context.Layer))
            registry.Register("DRAVOLIOFilePicker", Sub(context, scenario) BuildFilePickerScene(context.Layer))
            registry.Register("DRAVOLIOProductSystems", Sub(context, scenario) BuildProductSystemsScene(context.Layer))
            registry.Register("DRAVOLIOResponsiveLayoutMatrix", Sub(context, scenario) BuildResponsiveLayoutMatrixScene(context.Layer, scenario.StateKey))
            registry.Register("DRAVOLIOComponentDescriptorProof", Sub(context, scenario) BuildComponentDescriptorProofScene(context.Layer, scenario))
            Return registry
        End Function

        ''' <summary>
        ''' Paints the top bar straight onto the canvas instead of adding it to the layer; the Using
        ''' block disposes it once Render returns. Window drag and the standard window commands are
        ''' switched off so the capture shows a static bar. The rectangle is left, top, right,
        ''' bottom, with 32 px side margins: for a 1280 px wide scenario it spans 32 to 1248, and it
        ''' is 50 px tall.
        ''' </summary>
        Private Shared Sub BuildTopBarScene(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, scenario As DRAVOLIORenderVerificationScenario)
            Using topBar = DRAVOLIOTopBarComponent.Default()
                topBar.WithTitle("Privarex UI Product Showcase")
                topBar.WithLogo(True)
                topBar.WithoutNativeWindowDrag()
                topBar.WithoutStandardWindowCommands()
                topBar.Render(canvas, ctx, New SKRect(32.0F, 86.0F, scenario.WidthPx - 32, 136.0F), 0.0F)
            End Using
        End Sub

        ''' <summary>
        ''' Toolbar items are laid out in insertion order within their alignment. On the left come
        ''' three navigation buttons, a separator and a fixed-width 260 search box. A flexible
        ''' spacer then takes the remaining width, and the settings button sits on the right.
        ''' </summary>
        Private Shared Sub BuildToolbarScene(layer As ControlsLayer)
            AddTitle(layer, "Real toolbar, command strip, and path display", "Rendered by DRAVOLIOToolbar, DRAVOLIOSearchTextBox, and DRAVOLIOPathDisplayBox.")

            ' WithBounds takes x, y, width and height, unlike SKRect's left, top, right, bottom.
            ' This toolbar covers x 44 to 804 and y 126 to 178.
            Dim toolbar = DRAVOLIOToolbar.Create().WithBounds(44.0F, 126.0F, 760.0F, 52.0F)
            toolbar.AddToolButton("back", DRAVOLIOToolbarToolKind.Back, 0.0F, DRAVOLIOToolbarItemAlignment.Left)
            toolbar.AddToolButton("forward", DRAVOLIOToolbarToolKind.Forward, 0.0F, DRAVOLIOToolbarItemAlignment.Left)
            toolbar.AddToolButton("refresh", DRAVOLIOToolbarToolKind.Refresh, 0.0F, DRAVOLIOToolbarItemAlignment.Left)
            toolbar.AddSeparator("nav-separator", DRAVOLIOToolbarItemAlignment.Left)
            toolbar.AddSearchBox("search", "Search assets", 260.0F, DRAVOLIOToolbarItemSizing.Fixed, DRAVOLIOToolbarItemAlignment.Left, 90.0F, 0.0F)
            toolbar.AddFlexibleSpacer("fill", DRAVOLIOToolbarItemAlignment.Left, 0.0F, 0.0F)
            toolbar.AddToolButton("settings", DRAVOLIOToolbarToolKind.Settings, 0.0F, DRAVOLIOToolbarItemAlignment.Right)
            layer.Add(toolbar)

            ' The path display sits 26 px below the toolbar's bottom edge (178 to 204). It shows a
            ' fixed literal path, so the snapshot does not depend on the machine's folders.
            layer.Add(DRAVOLIOPathDisplayBox.Create("C:\Users\me\AppData\Local\DRAVOLIO\RenderVerification").WithBounds(44.0F, 204.0F, 620.0F, 42.0F))
        End Sub

        Private Shared Sub BuildButtonScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOButton variants", "Rendered by DRAVOLIOButton itself, not by a hand-drawn button image.")

            ' Buttons in a row step by 150 px, a 132 px width plus an 18 px gap, giving x 44, 194,
            ' 344 and 494. The second row at y 202 holds the combined primary/default-action
            ' variant and the busy state with its busy text.
            layer.Add(DRAVOLIOButton.Create("Default").WithBounds(44.0F, 138.0F, 132.0F, 42.0F))
            layer.Add(DRAVOLIOButton.Create("Primary").AsPrimary().WithBounds(194.0F, 138.0F, 132.0F, 42.0F))
            layer.Add(DRAVOLIOButton.Create("Danger").AsDanger().WithBounds(344.0F, 138.0F, 132.0F, 42.0F))
            layer.Add(DRAVOLIOButton.Create("Selected").AsSelected().WithBounds(494.0F, 138.0F, 132.0F, 42.0F))
            layer.Add(DRAVOLIOButton.Create("Default action").AsPrimary().AsDefaultAction().WithBounds(44.0F, 202.0F, 176.0F, 42.0F))
            layer.Add(DRAVOLIOButton.Create("Busy").WithBusy(True, "Working...").WithBounds(242.0F, 202.0F, 132.0F, 42.0F))
        End Sub

        Private Shared Sub BuildChoiceControlsScene(layer As ControlsLayer)
            AddTitle(layer, "Real choice controls", "CheckBox, RadioButton, and ToggleSwitch rendered as platform controls.")

            layer.Add(DRAVOLIOCheckBox.Create("Remember choice", True).WithBounds(44.0F, 128.0F, 220.0F, 38.0F))
            layer.Add(DRAVOLIOCheckBox.Create("Disabled option", False).WithBounds(44.0F, 176.0F, 220.0F, 38.0F))
            ' Both radio buttons share the same group name, so they act as one group; only the
            ' first is created checked.
            layer.Add(DRAVOLIORadioButton.Create().WithText("Standard").WithGroup("choice-proof").CheckedState(True).WithBounds(300.0F, 128.0F, 180.0F, 38.0F))
            layer.Add(DRAVOLIORadioButton.Create().WithText("Alternative").WithGroup("choice-proof").WithBounds(300.0F, 176.0F, 180.0F, 38.0F))
            layer.Add(DRAVOLIOToggleSwitch.Create("Motion", True).WithBounds(526.0F, 128.0F, 180.0F, 38.0F))
            layer.Add(DRAVOLIOToggleSwitch.Create("Diagnostics", False).WithBounds(526.0F, 176.0F, 200.0F, 38.0F))
        End Sub

        Private Shared Sub BuildTextInputsScene(layer As ControlsLayer)
            AddTitle(layer, "Real text-input family", "Text, search, password, numeric, multiline, and combo input surfaces.")

            ' Inputs are laid out in two columns at x 44 and 326 (260 wide plus a 22 px gap), with
            ' rows every 60 px. Each is created with an initial value, so the placeholders are set
            ' but the values are what show.
            layer.Add(DRAVOLIOTextBox.Create("Privarex UI").WithPlaceholder("Text").WithBounds(44.0F, 128.0F, 260.0F, 42.0F))
            layer.Add(DRAVOLIOSearchTextBox.Create("render").WithPlaceholder("Search").WithBounds(326.0F, 128.0F, 260.0F, 42.0F))
            layer.Add(DRAVOLIOPasswordTextBox.Create("secret").WithPlaceholder("Password").WithBounds(44.0F, 188.0F, 260.0F, 42.0F))
            layer.Add(DRAVOLIONumericTextBox.Create().WithDoubleValue(88.0R).WithBounds(326.0F, 188.0F, 170.0F, 42.0F))
            ' Environment.NewLine splits the multiline sample into two lines; its exact characters
            ' depend on the platform the capture runs on.
            layer.Add(DRAVOLIOMultilineTextBox.Create("Localization / RTL ready" & Environment.NewLine & "Theme-aware multiline text").WithBounds(44.0F, 248.0F, 360.0F, 92.0F))

            Dim combo = DRAVOLIOComboBox.Create().WithItems(New String() {"Default theme", "German culture", "Arabic RTL"}).WithBounds(430.0F, 248.0F, 250.0F, 42.0F)
            ' The selection is set only after WithItems has supplied the three entries, so index 0
            ' refers to the first entry, 'Default theme'.
            combo.SelectedIndex = 0
            layer.Add(combo)
        End Sub

        Private Shared Sub BuildSelectorsScene(layer As ControlsLayer)
            AddTitle(layer, "Real selector controls", "Tabs and segmented controls share DRAVOLIO selection visuals.")

            ' Both selectors are fixed on index 0, so the baseline always shows the same
            ' highlighted segment and tab.
            layer.Add(DRAVOLIOSegmentedControl.Create().WithSegments(New String() {"Overview", "Theme", "RTL", "Data"}).WithSelectedIndex(0).WithBounds(44.0F, 130.0F, 440.0F, 44.0F))
            layer.Add(DRAVOLIOTabControl.Create().WithTab("Buttons", "", True).WithTab("Inputs", "", True).WithTab("DataGrid", "", True).WithTab("Render Verification", "", True).WithSelectedIndex(0).WithBounds(44.0F, 204.0F, 650.0F, 48.0F))
        End Sub

        Private Shared Sub BuildProgressScene(layer As ControlsLayer)
            AddTitle(layer, "Real feedback controls", "ProgressBar and OperationProgressBox rendered by the DRAVOLIO feedback layer.")
            ' The progress values are fixed (64 here and 72 below), so the filled portions are
            ' identical from run to run.
            layer.Add(DRAVOLIOProgressBar.Default().WithValue(64.0R).WithBounds(44.0F, 132.0F, 520.0F, 24.0F))
            layer.Add(DRAVOLIOOperationProgressBox.Create("Rendering verification assets", "Current snapshot generation is owned by Privarex UI").WithValue(72.0R).WithBounds(44.0F, 190.0F, 560.0F, 126.0F))
        End Sub

        Private Shared Sub BuildInteractionStatesScene(layer As ControlsLayer)
            AddTitle(layer, "Real interaction states", "Normal, primary, disabled, read-only, and validation states are captured through real DRAVOLIO controls.")

            layer.Add(DRAVOLIOButton.Create("Normal").WithBounds(44.0F, 132.0F, 132.0F, 42.0F))
            layer.Add(DRAVOLIOButton.Create("Primary").AsPrimary().WithBounds(194.0F, 132.0F, 132.0F, 42.0F))

            ' Enabled is set as a property after the fluent chain and before the control is added.
            ' The color picker below is disabled the same way.
            Dim disabledButton = DRAVOLIOButton.Create("Disabled").WithBounds(344.0F, 132.0F, 132.0F, 42.0F)
            disabledButton.Enabled = False
            layer.Add(disabledButton)

            ' Two text boxes show the success and warning validation states side by side. They are
            ' 310 wide with a 22 px gap (354 to 376), and only the first is read-only.
            layer.Add(DRAVOLIOTextBox.Create("Approved baseline").AsReadOnly().WithValidation(DRAVOLIOTextValidationState.Success, "Read-only approved value").WithBounds(44.0F, 204.0F, 310.0F, 42.0F))
            layer.Add(DRAVOLIOTextBox.Create("visual-diff").WithValidation(DRAVOLIOTextValidationState.Warning, "Review visual delta").WithBounds(376.0F, 204.0F, 310.0F, 42.0F))

            Dim colorPicker = DRAVOLIOColorPicker.Default().WithColors(New SKColor(54, 104, 224), New SKColor(245, 158, 11)).WithApplyColorOption(True).WithApplyColorChecked(True).WithBounds(44.0F, 274.0F, 500.0F, 74.0F)
            colorPicker.Enabled = False
            layer.Add(colorPicker)
        End Sub

        ''' <summary>
        ''' This scene paints a secondary-palette background straight onto the canvas before adding
        ''' controls. The background runs from below the header rule (y 86) to 48 px above the
        ''' bottom edge, with 32 px side margins, and the Using block disposes it right after it
        ''' paints.
        ''' </summary>
        Private Shared Sub BuildSurfaceMatrixScene(context As DRAVOLIORenderVerificationCaptureContext)
            Dim layer = context.Layer
            Dim canvas = context.Canvas
            Dim ctx = context.ThemeContext
            Dim scenario = context.Scenario
            Using surfaceBackground = DRAVOLIOBackground.Create().WithPalette(DRAVOLIOBackgroundPalette.Secondary)
                surfaceBackground.Render(canvas, ctx, New SKRect(32.0F, 86.0F, scenario.WidthPx - 32, scenario.HeightPx - 48))
            End Using
            AddTitle(layer, "Real surface matrix", "Background, group containers, title plates, content slots, and premium frame surfaces use Privarex UI renderers.")

            ' Children are added with a local rectangle whose size matches the child's own
            ' WithBounds size. For example, the first label is 250 by 24 and its slot runs from
            ' (22, 12) to (272, 36). Keep both sizes in step when resizing a child.
            Dim visualSurface = DRAVOLIOGroupBox.Default().WithTitle("VisualSurface").WithSeparator(True).WithBounds(44.0F, 132.0F, 400.0F, 230.0F)
            visualSurface.Add(DRAVOLIOLabel.Create("Shared surface material").WithBounds(0.0F, 0.0F, 250.0F, 24.0F), New SKRect(22.0F, 12.0F, 272.0F, 36.0F))
            visualSurface.Add(DRAVOLIOLabel.Create("Frame, chrome, and content are arranged by the container surface contract.").WithBounds(0.0F, 0.0F, 310.0F, 48.0F), New SKRect(22.0F, 48.0F, 344.0F, 96.0F))
            visualSurface.Add(DRAVOLIOButton.Create("Surface action").AsPrimary().WithBounds(0.0F, 0.0F, 152.0F, 40.0F), New SKRect(22.0F, 116.0F, 174.0F, 156.0F))
            layer.Add(visualSurface)

            ' The second group box uses the transparent frame source with the acrylic border
            ' recipe, border strength level 6 and no shadow. It sits 28 px to the right of the
            ' first box, which ends at x 444.
            Dim premiumSurface = DRAVOLIOGroupBox.Create("Transparent frame stress").
                WithSurfaceSource(DRAVOLIOGroupBoxSurfaceSource.TransparentFrame).
                WithBorderRecipe(DRAVOLIOGroupBoxBorderRecipe.AcrylicSurface).
                WithBorderStrength(DRAVOLIOGroupBoxBorderStrength.Level6).
                WithShadow(False).
                WithSeparator(True).
                WithBounds(472.0F, 132.0F, 392.0F, 230.0F)
            premiumSurface.Add(DRAVOLIOLabel.Create("No fallback surface").WithBounds(0.0F, 0.0F, 230.0F, 24.0F), New SKRect(22.0F, 12.0F, 252.0F, 36.0F))
            premiumSurface.Add(DRAVOLIOLabel.Create("This capture protects transparent-frame composition and content placement.").WithBounds(0.0F, 0.0F, 310.0F, 48.0F), New SKRect(22.0F, 48.0F, 344.0F, 96.0F))
            premiumSurface.Add(DRAVOLIOProgressBar.Default().WithValue(82.0R).WithBounds(0.0F, 0.0F, 250.0F, 20.0F), New SKRect(22.0F, 124.0F, 272.0F, 144.0F))
            layer.Add(premiumSurface)
        End Sub

        Private Shared Sub BuildAdvancedInputsScene(layer As ControlsLayer)
            AddTitle(layer, "Real advanced inputs", "Path normalization, validation surfaces, and color selection are rendered by owned controls.")

            ' The first path box normalizes separators to backslashes. The second allows wildcards
            ' and uses forward slashes for a URI-style fixture value. Both carry a validation
            ' message, so each state's caption is captured.
            layer.Add(DRAVOLIOPathTextBox.Create("C:\DRAVOLIO\RenderVerification\baselines").WithPlaceholder("Approved baseline path").EnableSlashNormalization().UseBackslashes().WithValidation(DRAVOLIOTextValidationState.Success, "Stable local baseline path").WithBounds(44.0F, 132.0F, 520.0F, 42.0F))
            layer.Add(DRAVOLIOPathTextBox.Create("dravolio-render://workspace/*.png").AllowPathWildcards().UseForwardSlashes().WithValidation(DRAVOLIOTextValidationState.Information, "Fixture URI, not real machine IO").WithBounds(44.0F, 196.0F, 520.0F, 42.0F))

            Dim colorPicker = DRAVOLIOColorPicker.Default().WithColors(New SKColor(54, 104, 224), New SKColor(49, 146, 116)).WithActiveSlot(DRAVOLIOColorPickerSlot.Primary).WithApplyColorOption(True).WithApplyColorChecked(True).WithApplyColorText("Apply to preview").WithBounds(44.0F, 268.0F, 560.0F, 78.0F)
            layer.Add(colorPicker)
        End Sub

        Private Shared Sub BuildLocalizationRtlScene(layer As ControlsLayer)
            ' The localization snapshot is taken once and its facts are written into four labels.
            ' The culture count is formatted with the invariant culture, so its digits do not
            ' change with the capturing machine's culture.
            Dim snapshot = DRAVOLIOLocalization.CreateSnapshot()

            AddTitle(layer, "Localization / RTL snapshot", "Culture, mirrored layout, and Arabic text facts are captured as product-facing snapshot evidence.")

            Dim culture = DRAVOLIOGroupBox.Default().WithTitle("Culture matrix").WithSeparator(True).WithBounds(44.0F, 124.0F, 392.0F, 230.0F)
            culture.Add(DRAVOLIOLabel.Create("Cultures: " & snapshot.CultureCount.ToString(Globalization.CultureInfo.InvariantCulture)).WithBounds(0.0F, 0.0F, 260.0F, 24.0F), New SKRect(22.0F, 12.0F, 282.0F, 36.0F))
            culture.Add(DRAVOLIOLabel.Create("RTL available: " & If(snapshot.HasRightToLeftCulture, "yes", "no")).WithBounds(0.0F, 0.0F, 260.0F, 24.0F), New SKRect(22.0F, 48.0F, 282.0F, 72.0F))
            culture.Add(DRAVOLIOLabel.Create("Mirrored layout: " & If(snapshot.HasMirroredLayoutCulture, "yes", "no")).WithBounds(0.0F, 0.0F, 260.0F, 24.0F), New SKRect(22.0F, 84.0F, 282.0F, 108.0F))
            culture.Add(DRAVOLIOLabel.Create("Ready: " & If(snapshot.ReadyForProductLayer, "product layer", "review")).WithBounds(0.0F, 0.0F, 300.0F, 24.0F), New SKRect(22.0F, 120.0F, 322.0F, 144.0F))
            layer.Add(culture)

            ' The RTL sample box is a plain surface with border strength level 5, placed 32 px
            ' right of the culture box, which ends at x 436.
            Dim rtl = DRAVOLIOGroupBox.Create("RTL sample").WithSurfaceSource(DRAVOLIOGroupBoxSurfaceSource.Plain).WithBorderStrength(DRAVOLIOGroupBoxBorderStrength.Level5).WithSeparator(True).WithBounds(468.0F, 124.0F, 396.0F, 230.0F)

            ' Both sample labels are right-aligned by setting HorizontalAlignment after creation.
            ' Each slot width matches its label width: the heading slot spans 28 to 338 for a 310
            ' wide label, and the body slot spans 18 to 338 for a 320 wide label.
            Dim arabicHeading = DRAVOLIOLabel.Create("مرحبا في Privarex UI").WithBounds(0.0F, 0.0F, 310.0F, 28.0F)
            arabicHeading.HorizontalAlignment = DRAVOLIOHorizontalAlignment.Right
            arabicHeading.LabelVariant = DRAVOLIOLabelVariant.Heading
            arabicHeading.TextRole = DRAVOLIOLabelTextRole.Primary
            rtl.Add(arabicHeading, New SKRect(28.0F, 12.0F, 338.0F, 42.0F))

            Dim arabicBody = DRAVOLIOLabel.Create("نص عربي داخل لقطة تحقق ثابتة لا يعتمد على إعدادات الجهاز.").WithBounds(0.0F, 0.0F, 320.0F, 52.0F)
            arabicBody.HorizontalAlignment = DRAVOLIOHorizontalAlignment.Right
            arabicBody.LabelVariant = DRAVOLIOLabelVariant.Body
            rtl.Add(arabicBody, New SKRect(18.0F, 56.0F, 338.0F, 108.0F))
            ' The button's slot also ends at x 338 (196 + 142), so all three children share one
            ' right edge, matching the right-aligned text.
            rtl.Add(DRAVOLIOButton.Create("RTL action").AsPrimary().WithBounds(0.0F, 0.0F, 142.0F, 40.0F), New SKRect(196.0F, 126.0F, 338.0F, 166.0F))
            layer.Add(rtl)
        End Sub

        ''' <summary>
        ''' Only the hover target and the caption go into the layer. The tooltip itself is painted
        ''' later by RenderTooltipOverlay, from the after-layer renderer registered in
        ''' CreateSceneRegistry.
        ''' </summary>
        Private Shared Sub BuildTooltipScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIO tooltip float", "Tooltip rendering is captured as part of the PNG snapshot, just like other DRAVOLIO controls.")
            layer.Add(DRAVOLIOButton.Create("Hover target").AsPrimary().WithBounds(44.0F, 140.0F, 170.0F, 42.0F))
            layer.Add(DRAVOLIOLabel.Create("The tooltip below is rendered by DRAVOLIOTooltip, not by a hand-drawn rectangle.").WithBounds(44.0F, 204.0F, 680.0F, 26.0F))
        End Sub

        ''' <summary>
        ''' Creates a tooltip, sizes its viewport, shows it at a fixed point and paints it as a
        ''' float; the Using block disposes it afterwards. Nothing is drawn if either the canvas or
        ''' the theme context is missing.
        ''' </summary>
        Private Shared Sub RenderTooltipOverlay(canvas As SKCanvas, ctx As DRAVOLIOThemeContext)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return

            Using tooltip = New DRAVOLIOTooltip(Nothing)
                ' The viewport size and the render rectangle are the same 900 by 360, so the area
                ' the tooltip is laid out against matches the area it is painted into.
                tooltip.SetViewportSizeLogical(900.0F, 360.0F)
                tooltip.ShowAt(132.0F, 132.0F, "Official DRAVOLIO tooltip float captured inside Render Verification.")
                tooltip.RenderAsFloat(canvas, ctx, New SKRect(0.0F, 0.0F, 900.0F, 360.0F))
            End Using
        End Sub

        Private Shared Sub BuildListBoxScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOListBox", "Single-selection item surface protected by Render Verification.")

            Dim listBox = DRAVOLIOListBox.Create().WithBounds(44.0F, 114.0F, 360.0F, 220.0F)
            listBox.AddRange(New String() {"DRAVOLIOButton", "DRAVOLIOComboBox", "DRAVOLIOListView", "DRAVOLIOFileExplorer", "DRAVOLIODataGrid", "DRAVOLIOTopBar"})
            ' With zero-based indices, index 3 selects the fourth entry, 'DRAVOLIOFileExplorer'.
            listBox.SelectIndex(3)
            layer.Add(listBox)
        End Sub

        Private Shared Sub BuildListViewScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOListView", "Details rows, columns, selection, and chrome are rendered by DRAVOLIOListView.")

            ' The three columns are 190, 330 and 120 wide, 640 in total, so they fit inside the
            ' 760-wide view. Each item supplies its first cell as the item text and the other two
            ' through WithSubItems, in column order.
            Dim listView = DRAVOLIOListView.Create().WithDetailsView().StandaloneChrome().WithBounds(44.0F, 112.0F, 760.0F, 218.0F)
            listView.AddColumn("System", 190.0F)
            listView.AddColumn("Capability", 330.0F)
            listView.AddColumn("State", 120.0F)
            listView.Add(DRAVOLIOListViewItem.Create("Render Verification").WithSubItems(New String() {"Baseline / current / diff", "Ready"}))
            listView.Add(DRAVOLIOListViewItem.Create("Virtualization").WithSubItems(New String() {"Realization and recycling", "Ready"}))
            listView.Add(DRAVOLIOListViewItem.Create("Theme Studio").WithSubItems(New String() {"Material and contrast snapshot", "Ready"}))
            listView.Add(DRAVOLIOListViewItem.Create("Localization").WithSubItems(New String() {"Culture and RTL product layer", "Ready"}))
            listView.SelectedIndex = 0
            layer.Add(listView)
        End Sub

        Private Shared Sub BuildTreeViewScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOTreeView", "Hierarchy, expansion, and row chrome are rendered by the tree control.")

            ' The whole tree is built before it is handed to the view: one root with two branches
            ' of three and four leaves. The 'Product systems' branch node is kept in a variable so
            ' it can be selected after AddRoot.
            Dim root = New DRAVOLIOTreeNode("Privarex UI")
            Dim productSystems = root.AddChild("Product systems")
            productSystems.AddChild("Theme Studio")
            productSystems.AddChild("Localization / RTL")
            productSystems.AddChild("Motion")

            Dim controlsNode = root.AddChild("Controls")
            controlsNode.AddChild("Buttons")
            controlsNode.AddChild("Inputs")
            controlsNode.AddChild("Lists")
            controlsNode.AddChild("DataGrid")

            Dim tree = DRAVOLIOTreeView.Create().WithNodeIcons(False).WithBounds(44.0F, 112.0F, 470.0F, 230.0F)
            tree.AddRoot(root)
            tree.SelectedNode = productSystems
            layer.Add(tree)
        End Sub

        Private Shared Sub BuildTileBoxScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOTileBox", "Tile gallery rendering protects icon/title/subtitle spacing and surface chrome.")

            ' Each tile gets its own 96 by 72 bitmap from CreateTileBitmap, tinted with a
            ' different accent color.
            Dim tiles = DRAVOLIOTileBox.Create().WithBounds(44.0F, 112.0F, 740.0F, 254.0F)
            tiles.AddItem("Theme Studio", "Materials and contrast", CreateTileBitmap(New SKColor(54, 104, 224)))
            tiles.AddItem("Localization", "LTR / RTL product layer", CreateTileBitmap(New SKColor(49, 146, 116)))
            tiles.AddItem("DataGrid", "Rows and columns", CreateTileBitmap(New SKColor(140, 92, 214)))
            tiles.AddItem("FileExplorer", "Navigation surface", CreateTileBitmap(New SKColor(219, 132, 48)))
            layer.Add(tiles)
        End Sub

        Private Shared Sub BuildFileExplorerScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOFileExplorerView", "Tree, command bar, split view, and list area are rendered by DRAVOLIOFileExplorerView.")

            ' The fixture tree is built in memory. ChildrenLoaded is set on the root and on both
            ' folders to mark their children as already present. The view is given the root,
            ' switched to details view and then navigated to the root, so the root's contents are
            ' listed.
            Dim root = New DRAVOLIOFileExplorerItem("Privarex UI", DRAVOLIOFileExplorerItemKind.Folder) With {.ChildrenLoaded = True}
            Dim sourceFolder = root.AddFolder("Source")
            sourceFolder.ChildrenLoaded = True
            sourceFolder.AddFile("DRAVOLIOButton.vb")
            sourceFolder.AddFile("DRAVOLIODataGrid.vb")
            sourceFolder.AddFile("DRAVOLIORenderVerification.vb")
            Dim docsFolder = root.AddFolder("docs")
            docsFolder.ChildrenLoaded = True
            docsFolder.AddFile("ARCHITECTURE.md")
            docsFolder.AddFile("CURRENT_BASELINE.md")

            Dim explorer = DRAVOLIOFileExplorerView.Create().WithRoot(root).WithDetailsView().WithSearchPlaceholder("Search Privarex UI").WithBounds(44.0F, 112.0F, 880.0F, 360.0F)
            explorer.NavigateTo(root)
            layer.Add(explorer)
        End Sub

        Private Shared Sub BuildFilePickerScene(layer As ControlsLayer)
            AddTitle(layer, "Real DRAVOLIOFilePickerControl", "Open-file surface rendered by the platform picker control without touching real machine drives.")
            ' The fixture file-system provider supplies the picker's content, so the capture does
            ' not read real drives. SelectFirst runs after construction so that one row is
            ' selected in the snapshot.
            Dim provider = New DRAVOLIORenderVerificationFixtureFileSystemProvider()
            ' The filter is a list of pipe-separated label and pattern pairs: "DRAVOLIO files" with
            ' *.vb;*.md, and "All files" with *.*.
            Dim options = DRAVOLIOFilePickerOptions.OpenFile("Open Privarex UI asset", String.Empty, "DRAVOLIO files|*.vb;*.md|All files|*.*", False, False, "PanelShell / overlay ownership remains inside Privarex.UI.", "Open")
            Dim picker = New DRAVOLIOFilePickerControl(options, provider)
            picker.WithBounds(44.0F, 112.0F, 880.0F, 390.0F)
            picker.SelectFirst()
            layer.Add(picker)
        End Sub

        ''' <summary>
        ''' The state key is trimmed, null becomes empty, and every comparison ignores case. Nine
        ''' states hand off to their own scene and return early. 'filtered', 'sorted' and
        ''' 'column-ux' are applied further down, after the default grid's rows exist. Any other
        ''' key, including an empty one, produces the default grid unchanged.
        ''' </summary>
        Private Shared Sub BuildDataGridScene(layer As ControlsLayer, stateKey As String)
            Dim normalizedState = If(stateKey, String.Empty).Trim()
            If String.Equals(normalizedState, "inline-edit-validation", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridInlineEditValidationScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "wide-columns", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridWideColumnsScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "pinned-columns", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridPinnedColumnsScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "summary-footer", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridSummaryFooterScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "premium-product-proof", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridPremiumProductProofScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "empty-no-matches", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridEmptyNoMatchesScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "visual-states", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridVisualStatesScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "large-virtualized", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridLargeVirtualizedScene(layer)
                Return
            End If

            If String.Equals(normalizedState, "commercial-matrix", StringComparison.OrdinalIgnoreCase) Then
                BuildDataGridCommercialMatrixScene(layer)
                Return
            End If

            AddTitle(layer, "Real DRAVOLIODataGrid", "Columns, rows, selection, filtering, and sorting are rendered through DRAVOLIODataGrid.")

            ' The default grid has five columns totalling 860 (70 + 190 + 220 + 120 + 260), which
            ' is wider than the grid's 820.
            Dim grid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 820.0F, 366.0F)
            grid.RowHeightDip = 30.0F
            grid.HeaderHeightDip = 36.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            ' The ID column is read-only, right-aligned and typed Int32. Its custom format '000'
            ' pads to three digits, so 7 shows as 007.
            Dim idColumn = grid.AddColumn("id", "ID").WithWidth(70.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"

            grid.AddColumn("name", "Name").WithWidth(190.0F)
            grid.AddColumn("system", "System").WithWidth(220.0F)
            ' This statement assigns CanResize on the column that WithWidth returns, so resizing
            ' is turned off for the Status column alone.
            grid.AddColumn("status", "Status").WithWidth(120.0F).CanResize = False
            grid.AddColumn("notes", "Notes").WithWidth(260.0F)

            ' Rows 1 to 14 are added. Every fifth row (5 and 10) is 'Review' and the rest are
            ' 'Ready'. Names are padded with the invariant culture ('Item 001'), and the system
            ' name cycles by i Mod 7, so i = 7 and i = 14 give 'Render Verification'.
            For i = 1 To 14
                Dim status = If(i Mod 5 = 0, "Review", "Ready")
                grid.AddRow(New Object() {i, "Item " & i.ToString("000", Globalization.CultureInfo.InvariantCulture), ResolveSystemName(i), status, "Public data surface"})
            Next

            ' The three variants run only after all rows exist. 'column-ux' combines a
            ' status-scoped filter with a descending ID sort; with this data, 12 of the 14 rows
            ' have status 'Ready'.
            If String.Equals(normalizedState, "filtered", StringComparison.OrdinalIgnoreCase) Then
                grid.SetFilterText("Ready")
            ElseIf String.Equals(normalizedState, "sorted", StringComparison.OrdinalIgnoreCase) Then
                grid.SortByColumn("name", DRAVOLIODataGridSortDirection.Ascending)
            ElseIf String.Equals(normalizedState, "column-ux", StringComparison.OrdinalIgnoreCase) Then
                grid.SetFilterText("status:Ready")
                grid.SortByColumn("id", DRAVOLIODataGridSortDirection.Descending)
            End If

            ' Selection is set last in every variant, after the filter or sort calls.
            grid.SelectedRowIndex = 1
            grid.SelectedColumnIndex = 1
            layer.Add(grid)
        End Sub

        Private Shared Sub BuildDataGridInlineEditValidationScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid inline edit validation", "Rejected typed commits stay in the real inline editor and paint validation feedback.")

            Dim grid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 900.0F, 372.0F)
            grid.RowHeightDip = 32.0F
            grid.HeaderHeightDip = 38.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn = grid.AddColumn("id", "ID").WithWidth(72.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"

            grid.AddColumn("feature", "Feature").WithWidth(250.0F)

            ' Score is typed Int32, so the edit below types text that cannot be read as a number
            ' into it.
            Dim scoreColumn = grid.AddColumn("score", "Score").WithWidth(140.0F)
            scoreColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            scoreColumn.ValueTypeCode = TypeCode.Int32

            Dim dueColumn = grid.AddColumn("due", "Due").WithWidth(160.0F)
            dueColumn.ValueTypeCode = TypeCode.DateTime
            dueColumn.FormatString = "yyyy-MM-dd"
            grid.AddColumn("notes", "Notes").WithWidth(250.0F)

            ' Values are given in column order: ID, feature, score, due date, notes. The due cells
            ' are Date values shown through the 'yyyy-MM-dd' format.
            grid.AddRow(New Object() {1, "Typed sorting", 98, New Date(2026, 6, 17), "Stable and culture-aware"})
            grid.AddRow(New Object() {2, "Inline editing", 84, New Date(2026, 6, 18), "Edit session remains active"})
            grid.AddRow(New Object() {3, "Filter search", 91, New Date(2026, 6, 19), "Column-scoped tokens"})
            grid.AddRow(New Object() {4, "Wide columns", 76, New Date(2026, 6, 20), "Horizontal viewport"})
            grid.SelectedRowIndex = 1
            grid.SelectedColumnIndex = 2
            ' The edit targets row 1, column 2, which is Score when counting from the ID column at
            ' 0. CommitCellEdit runs only if BeginCellEdit reports that an edit session started.
            If grid.BeginCellEdit(1, 2) Then
                grid.CommitCellEdit("not a number")
            End If

            layer.Add(grid)
        End Sub

        Private Shared Sub BuildDataGridWideColumnsScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid wide columns", "A real wide grid proves horizontal viewport clipping and overflow affordances.")

            ' The ten columns add up to 1770 (70 + 180 + 180 + 210 + 140 + 140 + 160 + 170 + 280 +
            ' 240), far more than the 980-wide grid, so most columns begin outside the first view.
            Dim grid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 980.0F, 368.0F)
            grid.RowHeightDip = 30.0F
            grid.HeaderHeightDip = 36.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn = grid.AddColumn("id", "ID").WithWidth(70.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"
            grid.AddColumn("name", "Name").WithWidth(180.0F)
            grid.AddColumn("owner", "Owner").WithWidth(180.0F)
            grid.AddColumn("system", "System").WithWidth(210.0F)
            grid.AddColumn("status", "Status").WithWidth(140.0F)
            grid.AddColumn("priority", "Priority").WithWidth(140.0F)
            ' Sets ValueTypeCode on the 'Due date' column returned by WithWidth; no format string
            ' is given for this column.
            grid.AddColumn("due", "Due date").WithWidth(160.0F).ValueTypeCode = TypeCode.DateTime
            grid.AddColumn("coverage", "Coverage").WithWidth(170.0F)
            grid.AddColumn("notes", "Notes").WithWidth(280.0F)
            grid.AddColumn("lockdown", "Lockdown proof").WithWidth(240.0F)

            ' Row values cycle: every third row is 'Review', even rows are 'High' priority, and
            ' the due date moves forward one day per row from a fixed base.
            For i = 1 To 12
                grid.AddRow(New Object() {
                    i,
                    "Column " & i.ToString("000", Globalization.CultureInfo.InvariantCulture),
                    "Privarex UI",
                    ResolveSystemName(i),
                    If(i Mod 3 = 0, "Review", "Ready"),
                    If(i Mod 2 = 0, "High", "Normal"),
                    New Date(2026, 6, 17).AddDays(i),
                    "Render verified",
                    "Wide-column viewport keeps header and rows aligned",
                    "No DataGrid-private scroll engine"})
            Next

            grid.SelectedRowIndex = 2
            ' Column 8 is Notes. The eight columns before it already span 1250, so the selected
            ' cell starts beyond the grid's 980 width.
            grid.SelectedColumnIndex = 8
            layer.Add(grid)
        End Sub

        Private Shared Sub BuildDataGridPinnedColumnsScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid pinned columns", "The leading ID column stays protected while the wide scrollable columns move underneath the official horizontal viewport.")

            Dim grid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 960.0F, 372.0F)
            grid.RowHeightDip = 30.0F
            grid.HeaderHeightDip = 36.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            ' The eight column widths add up to 1766 against a 960-wide grid. The 76-wide ID
            ' column is the leading column the title describes.
            Dim idColumn = grid.AddColumn("id", "ID").WithWidth(76.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"
            grid.AddColumn("feature", "Feature").WithWidth(220.0F)
            grid.AddColumn("owner", "Owner").WithWidth(190.0F)
            grid.AddColumn("viewport", "Viewport proof").WithWidth(260.0F)
            grid.AddColumn("policy", "Pinned policy").WithWidth(240.0F)
            grid.AddColumn("selection", "Selection sync").WithWidth(220.0F)
            grid.AddColumn("editing", "Editing sync").WithWidth(220.0F)
            grid.AddColumn("notes", "Notes").WithWidth(340.0F)

            For i = 1 To 10
                grid.AddRow(New Object() {
                    i,
                    "Pinned row " & i.ToString("000", Globalization.CultureInfo.InvariantCulture),
                    "DRAVOLIODataGrid",
                    "Scrollable columns are clipped after the pinned lane",
                    "Friend-only policy, no public API",
                    "Header, cells, selection and hit testing stay aligned",
                    "Inline edit surfaces use the clipped column rect",
                    "No DataGrid-specific scroll engine or fake frozen overlay"})
            Next

            grid.SelectedRowIndex = 2
            ' Column 6 is 'Editing sync'. It starts at 1206 (76 + 220 + 190 + 260 + 240 + 220),
            ' beyond the grid's width, so the selection sits in the scrolled-off area.
            grid.SelectedColumnIndex = 6
            layer.Add(grid)
        End Sub

        Private Shared Sub BuildDataGridSummaryFooterScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid summary footer", "Visible rows produce typed count, sum, average, date-range, and boolean summary facts in a fixed footer row.")

            Dim grid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 980.0F, 372.0F)
            grid.RowHeightDip = 30.0F
            grid.HeaderHeightDip = 36.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn = grid.AddColumn("id", "ID").WithWidth(74.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"
            grid.AddColumn("feature", "Feature").WithWidth(220.0F)

            ' Effort and Quality are Decimal columns shown with one decimal place. Active is a
            ' centered Boolean column, and Due is a DateTime column formatted 'yyyy-MM-dd'.
            Dim effortColumn = grid.AddColumn("effort", "Effort").WithWidth(130.0F)
            effortColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            effortColumn.ValueTypeCode = TypeCode.Decimal
            effortColumn.FormatString = "0.0"

            Dim qualityColumn = grid.AddColumn("quality", "Quality").WithWidth(130.0F)
            qualityColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            qualityColumn.ValueTypeCode = TypeCode.Decimal
            qualityColumn.FormatString = "0.0"

            Dim activeColumn = grid.AddColumn("active", "Active").WithWidth(110.0F)
            activeColumn.ValueTypeCode = TypeCode.Boolean
            activeColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Center

            Dim dueColumn = grid.AddColumn("due", "Due").WithWidth(150.0F)
            dueColumn.ValueTypeCode = TypeCode.DateTime
            dueColumn.FormatString = "yyyy-MM-dd"
            grid.AddColumn("notes", "Notes").WithWidth(280.0F)

            ' The D suffix makes each numeric literal a Decimal, matching the Decimal type code of
            ' the two numeric columns.
            grid.AddRow(New Object() {1, "Column menu", 6.5D, 92.0D, True, New Date(2026, 6, 20), "DropDownMenu route"})
            grid.AddRow(New Object() {2, "Pinned columns", 8.0D, 95.5D, True, New Date(2026, 6, 21), "Unified layout"})
            grid.AddRow(New Object() {3, "Summary footer", 5.5D, 97.0D, True, New Date(2026, 6, 22), "Typed summaries"})
            grid.AddRow(New Object() {4, "Grouping reserve", 9.0D, 88.5D, False, New Date(2026, 6, 23), "Future phase"})
            grid.AddRow(New Object() {5, "Showcase proof", 4.0D, 94.0D, True, New Date(2026, 6, 24), "Commercial polish"})

            ' Four of the five rows have quality of 90 or more; only the 88.5 row is below. In
            ' descending quality those four are 97.0, 95.5, 94.0 and 92.0, and their efforts add
            ' up to 24.0 (5.5 + 8.0 + 4.0 + 6.5).
            grid.SetFilterText("quality>=90")
            grid.SortByColumn("quality", DRAVOLIODataGridSortDirection.Descending)
            grid.SelectedRowIndex = 1
            grid.SelectedColumnIndex = 2
            layer.Add(grid)
        End Sub

        Private Shared Sub BuildDataGridPremiumProductProofScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid premium product proof", "One real grid demonstrates typed columns, filtering, sorting, pinned/wide columns, inline editing, visual states, and summary footer together.")

            Dim grid = New DRAVOLIODataGrid().WithBounds(44.0F, 128.0F, 1038.0F, 500.0F)
            grid.RowHeightDip = 30.0F
            grid.HeaderHeightDip = 38.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn = grid.AddColumn("id", "ID").WithWidth(74.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"

            grid.AddColumn("feature", "Feature").WithWidth(220.0F)

            Dim progressColumn = grid.AddColumn("progress", "Progress").WithWidth(128.0F)
            progressColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            progressColumn.ValueTypeCode = TypeCode.Decimal
            progressColumn.FormatString = "0.0"

            Dim readyColumn = grid.AddColumn("ready", "Ready").WithWidth(108.0F)
            readyColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Center
            readyColumn.ValueTypeCode = TypeCode.Boolean

            grid.AddColumn("status", "Status").WithWidth(142.0F)
            grid.AddColumn("owner", "Owner").WithWidth(178.0F)

            Dim dueColumn = grid.AddColumn("due", "Due").WithWidth(148.0F)
            dueColumn.ValueTypeCode = TypeCode.DateTime
            dueColumn.FormatString = "yyyy-MM-dd"
            grid.AddColumn("proof", "Product proof").WithWidth(300.0F)
            grid.AddColumn("notes", "Notes").WithWidth(340.0F)

            ' Rows are given in column order. Row 6 passes Nothing for the notes cell, so an empty
            ' value is among the captured cells.
            grid.AddRow(New Object() {1, "Typed column model", 96.5D, True, "Ready", "DRAVOLIODataView", New Date(2026, 6, 17), "Number/date/boolean formatting", "Sort/filter uses typed projection"})
            grid.AddRow(New Object() {2, "Column menu surface", 91.0D, True, "Ready", "DropDownMenu", New Date(2026, 6, 18), "Header commands use official menu path", "No ContextMenuStrip or popup clone"})
            grid.AddRow(New Object() {3, "Inline editing", 87.0D, False, "Review", "TextInput", New Date(2026, 6, 19), "Commit validation stays in the edit session", "No WinForms TextBox"})
            grid.AddRow(New Object() {4, "Pinned/wide viewport", 94.2D, True, "Ready", "ScrollModel", New Date(2026, 6, 20), "Leading column protected in wide grids", "No DataGrid-specific scroll engine"})
            grid.AddRow(New Object() {5, "Summary footer", 98.0D, True, "Ready", "Summary", New Date(2026, 6, 21), "Visible rows compute typed summaries", "Footer is not a fake data row"})
            grid.AddRow(New Object() {6, "Visual states", 83.5D, False, "Ready", "Renderer", New Date(2026, 6, 22), "Boolean chips and modified markers", Nothing})
            grid.AddRow(New Object() {7, "Large projection", 99.0D, True, "Ready", "Virtualization", New Date(2026, 6, 23), "Projection and virtualization remain separated", "Friend-only performance helpers"})

            ' With this data, six rows are both 'Ready' and at 80 or above; only row 3 ('Review',
            ' 87.0) fails. In descending progress they are 99.0, 98.0, 96.5, 94.2, 91.0 and 83.5.
            grid.SetFilterText("status:Ready progress>=80")
            grid.SortByColumn("progress", DRAVOLIODataGridSortDirection.Descending)
            grid.SelectedRowIndex = 1
            grid.SelectedColumnIndex = 7
            ' Column 7 is the 'Product proof' text column (ID 0, Feature 1, Progress 2, Ready 3,
            ' Status 4, Owner 5, Due 6). A plain string is committed only if the edit session
            ' opened.
            If grid.BeginCellEdit(1, 7) Then
                grid.CommitCellEdit("Product proof combines menu, filter, edit, pinned, and footer paths")
            End If

            layer.Add(grid)
            ' Six fact pairs are stacked every 50 px from y 148, all at x 1058. Their text repeats
            ' the filter, sort and edit used above, so keep them in step when those calls change.
            AddPremiumProofFact(layer, "Surface", "Real DRAVOLIODataGrid", 1058.0F, 148.0F)
            AddPremiumProofFact(layer, "Filtering", "status:Ready progress>=80", 1058.0F, 198.0F)
            AddPremiumProofFact(layer, "Sorting", "progress desc", 1058.0F, 248.0F)
            AddPremiumProofFact(layer, "Wide", "Pinned + ScrollModel", 1058.0F, 298.0F)
            AddPremiumProofFact(layer, "Footer", "Visible summaries", 1058.0F, 348.0F)
            AddPremiumProofFact(layer, "Editing", "TextInput commit", 1058.0F, 398.0F)
        End Sub

        ''' <summary>
        ''' Adds a 106-wide caption and a bold 242-wide value 20 px below it. Nothing is added when
        ''' the layer is missing.
        ''' </summary>
        Private Shared Sub AddPremiumProofFact(layer As ControlsLayer, name As String, value As String, x As Single, y As Single)
            If layer Is Nothing Then Return

            Dim label = DRAVOLIOLabel.Create(name).WithBounds(x, y, 106.0F, 22.0F)
            label.LabelVariant = DRAVOLIOLabelVariant.Caption
            label.TextRole = DRAVOLIOLabelTextRole.Secondary
            layer.Add(label)

            Dim fact = DRAVOLIOLabel.Create(value).WithBounds(x, y + 20.0F, 242.0F, 26.0F)
            fact.LabelVariant = DRAVOLIOLabelVariant.Body
            fact.TextRole = DRAVOLIOLabelTextRole.Primary
            fact.FontWeight = 700
            layer.Add(fact)
        End Sub

        Private Shared Sub BuildDataGridEmptyNoMatchesScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid no matching rows", "Filtering to zero visible rows paints the premium no-matches card through DataGrid.")

            Dim grid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 820.0F, 366.0F)
            grid.RowHeightDip = 30.0F
            grid.HeaderHeightDip = 36.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell
            grid.AddColumn("feature", "Feature").WithWidth(220.0F)
            grid.AddColumn("status", "Status").WithWidth(140.0F)
            grid.AddColumn("owner", "Owner").WithWidth(220.0F)
            grid.AddColumn("notes", "Notes").WithWidth(240.0F)
            grid.AddRow(New Object() {"Inline editing", "Ready", "DataGrid", "Validated commit discipline"})
            grid.AddRow(New Object() {"Typed filter", "Ready", "DRAVOLIODataView", "Column-scoped filtering"})
            grid.AddRow(New Object() {"Column UX", "Ready", "Renderer", "Header indicators"})
            ' None of the three rows has status 'Missing', so the column-scoped filter leaves zero
            ' visible rows, which is the state this scene captures. This grid has no ID column and
            ' sets no selection.
            grid.SetFilterText("status:Missing")
            layer.Add(grid)
        End Sub

        Private Shared Sub BuildDataGridVisualStatesScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid visual states", "Boolean chips, empty placeholders, read-only and modified cells are real DataGrid states.")

            Dim grid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 940.0F, 372.0F)
            grid.RowHeightDip = 32.0F
            grid.HeaderHeightDip = 38.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn = grid.AddColumn("id", "ID").WithWidth(70.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"
            grid.AddColumn("feature", "Feature").WithWidth(230.0F)

            Dim readyColumn = grid.AddColumn("ready", "Ready").WithWidth(110.0F)
            readyColumn.ValueTypeCode = TypeCode.Boolean
            readyColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Center

            Dim scoreColumn = grid.AddColumn("score", "Score").WithWidth(120.0F)
            scoreColumn.ValueTypeCode = TypeCode.Decimal
            scoreColumn.FormatString = "0.0"
            scoreColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            grid.AddColumn("notes", "Notes").WithWidth(320.0F)

            grid.AddRow(New Object() {1, "Boolean chip", True, 97.5D, "Ready value is rendered as a semantic chip"})
            grid.AddRow(New Object() {2, "Modified marker", False, 73.0D, "This row is edited before capture"})
            ' Row 3 passes Nothing for both Score and Notes, which gives this scene its empty
            ' cells.
            grid.AddRow(New Object() {3, "Empty placeholder", True, Nothing, Nothing})
            grid.AddRow(New Object() {4, "Read-only ID", False, 64.25D, "ID column paints read-only affordance"})
            grid.SelectedRowIndex = 1
            grid.SelectedColumnIndex = 3
            ' Row 1, column 3 is the Score cell, which holds 73.0. If the edit opens, a Decimal
            ' 88.8 is committed rather than text.
            If grid.BeginCellEdit(1, 3) Then
                grid.CommitCellEdit(88.8D)
            End If
            layer.Add(grid)
        End Sub

        Private Shared Sub BuildDataGridLargeVirtualizedScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid large virtualized", "A 10k-row DataView proves projection, typed filtering, sorting, and shared virtualization.")

            Dim grid = New DRAVOLIODataGrid().WithBounds(44.0F, 112.0F, 980.0F, 404.0F)
            grid.RowHeightDip = 28.0F
            grid.HeaderHeightDip = 36.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn = grid.AddColumn("number", "Number").WithWidth(110.0F).ReadOnlyColumn()
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            grid.AddColumn("name", "Name").WithWidth(230.0F).CanResize = False
            grid.AddColumn("system", "System").WithWidth(220.0F)
            grid.AddColumn("status", "Status").WithWidth(140.0F)
            grid.AddColumn("notes", "Notes").WithWidth(260.0F)

            ' The 10,000 AddRow calls run inside the scope returned by DataView.DeferRefresh. That
            ' scope ends when the Using block disposes it, after the last row is added.
            Using grid.DataView.DeferRefresh()
                For i = 0 To 9999
                    ' Numbers run from 0 to 9999. Names are padded to five digits ('Item 00042').
                    ' The system name uses i + 1, so number 0 gets 'Virtualization', and every
                    ' fourth number is 'Review'.
                    grid.AddRow(New Object() {i, "Item " & i.ToString("00000", Globalization.CultureInfo.InvariantCulture), ResolveSystemName(i + 1), If(i Mod 4 = 0, "Review", "Ready"), "Virtualized row projection"})
                Next
            End Using

            ' Twelve numbers satisfy number >= 9988 (9988 to 9999); of these, 9988, 9992 and 9996
            ' are 'Review'. The descending sort puts 9999 first.
            grid.SetFilterText("number>=9988")
            grid.SortByColumn("number", DRAVOLIODataGridSortDirection.Descending)
            grid.SelectedRowIndex = 2
            grid.SelectedColumnIndex = 1
            layer.Add(grid)
        End Sub

        Private Shared Sub BuildDataGridCommercialMatrixScene(layer As ControlsLayer)
            AddTitle(layer, "DRAVOLIODataGrid commercial matrix", "DRAVOLIOSignature theme, DPI, formatting, sorting, filtering, editing, and wide cells are covered together.")

            Dim grid = New DRAVOLIODataGrid().WithBounds(44.0F, 124.0F, 1000.0F, 414.0F)
            grid.RowHeightDip = 31.0F
            grid.HeaderHeightDip = 38.0F
            grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell

            Dim idColumn = grid.AddColumn("id", "ID").WithWidth(72.0F).ReadOnlyColumn()
            idColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right
            idColumn.ValueTypeCode = TypeCode.Int32
            idColumn.FormatString = "000"
            grid.AddColumn("feature", "Feature").WithWidth(230.0F)

            Dim progressColumn = grid.AddColumn("progress", "Progress").WithWidth(130.0F)
            progressColumn.ValueTypeCode = TypeCode.Decimal
            progressColumn.FormatString = "0.0"
            progressColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right

            Dim activeColumn = grid.AddColumn("active", "Active").WithWidth(110.0F)
            activeColumn.ValueTypeCode = TypeCode.Boolean
            activeColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Center
            grid.AddColumn("status", "Status").WithWidth(140.0F)
            grid.AddColumn("proof", "Proof").WithWidth(330.0F)
            grid.AddColumn("notes", "Notes").WithWidth(300.0F)

            grid.AddRow(New Object() {1, "Typed columns", 96.8D, True, "Ready", "numeric/date/boolean formatting", "No random renderer text path"})
            grid.AddRow(New Object() {2, "Filter/search", 92.5D, True, "Ready", "column-scoped parser/evaluator", "Friend-only filter plan"})
            grid.AddRow(New Object() {3, "Inline editing", 88.0D, False, "Review", "validation remains in edit session", "No WinForms editor"})
            grid.AddRow(New Object() {4, "Wide viewport", 94.1D, True, "Ready", "shared ScrollModel offset clamp", "No DataGrid scroll engine"})
            grid.AddRow(New Object() {5, "Virtualization", 98.0D, True, "Ready", "shared DRAVOLIOVirtualizedItemsSystem", "No offscreen-removal path"})
            ' Only row 3 is 'Review', so four rows match the status filter. By descending progress
            ' they are 98.0, 96.8, 94.1 and 92.5.
            grid.SetFilterText("status:Ready")
            grid.SortByColumn("progress", DRAVOLIODataGridSortDirection.Descending)
            grid.SelectedRowIndex = 1
            grid.SelectedColumnIndex = 5
            ' The selection is on column 5 (Proof), but the edit opens on row 1, column 2
            ' (Progress) and commits the Decimal 99.2.
            If grid.BeginCellEdit(1, 2) Then
                grid.CommitCellEdit(99.2D)
            End If
            layer.Add(grid)
        End Sub

        Private Shared Sub BuildProductSystemsScene(layer As ControlsLayer)
            AddTitle(layer, "Product systems snapshot", "Theme Studio, Localization, Motion, and verification facts shown in real DRAVOLIO rows.")

            Dim listView = DRAVOLIOListView.Create().WithDetailsView().StandaloneChrome().WithBounds(44.0F, 112.0F, 760.0F, 218.0F)
            listView.AddColumn("Gateway", 210.0F)
            listView.AddColumn("Snapshot value", 330.0F)
            listView.AddColumn("Boundary", 160.0F)
            listView.Add(DRAVOLIOListViewItem.Create("DRAVOLIOThemeStudio").WithSubItems(New String() {"Themes, materials, roles, contrast", "Public snapshot"}))
            listView.Add(DRAVOLIOListViewItem.Create("DRAVOLIOLocalization").WithSubItems(New String() {"Cultures, RTL, formats, strings", "Public snapshot"}))
            listView.Add(DRAVOLIOListViewItem.Create("DRAVOLIOMotionSystem").WithSubItems(New String() {"Tokens, timeline, reduced motion", "Public gateway"}))
            listView.Add(DRAVOLIOListViewItem.Create("DRAVOLIORenderVerification").WithSubItems(New String() {"PNG baseline/current/diff assets", "Public snapshot"}))
            ' Index 3 is the last of the four items, the render verification row.
            listView.SelectedIndex = 3
            layer.Add(listView)
        End Sub

        ''' <summary>
        ''' Paints one explicit surface visual straight onto the canvas, then adds labels and cards
        ''' to the layer on top of it. The consumer kind comes from the state key and the material
        ''' key is fixed. Both are echoed into the text so the snapshot shows which route it covers.
        ''' Nothing happens for a null context.
        ''' </summary>
        Private Shared Sub BuildSurfaceMaterialProofScene(context As DRAVOLIORenderVerificationCaptureContext)
            If context Is Nothing Then
                Return
            End If

            Dim scenario = context.Scenario
            Dim consumer = ResolveSurfaceMaterialProofConsumer(scenario.StateKey)
            Dim materialKey = "surface.material.crystal-ice"
            AddTitle(context.Layer, "Surface visual runtime proof", "Official Render Verification catch-up for VisualSurface public material routes through the Surface Visual runtime.")

            ' The band spans the page with 44 px side margins and runs from y 142 to 292. The
            ' three labels at y 168, 210 and 250 fall inside it.
            Dim bounds = New SKRect(44.0F, 142.0F, scenario.WidthPx - 44, 292.0F)
            DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawExplicitSurfaceVisual(
                context.Canvas,
                context.ThemeContext,
                bounds,
                consumer,
                materialKey,
                scenario.DpiScale,
                20.0F,
                1.0F,
                DRAVOLIOSurfaceRole.Unknown,
                5,
                4,
                DRAVOLIOSurfaceFrameStrength.Level3,
                True)

            Dim title = DRAVOLIOLabel.Create(DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(consumer)).WithBounds(70.0F, 168.0F, 720.0F, 30.0F)
            title.LabelVariant = DRAVOLIOLabelVariant.Heading
            title.TextRole = DRAVOLIOLabelTextRole.Primary
            title.FontWeight = 700
            context.Layer.Add(title)

            ' The route label shows StateKey as given, not the trimmed, lowercased form used to
            ' choose the consumer.
            Dim routeLabel = DRAVOLIOLabel.Create("Material: " & materialKey & "  |  Route: DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual  |  State: " & scenario.StateKey).WithBounds(70.0F, 210.0F, 800.0F, 26.0F)
            routeLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
            routeLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
            context.Layer.Add(routeLabel)

            Dim explanation = DRAVOLIOLabel.Create("Proof maps one runtime surface visual consumer + public gateway family to a registered RenderVerification scene.").WithBounds(70.0F, 250.0F, 800.0F, 26.0F)
            explanation.LabelVariant = DRAVOLIOLabelVariant.Caption
            explanation.TextRole = DRAVOLIOLabelTextRole.Secondary
            context.Layer.Add(explanation)

            ' The three cards step 262 px apart (238 wide plus a 24 px gap), at x 44, 306 and 568.
            ' The consumer appears under its enum name from ToString.
            AddSurfaceMaterialProofConsumerCard(context.Layer, "Consumer", consumer.ToString(), 44.0F, 324.0F, 238.0F)
            AddSurfaceMaterialProofConsumerCard(context.Layer, "Component key", scenario.ComponentKey, 306.0F, 324.0F, 238.0F)
            AddSurfaceMaterialProofConsumerCard(context.Layer, "Public proof", "gateway covered", 568.0F, 324.0F, 238.0F)
        End Sub

        ''' <summary>
        ''' Card with a 22-high secondary caption and a bold 28-high value placed 28 px below it.
        ''' Nothing is added when the layer is missing.
        ''' </summary>
        Private Shared Sub AddSurfaceMaterialProofConsumerCard(layer As ControlsLayer, title As String, value As String, x As Single, y As Single, width As Single)
            If layer Is Nothing Then
                Return
            End If

            Dim caption = DRAVOLIOLabel.Create(title).WithBounds(x, y, width, 22.0F)
            caption.LabelVariant = DRAVOLIOLabelVariant.Caption
            caption.TextRole = DRAVOLIOLabelTextRole.Secondary
            layer.Add(caption)

            Dim label = DRAVOLIOLabel.Create(value).WithBounds(x, y + 28.0F, width, 28.0F)
            label.LabelVariant = DRAVOLIOLabelVariant.Body
            label.TextRole = DRAVOLIOLabelTextRole.Primary
            label.FontWeight = 700
            layer.Add(label)
        End Sub

        ''' <summary>
        ''' Trims and lowercases the key before matching, so ' Toast-Crystal ' selects ToastSurface.
        ''' Null, empty and unknown keys fall back to BackgroundSurface, the same result as
        ''' 'background-crystal'.
        ''' </summary>
        Private Shared Function ResolveSurfaceMaterialProofConsumer(stateKey As String) As DRAVOLIOSurfaceTreatmentConsumerKind
            Select Case If(stateKey, String.Empty).Trim().ToLowerInvariant()
                Case "background-crystal" : Return DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface
                Case "application-chrome-crystal" : Return DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface
                Case "panel-shell-crystal" : Return DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface
                Case "progress-crystal" : Return DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
                Case "card-crystal" : Return DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface
                Case "toast-crystal" : Return DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface
                Case "tooltip-crystal" : Return DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface
                Case "topbar-crystal" : Return DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface
                Case "toolbar-crystal" : Return DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface
                Case "groupbox-crystal" : Return DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
                Case Else : Return DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface
            End Select
        End Function

        ''' <summary>
        ''' Runs the responsive layout audit and shows its report in three parts: a summary strip at
        ''' y 132, a header at y 164, and up to 14 matrix rows from y 182, 24 px apart. The state
        ''' key changes only the mode label; the audit call is the same for every state.
        ''' </summary>
        Private Shared Sub BuildResponsiveLayoutMatrixScene(layer As ControlsLayer, stateKey As String)
            If layer Is Nothing Then Return

            Dim report = DRAVOLIOResponsiveLayoutConsumptionAuditor.AuditConsumption()
            Dim modeLabel = ResolveResponsiveMatrixModeLabel(stateKey)

            AddTitle(layer, "Responsive layout consumption", "SizeProfile + available bounds must reach the inner LayoutPlan/render path. Mode proof: " & modeLabel)

            AddResponsiveSummaryRow(layer, report, modeLabel)
            AddResponsiveMatrixHeader(layer)

            Dim rowY As Single = 182.0F
            Dim rowIndex = 0
            ' Null items are skipped without using a row slot, so rowIndex counts only rows
            ' actually drawn. The loop stops at 14 rows, which puts the last row at y 494 (182 +
            ' 13 * 24).
            For Each item In report.Items
                If item Is Nothing Then Continue For
                If rowIndex >= 14 Then Exit For
                AddResponsiveMatrixRow(layer, item, 44.0F, rowY + rowIndex * 24.0F, rowIndex)
                rowIndex += 1
            Next

            ' The overflow note compares TotalItems with the rows drawn. For example, 20 tracked
            ' items with 14 rows shown gives '+ 6', placed at y 528 (182 + 14 * 24 + 10).
            If report.TotalItems > rowIndex Then
                Dim moreLabel = DRAVOLIOLabel.Create("+ " & (report.TotalItems - rowIndex).ToString(Globalization.CultureInfo.InvariantCulture) & " additional responsive consumers are tracked by the audit.").WithBounds(44.0F, rowY + rowIndex * 24.0F + 10.0F, 820.0F, 24.0F)
                moreLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
                moreLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
                layer.Add(moreLabel)
            End If
        End Sub

        ''' <summary>
        ''' Eight caption/value cells run left to right from x 44, each starting a small gap after
        ''' the previous one ends. For example, Mode spans 44 to 170 and Tracked starts at 184.
        ''' 'Review' adds partial and pending items, and Gate reads 'closed' only when the report is
        ''' closed for lockdown.
        ''' </summary>
        Private Shared Sub AddResponsiveSummaryRow(layer As ControlsLayer, report As DRAVOLIOResponsiveLayoutConsumptionReport, modeLabel As String)
            Dim x As Single = 44.0F
            AddResponsiveSummaryCell(layer, "Mode", modeLabel, x, 132.0F, 126.0F)
            AddResponsiveSummaryCell(layer, "Tracked", report.TotalItems.ToString(Globalization.CultureInfo.InvariantCulture), x + 140.0F, 132.0F, 86.0F)
            AddResponsiveSummaryCell(layer, "Locked", report.LockedItems.ToString(Globalization.CultureInfo.InvariantCulture), x + 238.0F, 132.0F, 86.0F)
            AddResponsiveSummaryCell(layer, "Proof", report.ProofOnlyItems.ToString(Globalization.CultureInfo.InvariantCulture), x + 336.0F, 132.0F, 78.0F)
            AddResponsiveSummaryCell(layer, "Review", (report.PartialItems + report.PendingItems).ToString(Globalization.CultureInfo.InvariantCulture), x + 426.0F, 132.0F, 82.0F)
            AddResponsiveSummaryCell(layer, "Profile", report.ProfileConsumerItems.ToString(Globalization.CultureInfo.InvariantCulture), x + 520.0F, 132.0F, 82.0F)
            AddResponsiveSummaryCell(layer, "Tiny", report.TinyProtectedItems.ToString(Globalization.CultureInfo.InvariantCulture), x + 614.0F, 132.0F, 68.0F)
            Dim gateText = If(report.IsClosedForResponsiveLockdown, "closed", "review")
            AddResponsiveSummaryCell(layer, "Gate", gateText, x + 694.0F, 132.0F, 84.0F)
        End Sub

        ''' <summary>
        ''' The caption is 18 px high and the value sits directly below it at y + 18, in the bold
        ''' Subtitle variant.
        ''' </summary>
        Private Shared Sub AddResponsiveSummaryCell(layer As ControlsLayer, caption As String, value As String, x As Single, y As Single, width As Single)
            Dim captionLabel = DRAVOLIOLabel.Create(caption).WithBounds(x, y, width, 18.0F)
            captionLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
            captionLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
            layer.Add(captionLabel)
            Dim valueLabel = DRAVOLIOLabel.Create(value).WithBounds(x, y + 18.0F, width, 26.0F)
            valueLabel.LabelVariant = DRAVOLIOLabelVariant.Subtitle
            valueLabel.TextRole = DRAVOLIOLabelTextRole.Primary
            valueLabel.FontWeight = 700
            layer.Add(valueLabel)
        End Sub

        ''' <summary>
        ''' Header x positions must equal 44 plus the offsets in AddResponsiveMatrixRow. For
        ''' example, Family is at 222 = 44 + 178, Status at 330 = 44 + 286, and Evidence at 614 = 44
        ''' + 570. Change both together or the columns drift apart.
        ''' </summary>
        Private Shared Sub AddResponsiveMatrixHeader(layer As ControlsLayer)
            AddResponsiveHeaderLabel(layer, "Component", 44.0F, 164.0F, 166.0F)
            AddResponsiveHeaderLabel(layer, "Family", 222.0F, 164.0F, 96.0F)
            AddResponsiveHeaderLabel(layer, "Status", 330.0F, 164.0F, 70.0F)
            AddResponsiveHeaderLabel(layer, "Plan", 412.0F, 164.0F, 56.0F)
            AddResponsiveHeaderLabel(layer, "Profile", 480.0F, 164.0F, 62.0F)
            AddResponsiveHeaderLabel(layer, "Tiny", 554.0F, 164.0F, 48.0F)
            AddResponsiveHeaderLabel(layer, "Evidence", 614.0F, 164.0F, 290.0F)
        End Sub

        Private Shared Sub AddResponsiveHeaderLabel(layer As ControlsLayer, text As String, x As Single, y As Single, width As Single)
            Dim label = DRAVOLIOLabel.Create(text).WithBounds(x, y, width, 20.0F)
            label.LabelVariant = DRAVOLIOLabelVariant.Caption
            label.TextRole = DRAVOLIOLabelTextRole.Secondary
            label.FontWeight = 700
            layer.Add(label)
        End Sub

        ''' <summary>
        ''' Cell widths match the header widths. Flags become short words, but a missing layout plan
        ''' reads 'inline' rather than 'no'. Evidence is shortened to fit the 290-wide last column.
        ''' </summary>
        Private Shared Sub AddResponsiveMatrixRow(layer As ControlsLayer, item As DRAVOLIOResponsiveLayoutConsumptionItem, x As Single, y As Single, index As Integer)
            AddResponsiveCell(layer, item.ComponentName, x, y, 166.0F, True)
            AddResponsiveCell(layer, item.Kind.ToString(), x + 178.0F, y, 96.0F, False)
            AddResponsiveCell(layer, item.Status.ToString(), x + 286.0F, y, 70.0F, False)
            AddResponsiveCell(layer, If(item.HasLayoutPlan, "yes", "inline"), x + 368.0F, y, 56.0F, False)
            AddResponsiveCell(layer, If(item.UsesResponsiveProfile, "yes", "no"), x + 436.0F, y, 62.0F, False)
            AddResponsiveCell(layer, If(item.ProtectsTinyBounds, "yes", "no"), x + 510.0F, y, 48.0F, False)
            AddResponsiveCell(layer, ShortenResponsiveEvidence(item.Evidence), x + 570.0F, y, 290.0F, False)
        End Sub

        ''' <summary>
        ''' Null text becomes an empty label. Strong cells (the component name) use bold Body text
        ''' with primary ink; all other cells use secondary Caption text.
        ''' </summary>
        Private Shared Sub AddResponsiveCell(layer As ControlsLayer, text As String, x As Single, y As Single, width As Single, strong As Boolean)
            Dim cell = DRAVOLIOLabel.Create(If(text, String.Empty)).WithBounds(x, y, width, 22.0F)
            cell.LabelVariant = If(strong, DRAVOLIOLabelVariant.Body, DRAVOLIOLabelVariant.Caption)
            cell.TextRole = If(strong, DRAVOLIOLabelTextRole.Primary, DRAVOLIOLabelTextRole.Secondary)
            If strong Then cell.FontWeight = 700
            layer.Add(cell)
        End Sub

        ''' <summary>
        ''' Uses the same trim and lowercase normalization as the surface consumer lookup. Unknown
        ''' or missing keys show 'Responsive matrix'.
        ''' </summary>
        Private Shared Function ResolveResponsiveMatrixModeLabel(stateKey As String) As String
            Select Case If(stateKey, String.Empty).Trim().ToLowerInvariant()
                Case "full" : Return "Full / default profile"
                Case "compact" : Return "Compact profile"
                Case "minimal" : Return "Minimal available bounds"
                Case "collapsed" : Return "Collapsed / tiny guard"
                Case Else : Return "Responsive matrix"
            End Select
        End Function

        ''' <summary>
        ''' Text of up to 58 characters is kept. Longer text is cut to 57 characters plus an
        ''' ellipsis, so the result is never longer than 58; a 70-character string becomes its first
        ''' 57 characters followed by '…'.
        ''' </summary>
        Private Shared Function ShortenResponsiveEvidence(value As String) As String
            Dim text = If(value, String.Empty).Trim()
            If text.Length <= 58 Then
                Return text
            End If

            Return text.Substring(0, 57) & "…"
        End Function

        ''' <summary>
        ''' Title band used by every scene except the top bar one. It places a Heading at y 74 and a
        ''' Caption at y 100, both below the rule DrawSceneHeader paints at y 66. Scenes place their
        ''' own content from about y 112 downward.
        ''' </summary>
        Private Shared Sub AddTitle(layer As ControlsLayer, title As String, subtitle As String)
            Dim titleLabel = DRAVOLIOLabel.Create(title).WithBounds(44.0F, 74.0F, 760.0F, 28.0F)
            titleLabel.LabelVariant = DRAVOLIOLabelVariant.Heading
            titleLabel.TextRole = DRAVOLIOLabelTextRole.Primary
            layer.Add(titleLabel)

            Dim subtitleLabel = DRAVOLIOLabel.Create(subtitle).WithBounds(44.0F, 100.0F, 790.0F, 22.0F)
            subtitleLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
            subtitleLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
            layer.Add(subtitleLabel)
        End Sub

        ''' <summary>
        ''' Maps an index onto seven system names by index Mod 7: 1 gives Virtualization, 2 gives
        ''' DataGrid, and 7 gives Render Verification. A negative index yields a negative remainder
        ''' in VB, so it lands in Case Else.
        ''' </summary>
        Private Shared Function ResolveSystemName(index As Integer) As String
            Select Case index Mod 7
                Case 0
                    Return "Render Verification"
                Case 1
                    Return "Virtualization"
                Case 2
                    Return "DataGrid"
                Case 3
                    Return "Theme Studio"
                Case 4
                    Return "Localization"
                Case 5
                    Return "FileExplorer"
                Case Else
                    Return "TopBar"
            End Select
        End Function

        Private Shared Function CreateTinyPreviewBitmap() As SKBitmap
            Dim bitmap = New SKBitmap(240, 140, False)
            Using canvas = New SKCanvas(bitmap)
                canvas.Clear(New SKColor(248, 251, 255))
                Using paint = New SKPaint() With {.IsAntialias = True}
                    paint.Color = New SKColor(54, 104, 224)
                    paint.Style = SKPaintStyle.Fill
                    canvas.DrawRoundRect(New SKRect(24.0F, 24.0F, 216.0F, 116.0F), 18.0F, 18.0F, paint)
                    paint.Color = SKColors.White
                    paint.TextSize = 22.0F
                    paint.Typeface = SKTypeface.FromFamilyName("Segoe UI", New SKFontStyle(700, 5, SKFontStyleSlant.Upright))
                    canvas.DrawText("DRAVOLIO", 92.0F, 80.0F, paint)
                End Using
            End Using
            Return bitmap
        End Function

        ''' <summary>
        ''' Draws a light background, a 68 by 48 rounded rectangle in the given color, and a
        ''' semi-transparent white circle at (48, 36), the bitmap's center. The canvas and paint are
        ''' disposed here; the returned bitmap belongs to the caller.
        ''' </summary>
        Private Shared Function CreateTileBitmap(color As SKColor) As SKBitmap
            Dim bitmap = New SKBitmap(96, 72, False)
            Using canvas = New SKCanvas(bitmap)
                canvas.Clear(New SKColor(247, 250, 254))
                Using paint = New SKPaint() With {.IsAntialias = True}
                    paint.Color = color
                    paint.Style = SKPaintStyle.Fill
                    canvas.DrawRoundRect(New SKRect(14.0F, 12.0F, 82.0F, 60.0F), 14.0F, 14.0F, paint)
                    paint.Color = New SKColor(255, 255, 255, 180)
                    canvas.DrawCircle(48.0F, 36.0F, 14.0F, paint)
                End Using
            End Using
            Return bitmap
        End Function

        ''' <summary>
        ''' Renders one component descriptor from the scenario's tags, reading each through
        ''' ResolveScenarioTag with a fallback, so a scenario without tags still produces a full
        ''' card. The type falls back to the display name with the 'Component proof:' prefix
        ''' removed, and FullName falls back to that type.
        ''' </summary>
        Private Shared Sub BuildComponentDescriptorProofScene(layer As ControlsLayer, scenario As DRAVOLIORenderVerificationScenario)
            If layer Is Nothing OrElse scenario Is Nothing Then Return

            Dim componentType = ResolveScenarioTag(scenario, "Type", scenario.DisplayName.Replace("Component proof:", String.Empty).Trim())
            Dim category = ResolveScenarioTag(scenario, "Category", "Component")
            Dim route = ResolveScenarioTag(scenario, "Route", "DescriptorProof")
            Dim visualRoute = ResolveScenarioTag(scenario, "VisualRoute", scenario.ComponentKey & " / " & scenario.StateKey)
            Dim controlKind = ResolveScenarioTag(scenario, "ControlKind", "not declared")
            Dim surfaceFamily = ResolveScenarioTag(scenario, "SurfaceFamily", "None")
            Dim materialRole = ResolveScenarioTag(scenario, "MaterialRole", "None")
            Dim interactionRole = ResolveScenarioTag(scenario, "InteractionRole", "Passive")
            Dim inputRole = ResolveScenarioTag(scenario, "InputRole", "Passive")
            Dim focusRole = ResolveScenarioTag(scenario, "FocusRole", "NotFocusable")
            Dim fullName = ResolveScenarioTag(scenario, "FullName", componentType)

            AddTitle(layer, "Component descriptor proof", "One official PNG row per DRAVOLIOComponentRegistry descriptor; Showcase only consumes this generated evidence.")

            Dim typeLabel = DRAVOLIOLabel.Create(componentType).WithBounds(44.0F, 138.0F, 560.0F, 34.0F)
            typeLabel.LabelVariant = DRAVOLIOLabelVariant.Heading
            typeLabel.TextRole = DRAVOLIOLabelTextRole.Primary
            layer.Add(typeLabel)

            ' Long values are cut by TrimForDisplay: to 118 characters for the full name, and to
            ' 96 for each proof row value.
            Dim fullNameLabel = DRAVOLIOLabel.Create(TrimForDisplay(fullName, 118)).WithBounds(44.0F, 172.0F, 792.0F, 24.0F)
            fullNameLabel.LabelVariant = DRAVOLIOLabelVariant.Caption
            fullNameLabel.TextRole = DRAVOLIOLabelTextRole.Secondary
            layer.Add(fullNameLabel)

            ' Three badges share the line at y 210. The category badge's tone is derived from the
            ' category text, the route badge is always Info, and the fixed 'scenario' badge is
            ' Neutral.
            AddDescriptorBadge(layer, category, ResolveDescriptorBadgeTone(category), 44.0F, 210.0F, 158.0F, 30.0F)
            AddDescriptorBadge(layer, route, DRAVOLIOToastTone.Info, 214.0F, 210.0F, 184.0F, 30.0F)
            AddDescriptorBadge(layer, "scenario", DRAVOLIOToastTone.Neutral, 410.0F, 210.0F, 116.0F, 30.0F)

            ' The visual route spans the full 792 width. The next rows at y 300 and y 338 split
            ' that width into two and three cells, and input and focus share one cell joined by '
            ' / '.
            AddDescriptorProofRow(layer, "Representative visual route", visualRoute, 44.0F, 262.0F, 792.0F)
            AddDescriptorProofRow(layer, "Control kind", controlKind, 44.0F, 300.0F, 358.0F)
            AddDescriptorProofRow(layer, "Surface family", surfaceFamily, 444.0F, 300.0F, 392.0F)
            AddDescriptorProofRow(layer, "Material role", materialRole, 44.0F, 338.0F, 244.0F)
            AddDescriptorProofRow(layer, "Interaction", interactionRole, 316.0F, 338.0F, 244.0F)
            AddDescriptorProofRow(layer, "Input / focus", inputRole & " / " & focusRole, 588.0F, 338.0F, 248.0F)
        End Sub

        ''' <summary>
        ''' Converts x, y, width and height into the left, top, right, bottom rectangle that
        ''' BoundsLogical takes. For example, (44, 210, 158, 30) becomes 44, 210, 202, 240.
        ''' </summary>
        Private Shared Sub AddDescriptorBadge(layer As ControlsLayer, text As String, tone As DRAVOLIOToastTone, x As Single, y As Single, width As Single, height As Single)
            Dim badge = DRAVOLIOBadge.Create(text, tone)
            badge.BoundsLogical = New SKRect(x, y, x + width, y + height)
            layer.Add(badge)
        End Sub

        ''' <summary>
        ''' Secondary caption with its value 17 px below it. The value is shortened to 96 characters
        ''' so long tag values stay on one line of the card.
        ''' </summary>
        Private Shared Sub AddDescriptorProofRow(layer As ControlsLayer, labelText As String, valueText As String, x As Single, y As Single, width As Single)
            Dim label = DRAVOLIOLabel.Create(labelText).WithBounds(x, y, width, 18.0F)
            label.LabelVariant = DRAVOLIOLabelVariant.Caption
            label.TextRole = DRAVOLIOLabelTextRole.Secondary
            layer.Add(label)

            Dim value = DRAVOLIOLabel.Create(TrimForDisplay(valueText, 96)).WithBounds(x, y + 17.0F, width, 24.0F)
            value.LabelVariant = DRAVOLIOLabelVariant.Body
            value.TextRole = DRAVOLIOLabelTextRole.Primary
            layer.Add(value)
        End Sub

        ''' <summary>
        ''' Runs case-insensitive substring checks in a fixed order: 'Control' first, then
        ''' 'Surface', then any of 'Float', 'Popup' or 'Overlay'. So 'Control Surface' gives Success
        ''' and 'Popup Host' gives Warning. Null or any other text gives Neutral.
        ''' </summary>
        Private Shared Function ResolveDescriptorBadgeTone(categoryName As String) As DRAVOLIOToastTone
            Dim category = If(categoryName, String.Empty)
            If category.IndexOf("Control", StringComparison.OrdinalIgnoreCase) >= 0 Then Return DRAVOLIOToastTone.Success
            If category.IndexOf("Surface", StringComparison.OrdinalIgnoreCase) >= 0 Then Return DRAVOLIOToastTone.Info
            If category.IndexOf("Float", StringComparison.OrdinalIgnoreCase) >= 0 OrElse category.IndexOf("Popup", StringComparison.OrdinalIgnoreCase) >= 0 OrElse category.IndexOf("Overlay", StringComparison.OrdinalIgnoreCase) >= 0 Then Return DRAVOLIOToastTone.Warning
            Return DRAVOLIOToastTone.Neutral
        End Function

        ''' <summary>
        ''' Looks for a 'Key=value' tag, with the key trimmed and matched as a case-insensitive
        ''' prefix. The first tag with a non-empty value after the '=' wins, so tags 'Type=' and
        ''' 'type= Button ' yield 'Button'. With no usable tag, or no tag list, the fallback is
        ''' returned, and a null fallback becomes an empty string.
        ''' </summary>
        Private Shared Function ResolveScenarioTag(scenario As DRAVOLIORenderVerificationScenario, key As String, fallback As String) As String
            If scenario Is Nothing OrElse scenario.Tags Is Nothing Then Return If(fallback, String.Empty)

            Dim prefix = (If(key, String.Empty).Trim() & "=")
            For Each tag In scenario.Tags
                If String.IsNullOrWhiteSpace(tag) OrElse Not tag.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim value = tag.Substring(prefix.Length).Trim()
                If value.Length > 0 Then Return value
            Next

            Return If(fallback, String.Empty)
        End Function

        ''' <summary>
        ''' Trims the text, then cuts anything longer than maxLength. For maxLength above 3 it keeps
        ''' maxLength - 1 characters, trims trailing spaces and adds an ellipsis, so 'Hello world'
        ''' with maxLength 7 becomes 'Hello…'. A maxLength of 1 to 3 cuts without an ellipsis, and
        ''' zero or less leaves the text whole.
        ''' </summary>
        Private Shared Function TrimForDisplay(value As String, maxLength As Integer) As String
            Dim text = If(value, String.Empty).Trim()
            If maxLength <= 0 OrElse text.Length <= maxLength Then Return text
            If maxLength <= 3 Then Return text.Substring(0, maxLength)
            Return text.Substring(0, maxLength - 1).TrimEnd() & "…"
        End Function

        ''' <summary>
        ''' Paints the fixed page header onto the canvas before the scene is built. It draws a bold
        ''' 20 px title, the scenario's display name at 12 px, and a 1 px rule at y 66 between the
        ''' 32 px side margins. One paint is reused, with its color, size and typeface changed
        ''' between draws.
        ''' </summary>
        Private Shared Sub DrawSceneHeader(canvas As SKCanvas, scenario As DRAVOLIORenderVerificationScenario)
            Using paint = New SKPaint() With {.IsAntialias = True}
                paint.Color = HeaderInk
                paint.TextSize = 20.0F
                paint.Typeface = SKTypeface.FromFamilyName("Segoe UI", New SKFontStyle(700, 5, SKFontStyleSlant.Upright))
                canvas.DrawText("Privarex UI Render Verification", 32.0F, 36.0F, paint)

                paint.Color = CaptionInk
                paint.TextSize = 12.0F
                paint.Typeface = SKTypeface.FromFamilyName("Segoe UI")
                canvas.DrawText(scenario.DisplayName, 32.0F, 58.0F, paint)

                paint.Color = RuleColor
                paint.StrokeWidth = 1.0F
                canvas.DrawLine(32.0F, 66.0F, scenario.WidthPx - 32, 66.0F, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Matches whole tags, ignoring case, unlike the prefix match in ResolveScenarioTag.
        ''' 'DescriptorProof' matches but 'DescriptorProof=yes' does not. A missing tag list returns
        ''' False.
        ''' </summary>
        Private Shared Function HasScenarioTag(scenario As DRAVOLIORenderVerificationScenario, value As String) As Boolean
            If scenario Is Nothing OrElse scenario.Tags Is Nothing Then Return False
            For Each tag In scenario.Tags
                If String.Equals(tag, value, StringComparison.OrdinalIgnoreCase) Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Footer on the baseline HeightPx - 20. The scenario id is left-aligned at x 32. The
        ''' source label is right-aligned by subtracting its measured width from the right margin:
        ''' for a 1280 px wide scenario and a 220 px label, it starts at 1028 (1280 - 32 - 220).
        ''' </summary>
        Private Shared Sub DrawSceneFooter(canvas As SKCanvas, scenario As DRAVOLIORenderVerificationScenario)
            Using paint = New SKPaint() With {.IsAntialias = True}
                paint.Color = CaptionInk
                paint.TextSize = 11.0F
                paint.Typeface = SKTypeface.FromFamilyName("Segoe UI")
                canvas.DrawText(scenario.Id, 32.0F, scenario.HeightPx - 20, paint)

                ' The label depends only on the exact 'DescriptorProof' tag, so descriptor proof
                ' scenes are labeled differently from control captures.
                Dim sourceLabel = If(HasScenarioTag(scenario, "DescriptorProof"), "DRAVOLIOComponentRegistry descriptor proof", "real Privarex UI control capture")
                Dim textWidth = paint.MeasureText(sourceLabel)
                canvas.DrawText(sourceLabel, scenario.WidthPx - 32 - textWidth, scenario.HeightPx - 20, paint)
            End Using
        End Sub
    End Class
End Namespace
