' Audits, by reflection, which size and layout contract interfaces each listed control type
' implements, and compares that with the set it is expected to have. AuditFinalControlMigration
' calls AddControl once per type in a fixed order. AddControl resolves the actual flags with
' ResolveActualSurfaces, subtracts them from the expected flags with MissingSurfaces, and appends
' an item marked Migrated or PendingMigration. Results follow the compiled type hierarchy at run
' time, so adding or removing an interface on a control changes the report without editing this
' file. Category strings are labels only and never influence a status.
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Components
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Rendering

Namespace Layout

    ''' <summary>
    ''' Stateless helper; the private constructor leaves only the shared members usable.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutMigrationAuditor

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every call repeats the reflection checks and builds a new list. The report's item order
        ''' is the order of the AddControl calls.
        ''' </summary>
        Friend Shared Function AuditFinalControlMigration() As DRAVOLIOSizeLayoutMigrationAuditReport
            Dim lo_ItemsList = New List(Of DRAVOLIOSizeLayoutMigrationAuditItem)()

            ' Reference controls expect intrinsic sizing plus composition participation. A type
            ' lacking either interface is reported as PendingMigration.
            AddControl(lo_ItemsList, GetType(DRAVOLIOButton), "Reference",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOProgressBar), "Reference",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOTabControl), "Reference",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOComboBox), "Reference",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOLabel), "Reference",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOTitle), "Reference",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)

            ' The Core interaction rows use the same two-flag expectation as the reference
            ' controls; only the category label differs.
            AddControl(lo_ItemsList, GetType(DRAVOLIOCheckBox), "Core interaction",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOToggleSwitch), "Core interaction",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIORadioButton), "Core interaction",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(GlyphButton), "Core interaction",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOSegmentedControl), "Core interaction",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOSelectorItemControl), "Core interaction",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)

            ' DRAVOLIOInputBoxSkiaBase is the only input type listed, so types derived from it get no
            ' row of their own.
            AddControl(lo_ItemsList, GetType(DRAVOLIOInputBoxSkiaBase), "Core input",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)

            ' Scroll content rows also require IMASScrollContentSizeContract, so list-like
            ' controls need all three contracts to count as migrated.
            AddControl(lo_ItemsList, GetType(DRAVOLIOListBox), "Scroll content",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.ScrollContent Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOListView), "Scroll content",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.ScrollContent Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOTreeView), "Scroll content",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.ScrollContent Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOTileBox), "Scroll content",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.ScrollContent Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)

            ' These controls must add a float surface contract on top of intrinsic sizing and
            ' composition participation.
            AddControl(lo_ItemsList, GetType(DRAVOLIOFilePickerControl), "Float surface",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOFileExplorerView), "Float surface",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            ' Float content rows expect FloatSurface alone, so implementing
            ' IMASFloatSurfaceSizeContract is enough for Migrated. Any intrinsic or participant
            ' contracts they also implement only show up as actual flags.
            AddControl(lo_ItemsList, GetType(DropDownMenuFloatContent), "Float surface",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface)
            AddControl(lo_ItemsList, GetType(DRAVOLIOTooltipFloatContent), "Float surface",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface)
            AddControl(lo_ItemsList, GetType(DRAVOLIOToastFloatContent), "Float surface",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface)
            AddControl(lo_ItemsList, GetType(DRAVOLIOMessageBoxFloatContent), "Float surface",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface)

            ' Surface rows add SurfaceLayout, which is detected through IMASSurfaceLayoutContract.
            AddControl(lo_ItemsList, GetType(DRAVOLIOCard), "Surface",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.SurfaceLayout Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOGroupBox), "Surface",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.SurfaceLayout Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOColorPicker), "Surface",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.SurfaceLayout Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            ' DRAVOLIOPanelShellSpec expects SurfaceLayout only. Any other contract it implements is
            ' shown as actual but is never required.
            AddControl(lo_ItemsList, GetType(DRAVOLIOPanelShellSpec), "Surface",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.SurfaceLayout)

            ' The category label differs, but the expectation matches the reference controls.
            AddControl(lo_ItemsList, GetType(DRAVOLIOOperationProgressBox), "Surface composition",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOTooltip), "Feedback utility",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)

            AddControl(lo_ItemsList, GetType(DRAVOLIOToolbar), "Toolbar",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOToolbarSeparator), "Toolbar",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOToolbarSpacer), "Toolbar",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOPathDisplayBox), "Toolbar",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)

            ' The file browser is held to the same three contracts as the scroll content controls.
            AddControl(lo_ItemsList, GetType(DRAVOLIOFileBrowser), "Internal file browser",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.ScrollContent Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            AddControl(lo_ItemsList, GetType(DRAVOLIOFileExplorerSplitterControl), "Internal splitter",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
            ' The runtime host expects three surfaces: intrinsic size, surface layout and
            ' composition participation. Missing any one of them makes it pending.
            AddControl(lo_ItemsList, GetType(DRAVOLIOPanelShellFloatHost), "PanelShell runtime host",
                       DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.SurfaceLayout Or
                       DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)

            ' Every row added above uses AddControl, so each item's status is Migrated or
            ' PendingMigration.
            Return New DRAVOLIOSizeLayoutMigrationAuditReport(lo_ItemsList)
        End Function

        ''' <summary>
        ''' Adds one item whose status depends only on the expected flags: Migrated when every
        ''' expected surface is present, PendingMigration otherwise. Surfaces present beyond the expected set
        ''' never affect the status.
        ''' </summary>
        Private Shared Sub AddControl(ByVal items As IList(Of DRAVOLIOSizeLayoutMigrationAuditItem),
                                      ByVal type As Type,
                                      ByVal category As String,
                                      ByVal expected As DRAVOLIOSizeLayoutMigrationAuditSurface)
            ' Reflection covers interfaces implemented by base classes too. A derived type
            ' therefore inherits its base's actual flags without declaring the interfaces itself.
            Dim ls_Actual = ResolveActualSurfaces(type)
            ' Bits present in actual but absent from expected are discarded here, which is why
            ' extra contracts never lower the status.
            Dim ls_Missing = MissingSurfaces(expected, ls_Actual)
            ' Example: expected IntrinsicSize Or ScrollContent Or CompositionLayoutParticipant,
            ' with actual IntrinsicSize Or CompositionLayoutParticipant, leaves ScrollContent
            ' missing, so the item is PendingMigration and its note names ScrollContent.
            Dim ls_Status = If(ls_Missing = DRAVOLIOSizeLayoutMigrationAuditSurface.None,
                              DRAVOLIOSizeLayoutMigrationAuditStatus.Migrated,
                              DRAVOLIOSizeLayoutMigrationAuditStatus.PendingMigration)
            ' The PendingMigration note is built from the enum's ToString of the missing bits, so renaming
            ' an enum member changes the report text.
            Dim ls_Note = If(ls_Status = DRAVOLIOSizeLayoutMigrationAuditStatus.Migrated,
                             "Expected DRAVOLIOSize/DRAVOLIOLayout contracts are present.",
                             "Missing expected surfaces: " & ls_Missing.ToString())

            ' The item is keyed by the simple type name, without a namespace. The type must not be
            ' Nothing: ResolveActualSurfaces would tolerate it, but type.Name would throw here.
            items.Add(New DRAVOLIOSizeLayoutMigrationAuditItem(type.Name, category, expected, ls_Actual, ls_Status, ls_Note))
        End Sub

        ''' <summary>
        ''' Records a type whose expected set is None and whose status is always RuntimeOwned,
        ''' whatever it implements. Actual surfaces are still resolved so the report shows them. The
        ''' note comes from the caller verbatim.
        ''' </summary>
        Private Shared Sub AddRuntimeOwned(ByVal items As IList(Of DRAVOLIOSizeLayoutMigrationAuditItem),
                                           ByVal type As Type,
                                           ByVal category As String,
                                           ByVal note As String)
            items.Add(New DRAVOLIOSizeLayoutMigrationAuditItem(type.Name,
                                                         category,
                                                         DRAVOLIOSizeLayoutMigrationAuditSurface.None,
                                                         ResolveActualSurfaces(type),
                                                         DRAVOLIOSizeLayoutMigrationAuditStatus.RuntimeOwned,
                                                         note))
        End Sub

        ''' <summary>
        ''' Each of the five checks is independent and ORs in its own flag. For example, a type
        ''' implementing IMASIntrinsicSizeContract and IMASLayoutParticipant only resolves to
        ''' IntrinsicSize Or CompositionLayoutParticipant.
        ''' </summary>
        Private Shared Function ResolveActualSurfaces(ByVal type As Type) As DRAVOLIOSizeLayoutMigrationAuditSurface
            ' A Nothing type resolves to None, so any expected surface would count as missing.
            If type Is Nothing Then
                Return DRAVOLIOSizeLayoutMigrationAuditSurface.None
            End If

            Dim ls_Actual As DRAVOLIOSizeLayoutMigrationAuditSurface = DRAVOLIOSizeLayoutMigrationAuditSurface.None

            ' IsAssignableFrom is True for a class that implements the interface, for a subclass
            ' of such a class, and for an interface that extends it.
            If GetType(IMASIntrinsicSizeContract).IsAssignableFrom(type) Then
                ls_Actual = ls_Actual Or DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize
            End If
            If GetType(IMASScrollContentSizeContract).IsAssignableFrom(type) Then
                ls_Actual = ls_Actual Or DRAVOLIOSizeLayoutMigrationAuditSurface.ScrollContent
            End If
            If GetType(IMASFloatSurfaceSizeContract).IsAssignableFrom(type) Then
                ls_Actual = ls_Actual Or DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface
            End If
            If GetType(IMASSurfaceLayoutContract).IsAssignableFrom(type) Then
                ls_Actual = ls_Actual Or DRAVOLIOSizeLayoutMigrationAuditSurface.SurfaceLayout
            End If
            If GetType(IMASLayoutParticipant).IsAssignableFrom(type) Then
                ls_Actual = ls_Actual Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant
            End If

            Return ls_Actual
        End Function

        Private Shared Function MissingSurfaces(ByVal expected As DRAVOLIOSizeLayoutMigrationAuditSurface,
                                               ByVal actual As DRAVOLIOSizeLayoutMigrationAuditSurface) _
                                                As DRAVOLIOSizeLayoutMigrationAuditSurface
            ' For each bit, the result keeps it only if expected has it and actual lacks it.
            ' Example: expected FloatSurface with actual None returns FloatSurface. An expected
            ' value of None always returns None.
            Return expected And Not actual
        End Function

    End Class

End Namespace
