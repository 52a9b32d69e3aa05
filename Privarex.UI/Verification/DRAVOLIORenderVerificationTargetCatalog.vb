Namespace Verification
    ''' <summary>Builds real-runtime snapshot targets for verification.</summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationTargetCatalog
        ''' <summary>
        ''' The class has only Shared factory functions, and the private empty constructor keeps
        ''' other code from creating instances of it.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' This order is the order targets run in and report progress. Each call builds new target
        ''' and scenario instances.
        ''' </summary>
        Friend Shared Function CreateShowcaseTargets() As IReadOnlyList(Of DRAVOLIORenderVerificationTarget)
            ' The array literal holds twelve targets, and a VB array already implements
            ' IReadOnlyList, so it is returned directly. Each factory below runs once per call,
            ' from left to right. A target added to this list also shows up through
            ' CreateAllTargets, because that function forwards here.
            Return {
                CreateComponentDescriptorProofTarget(),
                CreateApplicationShellTarget(),
                CreateCoreControlsTarget(),
                CreateSurfaceMatrixTarget(),
                CreateSurfaceMaterialProofTarget(),
                CreateAdvancedInputsTarget(),
                CreateItemSurfacesTarget(),
                CreateNavigationSurfacesTarget(),
                CreateLocalizationMatrixTarget(),
                CreateResponsiveLayoutTarget(),
                CreateProductSystemsTarget(),
                CreateMotionSystemProofTarget()
            }
        End Function

        ''' <summary>
        ''' Returns exactly the showcase set.
        ''' </summary>
        Friend Shared Function CreateAllTargets() As IReadOnlyList(Of DRAVOLIORenderVerificationTarget)
            ' The call forwards straight to CreateShowcaseTargets, so both entry points give the
            ' same twelve targets in the same order. Each call still runs every factory again
            ' rather than reusing an earlier result.
            Return CreateShowcaseTargets()
        End Function

        ''' <summary>
        ''' Builds one scenario per registry descriptor, in registry order. Descriptors for which
        ''' the planner returns Nothing are skipped. If all are skipped, the target has no scenarios
        ''' and adds nothing to the scenario count.
        ''' </summary>
        Private Shared Function CreateComponentDescriptorProofTarget() As DRAVOLIORenderVerificationTarget
            ' The list starts empty and grows only with scenarios the planner actually produced.
            ' It is then handed to the target as built, with no copy made here.
            Dim scenarios As New List(Of DRAVOLIORenderVerificationScenario)()
            ' Scenario order inside this target follows the order in which the registry's
            ' Components sequence yields descriptors, so reordering the registry reorders this
            ' target's scenarios.
            For Each descriptor In Privarex.UI.Architecture.DRAVOLIOComponentRegistry.Components
                ' The planner makes the decision for each descriptor. This loop adds no filtering
                ' of its own beyond the Nothing check that follows.
                Dim descriptorScenario = DRAVOLIORenderVerificationDescriptorScenarioPlanner.CreateScenario(descriptor)
                If descriptorScenario IsNot Nothing Then
                    scenarios.Add(descriptorScenario)
                End If
            Next

            ' The id and display name are fixed strings, while the scenario list is whatever the
            ' registry and planner produced at call time. Its length can therefore change without
            ' any edit to this catalog.
            Return New DRAVOLIORenderVerificationTarget(
                "component-descriptor-visual-proof",
                "Component descriptor visual proof",
                scenarios)
        End Function

        ''' <summary>
        ''' Width and height are the exact bitmap size the capture must return. Any other size makes
        ''' the scenario Invalid.
        ''' </summary>
        Private Shared Function CreateApplicationShellTarget() As DRAVOLIORenderVerificationTarget
            ' Both shell scenarios use the short Scenario overload, so they render with theme
            ' "default" at scale 1.0. Both carry the Phase1 tag plus component-specific tags.
            Return New DRAVOLIORenderVerificationTarget(
                "application-shell",
                "Application shell",
                {
                    Scenario("showcase-real-topbar-light-1x", "DRAVOLIOTopBar", "Real DRAVOLIO TopBar chrome", "standard", 900, 320, "Phase1", "Shell", "TopBar", "RealComponent"),
                    Scenario("showcase-real-toolbar-light-1x", "DRAVOLIOToolbar", "Real toolbar and path display", "navigation", 900, 340, "Phase1", "Toolbar", "PathDisplay", "RealControl")
                })
        End Function

        ''' <summary>
        ''' The 125 DPI button scenario is the 900x380 light scenario scaled by 1.25, which gives
        ''' 1125x475. Keep the two in step if either size changes.
        ''' </summary>
        Private Shared Function CreateCoreControlsTarget() As DRAVOLIORenderVerificationTarget
            ' The first seven scenarios use the short overload at theme "default" and scale 1.0.
            ' The last one passes "DRAVOLIOSignature" and 1.25F explicitly. It reuses the
            ' component key DRAVOLIOButton and the state key "variants" from the first scenario,
            ' so only its id, theme, scale and size set it apart. It also adds the DPI125 and
            ' ThemeMatrix tags.
            Return New DRAVOLIORenderVerificationTarget(
                "core-controls",
                "Core controls",
                {
                    Scenario("showcase-real-buttons-light-1x", "DRAVOLIOButton", "Real DRAVOLIOButton variants", "variants", 900, 380, "Phase1", "Controls", "Button", "RealControl"),
                    Scenario("showcase-real-choice-controls-light-1x", "DRAVOLIOChoiceControls", "Real checkbox, radio, and toggle controls", "choice", 900, 380, "Phase1", "Controls", "CheckBox", "RadioButton", "ToggleSwitch", "RealControl"),
                    Scenario("showcase-real-text-inputs-light-1x", "DRAVOLIOTextInputs", "Real text input family", "inputs", 900, 420, "Phase1", "Controls", "TextBox", "SearchTextBox", "PasswordTextBox", "NumericTextBox", "RealControl"),
                    Scenario("showcase-real-selectors-light-1x", "DRAVOLIOSelectors", "Real tabs and segmented selection", "selectors", 900, 360, "Phase1", "Controls", "Tabs", "SegmentedControl", "RealControl"),
                    Scenario("showcase-real-progress-light-1x", "DRAVOLIOProgress", "Real progress and operation feedback", "feedback", 900, 360, "Phase1", "Feedback", "ProgressBar", "OperationProgressBox", "RealControl"),
                    Scenario("showcase-real-tooltip-light-1x", "DRAVOLIOTooltip", "Real DRAVOLIO tooltip float", "hover", 900, 360, "Phase1", "Feedback", "Tooltip", "Float", "RealControl"),
                    Scenario("showcase-real-interaction-states-light-1x", "DRAVOLIOInteractionStates", "Real interaction and disabled states", "states", 900, 380, "Phase1", "Controls", "States", "Disabled", "ReadOnly", "RealControl"),
                    Scenario("showcase-real-buttons-signature-125dpi", "DRAVOLIOButton", "DRAVOLIOButton variants at DRAVOLIO Signature 125 DPI", "variants", "DRAVOLIOSignature", 1.25F, 1125, 475, "Phase1", "Controls", "Button", "DPI125", "ThemeMatrix", "RealControl")
                })
        End Function

        ''' <summary>
        ''' The signature scenario is 940x440 times 1.25, which gives 1175x550.
        ''' </summary>
        Private Shared Function CreateSurfaceMatrixTarget() As DRAVOLIORenderVerificationTarget
            ' Both scenarios share the component key DRAVOLIOSurfaces and the state key
            ' "surface-matrix". They differ only in id, theme, scale, size and a few tags, with
            ' DPI125 and ThemeMatrix on the signature one.
            Return New DRAVOLIORenderVerificationTarget(
                "surface-matrix",
                "Surface matrix",
                {
                    Scenario("showcase-real-surfaces-light-1x", "DRAVOLIOSurfaces", "Real surface, background, and group container matrix", "surface-matrix", 940, 440, "Phase1", "Surfaces", "Background", "GroupBox", "SurfaceVisual", "RealControl"),
                    Scenario("showcase-real-surfaces-signature-125dpi", "DRAVOLIOSurfaces", "Real surface matrix at DRAVOLIO Signature 125 DPI", "surface-matrix", "DRAVOLIOSignature", 1.25F, 1175, 550, "Phase1", "Surfaces", "DPI125", "ThemeMatrix", "GroupBox", "SurfaceVisual", "RealControl")
                })
        End Function

        ''' <summary>
        ''' Ten material scenarios go through SurfaceMaterialProofScenario, one per surface
        ''' consumer. Each state key ends in "-crystal" and also becomes the id suffix, so state
        ''' keys here must stay unique across the ten to keep the ids unique.
        ''' </summary>
        Private Shared Function CreateSurfaceMaterialProofTarget() As DRAVOLIORenderVerificationTarget
            ' Each row passes a state key, a consumer tag naming the surface, and a display name.
            ' The helper fixes the component key, the 980x430 size and the five shared tags.
            Return New DRAVOLIORenderVerificationTarget(
                "surface-material-proof",
                "Surface material proof",
                {
                    SurfaceMaterialProofScenario("background-crystal", "BackgroundSurface", "Background surface explicit material"),
                    SurfaceMaterialProofScenario("application-chrome-crystal", "ApplicationChromeSurface", "Application chrome explicit material"),
                    SurfaceMaterialProofScenario("panel-shell-crystal", "PanelShellSurface", "PanelShell explicit material"),
                    SurfaceMaterialProofScenario("progress-crystal", "ProgressSurface", "Progress container explicit material"),
                    SurfaceMaterialProofScenario("card-crystal", "CardSurface", "Card surface explicit material"),
                    SurfaceMaterialProofScenario("toast-crystal", "ToastSurface", "Toast surface explicit material"),
                    SurfaceMaterialProofScenario("tooltip-crystal", "TooltipSurface", "Tooltip surface explicit material"),
                    SurfaceMaterialProofScenario("topbar-crystal", "TopBarSurface", "TopBar chrome explicit material"),
                    SurfaceMaterialProofScenario("toolbar-crystal", "ToolbarSurface", "Toolbar strip explicit material"),
                    SurfaceMaterialProofScenario("groupbox-crystal", "GroupBoxSurface", "GroupBox container explicit material")
                })
        End Function

        ''' <summary>
        ''' The target holds a single scenario at 940x440, the same size as the light surface-matrix
        ''' scenario. It renders with theme "default" at scale 1.0.
        ''' </summary>
        Private Shared Function CreateAdvancedInputsTarget() As DRAVOLIORenderVerificationTarget
            Return New DRAVOLIORenderVerificationTarget(
                "advanced-inputs",
                "Advanced inputs",
                {
                    Scenario("showcase-real-advanced-inputs-light-1x", "DRAVOLIOAdvancedInputs", "Real path textbox and color picker surfaces", "advanced-inputs", 940, 440, "Phase1", "Inputs", "PathTextBox", "ColorPicker", "Validation", "RealControl")
                })
        End Function

        ''' <summary>
        ''' Contributed DataGrid scenarios are added after the four built-in item scenarios. They
        ''' run after them.
        ''' </summary>
        Private Shared Function CreateItemSurfacesTarget() As DRAVOLIORenderVerificationTarget
            ' The collection initializer adds the four built-in scenarios in the order written.
            ' The listbox and listview entries carry both Phase1 and Phase2 tags, while the
            ' treeview and tilebox entries carry only Phase1.
            Dim scenarios As New List(Of DRAVOLIORenderVerificationScenario) From {
                Scenario("showcase-real-listbox-light-1x", "DRAVOLIOListBox", "Real DRAVOLIOListBox selection", "listbox", 900, 380, "Phase1", "Phase2", "ListBox", "RealControl"),
                Scenario("showcase-real-listview-light-1x", "DRAVOLIOListView", "Real DRAVOLIOListView details", "details", 900, 380, "Phase1", "Phase2", "ListView", "RealControl"),
                Scenario("showcase-real-treeview-light-1x", "DRAVOLIOTreeView", "Real DRAVOLIOTreeView hierarchy", "tree", 900, 380, "Phase1", "TreeView", "RealControl"),
                Scenario("showcase-real-tilebox-light-1x", "DRAVOLIOTileBox", "Real DRAVOLIOTileBox gallery", "tiles", 900, 420, "Phase1", "TileBox", "Gallery", "RealControl")
            }
            ' List.AddRange appends the contribution's scenarios in the order its sequence yields
            ' them. AddRange rejects a null sequence, so the contribution has to return a
            ' sequence, even an empty one, for this target to be built.
            scenarios.AddRange(Privarex.UI.Components.DRAVOLIODataGridRenderVerificationCatalogContribution.CreateShowcaseScenarios())

            ' The combined list goes to the target as is, so the item-surfaces scenario count is
            ' four plus however many scenarios the contribution returns.
            Return New DRAVOLIORenderVerificationTarget(
                "item-surfaces",
                "Item surfaces",
                scenarios)
        End Function

        ''' <summary>
        ''' Both navigation scenarios are 980 pixels wide, wider than the 900-pixel controls. The
        ''' file picker is 560 high against the explorer's 520, and each uses its own component key
        ''' and state key.
        ''' </summary>
        Private Shared Function CreateNavigationSurfacesTarget() As DRAVOLIORenderVerificationTarget
            Return New DRAVOLIORenderVerificationTarget(
                "navigation-surfaces",
                "Navigation surfaces",
                {
                    Scenario("showcase-real-file-explorer-light-1x", "DRAVOLIOFileExplorer", "Real DRAVOLIOFileExplorer view", "details", 980, 520, "Phase1", "FileExplorer", "Navigation", "RealControl"),
                    Scenario("showcase-real-file-picker-light-1x", "DRAVOLIOFilePicker", "Real DRAVOLIOFilePicker surface", "open-file", 980, 560, "Phase1", "FilePicker", "Navigation", "RealControl")
                })
        End Function

        ''' <summary>
        ''' This single scenario is tagged Phase6 along with localization, RTL and product-layer
        ''' tags. It renders with theme "default" at scale 1.0 through the short overload.
        ''' </summary>
        Private Shared Function CreateLocalizationMatrixTarget() As DRAVOLIORenderVerificationTarget
            ' The target's display name, "Localization and RTL matrix", differs from its id,
            ' "localization-matrix". The id and the name are separate arguments, so changing one
            ' does not change the other.
            Return New DRAVOLIORenderVerificationTarget(
                "localization-matrix",
                "Localization and RTL matrix",
                {
                    Scenario("showcase-localization-rtl-snapshot-light-1x", "DRAVOLIOLocalizationRtl", "Localization / RTL product-layer snapshot surface", "rtl-snapshot", 940, 420, "Phase6", "Localization", "RTL", "MirroredLayout", "ProductLayer", "SnapshotReadiness", "ProductSnapshot", "AttachPageLifecycleSeparate")
                })
        End Function

        ''' <summary>
        ''' Sizes shrink from 940x560 to 420x420. Each scenario exercises a smaller layout profile
        ''' under a distinct state key.
        ''' </summary>
        Private Shared Function CreateResponsiveLayoutTarget() As DRAVOLIORenderVerificationTarget
            ' The widths step 940, 760, 560 and 420, and the heights step 560, 520, 480 and 420.
            ' All four scenarios share one component key and carry the Gate tag, so the state key
            ' is what selects the layout profile. The collapsed scenario swaps the LayoutPlan tag
            ' for NoClipping.
            Return New DRAVOLIORenderVerificationTarget(
                "responsive-layout-matrix",
                "Responsive layout matrix",
                {
                    Scenario("showcase-responsive-layout-full-light-1x", "DRAVOLIOResponsiveLayoutMatrix", "Responsive layout consumption - full bounds", "full", 940, 560, "ResponsiveLayout", "SizeProfile", "Full", "LayoutPlan", "Gate"),
                    Scenario("showcase-responsive-layout-compact-light-1x", "DRAVOLIOResponsiveLayoutMatrix", "Responsive layout consumption - compact profile", "compact", 760, 520, "ResponsiveLayout", "SizeProfile", "Compact", "LayoutPlan", "Gate"),
                    Scenario("showcase-responsive-layout-minimal-light-1x", "DRAVOLIOResponsiveLayoutMatrix", "Responsive layout consumption - minimal bounds", "minimal", 560, 480, "ResponsiveLayout", "TinyBounds", "Minimal", "LayoutPlan", "Gate"),
                    Scenario("showcase-responsive-layout-collapsed-light-1x", "DRAVOLIOResponsiveLayoutMatrix", "Responsive layout consumption - collapsed guard", "collapsed", 420, 420, "ResponsiveLayout", "TinyBounds", "Collapsed", "NoClipping", "Gate")
                })
        End Function

        ''' <summary>
        ''' The scenario uses the component key DRAVOLIOProductSystems with the state key
        ''' "snapshot". The motion target reuses that same component key, so the state key is what
        ''' keeps this scenario apart from those.
        ''' </summary>
        Private Shared Function CreateProductSystemsTarget() As DRAVOLIORenderVerificationTarget
            ' Its only tags are Phase4, Phase5, Phase6 and ProductSystems. Unlike most showcase
            ' scenarios, it has no RealControl tag.
            Return New DRAVOLIORenderVerificationTarget(
                "product-systems",
                "Product systems",
                {
                    Scenario("showcase-real-product-systems-light-1x", "DRAVOLIOProductSystems", "Product gateway snapshot rows", "snapshot", 900, 380, "Phase4", "Phase5", "Phase6", "ProductSystems")
                })
        End Function

        ''' <summary>
        ''' All three motion scenarios share the DRAVOLIOProductSystems component key. Only the id and
        ''' state key tell them apart.
        ''' </summary>
        Private Shared Function CreateMotionSystemProofTarget() As DRAVOLIORenderVerificationTarget
            ' All three scenarios are 900x380 with theme "default" at scale 1.0. The full and
            ' float-content scenarios are tagged TimelineRunner, while the reduced scenario is
            ' tagged Policy, so a filter on TimelineRunner selects two of the three.
            Return New DRAVOLIORenderVerificationTarget(
                "motion-system-proof",
                "Motion system proof",
                {
                    Scenario("showcase-motion-full-light-1x", "DRAVOLIOProductSystems", "Motion full-mode runtime proof", "motion-full", 900, 380, "MotionSystem", "FullMotion", "TimelineRunner", "RealControl"),
                    Scenario("showcase-motion-reduced-light-1x", "DRAVOLIOProductSystems", "Motion reduced-mode policy proof", "motion-reduced", 900, 380, "MotionSystem", "ReducedMotion", "Policy", "RealControl"),
                    Scenario("showcase-motion-float-content-light-1x", "DRAVOLIOProductSystems", "Motion float-content proof", "motion-float-content", 900, 380, "MotionSystem", "FloatContent", "TimelineRunner", "RealControl")
                })
        End Function

        ''' <summary>
        ''' For example, stateKey "background-crystal" gives id
        ''' "showcase-surface-material-background-crystal". Every material scenario is 980x430, and
        ''' consumerTag is the only tag that differs between them.
        ''' </summary>
        Private Shared Function SurfaceMaterialProofScenario(stateKey As String, consumerTag As String, displayName As String) As DRAVOLIORenderVerificationScenario
            ' The id is the fixed prefix joined to the state key, and the state key is also passed
            ' as the scenario's state key. Every material scenario gets six tags, in the same
            ' order, with the consumer tag fifth.
            Return Scenario("showcase-surface-material-" & stateKey, "DRAVOLIOSurfaceMaterialProof", displayName, stateKey, 980, 430,
                "SurfaceMaterialProof", "RuntimeMaterial", "PublicGateway", "CrystalIce", consumerTag, "RealRuntimeRoute")
        End Function

        ''' <summary>
        ''' This overload uses theme "default" and scale 1.0. widthPx and heightPx are then the
        ''' final captured size.
        ''' </summary>
        Private Shared Function Scenario(id As String, componentKey As String, displayName As String, stateKey As String, widthPx As Integer, heightPx As Integer, ParamArray tags As String()) As DRAVOLIORenderVerificationScenario
            ' The literal "default" is a String and 1.0F is a Single, so the call resolves to the
            ' longer overload below rather than calling itself again.
            Return Scenario(id, componentKey, displayName, stateKey, "default", 1.0F, widthPx, heightPx, tags)
        End Function

        ''' <summary>
        ''' widthPx and heightPx are taken as given, not derived from dpiScale. Callers pass sizes
        ''' already scaled.
        ''' </summary>
        Private Shared Function Scenario(id As String, componentKey As String, displayName As String, stateKey As String, themeKey As String, dpiScale As Single, widthPx As Integer, heightPx As Integer, ParamArray tags As String()) As DRAVOLIORenderVerificationScenario
            ' All arguments, including the tags array built from the ParamArray, go to the
            ' scenario constructor unchanged, with no check or adjustment here.
            Return New DRAVOLIORenderVerificationScenario(id, componentKey, displayName, stateKey, themeKey, dpiScale, widthPx, heightPx, tags)
        End Function
    End Class
End Namespace
