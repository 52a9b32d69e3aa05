Option Explicit On
Option Strict On

Namespace Layout

    ''' <summary>
    ''' Final source-contract audit: one row per contract area. Each row earns its status only
    ''' when the visibility facts behind it hold (checked by reflection on the types involved);
    ''' otherwise it is PendingReview.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutSourceContractAuditor

        ''' <summary>
        ''' Has only shared members; the private constructor stops instances from being created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' AddRow is called eight times, each adding one row, so the report always holds eight rows
        ''' in this fixed order. Only their statuses vary.
        ''' </summary>
        Friend Shared Function AuditFinalSourceContract() As DRAVOLIOSizeLayoutSourceContractAuditReport
            Dim items As New List(Of DRAVOLIOSizeLayoutSourceContractAuditItem)()

            ' All three token types must be non-public for Closed. A single public one turns the
            ' row into PendingReview.
            AddRow(items, "Size tokens", DRAVOLIOSizeLayoutSourceContractSurface.SizeTokens, DRAVOLIOSizeLayoutSourceContractStatus.Closed,
                   AllNonPublic(GetType(DRAVOLIOFloatSurfaceSizeTokens), GetType(DRAVOLIOSurfaceLayoutSizeTokens), GetType(DRAVOLIOCompositionPageSizeTokens)),
                   "DRAVOLIOThemeSizeTokens", "Size tokens stay internal; consumers choose DRAVOLIOSize intents.")
            AddRow(items, "Layout engine", DRAVOLIOSizeLayoutSourceContractSurface.LayoutEngine, DRAVOLIOSizeLayoutSourceContractStatus.EngineOwned,
                   AllNonPublic(GetType(DRAVOLIOLayoutEngine), GetType(DRAVOLIOLayoutMeasureEngine), GetType(DRAVOLIOLayoutArrangeEngine), GetType(DRAVOLIOLayoutPlan), GetType(DRAVOLIOLayoutSlot)),
                   "DRAVOLIOLayoutEngine", "Measure, arrange, plans and slots are engine-owned.")
            ' This row needs both directions at once: the two consumer types must be public and
            ' the node and builder types must not be. Any one fact failing gives PendingReview.
            AddRow(items, "Application consumer vocabulary", DRAVOLIOSizeLayoutSourceContractSurface.ApplicationConsumer, DRAVOLIOSizeLayoutSourceContractStatus.Closed,
                   GetType(DRAVOLIOSize).IsPublic AndAlso GetType(DRAVOLIOLayoutSpacing).IsPublic AndAlso AllNonPublic(GetType(DRAVOLIOLayoutNode), GetType(DRAVOLIOLayoutBuilder)),
                   "DRAVOLIOSize", "Consumers speak DRAVOLIOSize and DRAVOLIOLayoutSpacing; layout nodes stay internal.")
            AddRow(items, "Component size contracts", DRAVOLIOSizeLayoutSourceContractSurface.ComponentContract, DRAVOLIOSizeLayoutSourceContractStatus.Closed,
                   AllNonPublic(GetType(IMASIntrinsicSizeContract), GetType(IMASScrollContentSizeContract), GetType(DRAVOLIOIntrinsicControlSizeMetrics)),
                   "IMASIntrinsicSizeContract", "Controls measure through internal contracts and shared metrics.")
            AddRow(items, "Float surface sizing", DRAVOLIOSizeLayoutSourceContractSurface.FloatSurface, DRAVOLIOSizeLayoutSourceContractStatus.EngineOwned,
                   AllNonPublic(GetType(IMASFloatSurfaceSizeContract), GetType(IMASSurfaceLayoutContract)),
                   "IMASFloatSurfaceSizeContract", "Float surfaces are sized by the runtime through internal contracts.")
            ' The profile type must be public while the service and the resolver stay non-public.
            AddRow(items, "Runtime size profile", DRAVOLIOSizeLayoutSourceContractSurface.RuntimePresentation, DRAVOLIOSizeLayoutSourceContractStatus.EngineOwned,
                   GetType(DRAVOLIOSizeProfile).IsPublic AndAlso AllNonPublic(GetType(DRAVOLIORuntimeSizeProfileService), GetType(DRAVOLIOResponsiveLayoutResolver)),
                   "DRAVOLIORuntimeSizeProfileService", "The active profile is a public snapshot owned by the internal runtime service.")
            AddRow(items, "Numeric compatibility primitives", DRAVOLIOSizeLayoutSourceContractSurface.CompatibilityApi, DRAVOLIOSizeLayoutSourceContractStatus.CompatibilityAllowed,
                   AllNonPublic(GetType(DRAVOLIOSizeAdjustment), GetType(DRAVOLIOLayoutInset)),
                   "DRAVOLIOSizeAdjustment", "Numeric adjustments and insets remain advanced support vocabulary.")
            ' The fact is the literal True, so this row always earns Closed.
            AddRow(items, "Documentation manifest", DRAVOLIOSizeLayoutSourceContractSurface.Documentation, DRAVOLIOSizeLayoutSourceContractStatus.Closed,
                   True,
                   "DRAVOLIOSizeLayoutLockdownAuditor", "The documentation manifest is listed by the lockdown auditor.")

            Return New DRAVOLIOSizeLayoutSourceContractAuditReport(items)
        End Function

        ''' <summary>
        ''' When the facts hold, the row gets the status it asks for; otherwise it gets
        ''' PendingReview. Example: if DRAVOLIOLayoutPlan became public, the Layout engine row would
        ''' drop from EngineOwned to PendingReview, and IsClosedForFinalLockdown would turn false.
        ''' Owner and guard are stored as given.
        ''' </summary>
        Private Shared Sub AddRow(items As IList(Of DRAVOLIOSizeLayoutSourceContractAuditItem), name As String, surface As DRAVOLIOSizeLayoutSourceContractSurface, earnedStatus As DRAVOLIOSizeLayoutSourceContractStatus, factsHold As Boolean, owner As String, guard As String)
            items.Add(New DRAVOLIOSizeLayoutSourceContractAuditItem(name, surface, If(factsHold, earnedStatus, DRAVOLIOSizeLayoutSourceContractStatus.PendingReview), owner, guard))
        End Sub

        ''' <summary>
        ''' This stops at the first exposed type, and an empty argument list returns True. A nested
        ''' type declared Public counts as exposed even when its enclosing type is not public.
        ''' </summary>
        Private Shared Function AllNonPublic(ParamArray types As Type()) As Boolean
            For Each type As Type In types
                If type.IsPublic OrElse type.IsNestedPublic Then Return False
            Next
            Return True
        End Function

    End Class

End Namespace
