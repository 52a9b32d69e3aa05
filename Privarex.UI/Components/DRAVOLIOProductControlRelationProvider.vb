' Declares how the larger product controls relate to base control families and shared rendering
' contracts. GetRelations makes one list and passes it through eight helper subs, one per control
' family, and each helper appends its declarations, giving sixteen entries. DependsOn ties a
' control to a family whose behaviour its text says it must keep, and Uses ties it to the card
' surface family or a row contract. Contains appears once, for the dashboard.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components.ListRendering
Imports Privarex.UI.Controls

Namespace Components
    Friend NotInheritable Class DRAVOLIOProductControlRelationProvider
        Implements IMASComponentRelationProvider

        Public Function GetRelations() As IEnumerable(Of DRAVOLIOComponentRelationDeclaration) Implements IMASComponentRelationProvider.GetRelations
            ' The helpers only append to this shared list, so the order of the calls below is the
            ' order of the entries in the result.
            Dim relations As New List(Of DRAVOLIOComponentRelationDeclaration)()

            AddTreeGridRelations(relations)
            AddPivotTableRelations(relations)
            AddKanbanRelations(relations)
            AddAgendaRelations(relations)
            AddDashboardRelations(relations)
            AddMasterDetailRelations(relations)
            AddSplitViewRelations(relations)
            AddAppLayoutRelations(relations)

            ' Each call rebuilds the list from scratch; nothing is cached between calls.
            Return relations
        End Function

        ''' <summary>
        ''' TreeGrid is the only control with three entries. It DependsOn both the data grid and the
        ''' tree view because it combines tabular and hierarchical behaviour, and it Uses the
        ''' tree-row contract for indented rows.
        ''' </summary>
        Private Shared Sub AddTreeGridRelations(relations As List(Of DRAVOLIOComponentRelationDeclaration))
            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOTreeGrid),
                GetType(DRAVOLIODataGrid),
                DRAVOLIOComponentRelationKind.DependsOn,
                "TreeGrid belongs to the data-grid product family and must preserve tabular data-selection, sorting, and editing semantics."))

            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOTreeGrid),
                GetType(DRAVOLIOTreeView),
                DRAVOLIOComponentRelationKind.DependsOn,
                "TreeGrid also owns hierarchical expand/collapse semantics inherited from the tree-view product family."))

            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOTreeGrid),
                GetType(DRAVOLIOTreeRowContract),
                DRAVOLIOComponentRelationKind.Uses,
                "TreeGrid rows are governed by the registered tree-row rendering contract for indentation and selectable row surfaces."))
        End Sub

        ''' <summary>
        ''' PivotTable shares the data-grid baseline with TreeGrid, but its summary rows follow the
        ''' list-row contract rather than the tree-row one.
        ''' </summary>
        Private Shared Sub AddPivotTableRelations(relations As List(Of DRAVOLIOComponentRelationDeclaration))
            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOPivotTable),
                GetType(DRAVOLIODataGrid),
                DRAVOLIOComponentRelationKind.DependsOn,
                "PivotTable is a tabular/matrix product control and uses the data-grid family as its commercial behavior baseline."))

            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOPivotTable),
                GetType(DRAVOLIOListRowContract),
                DRAVOLIOComponentRelationKind.Uses,
                "PivotTable summary rows are governed through the shared list-row rendering contract rather than an ad-hoc row endpoint."))
        End Sub

        ''' <summary>
        ''' Both entries are Uses: the card family for board presentation, and the list-row contract
        ''' for the interaction states of card lists.
        ''' </summary>
        Private Shared Sub AddKanbanRelations(relations As List(Of DRAVOLIOComponentRelationDeclaration))
            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOKanbanBoard),
                GetType(DRAVOLIOCard),
                DRAVOLIOComponentRelationKind.Uses,
                "KanbanBoard cards and columns use the registered card surface family for board/card presentation."))

            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOKanbanBoard),
                GetType(DRAVOLIOListRowContract),
                DRAVOLIOComponentRelationKind.Uses,
                "KanbanBoard card lists are governed by the shared selectable list-row contract for row-like interaction states."))
        End Sub

        ''' <summary>
        ''' AgendaView DependsOn CalendarView so that day, week and month navigation stays aligned.
        ''' Its event chips take the list-row contract, making it the third control here to do so,
        ''' after PivotTable and KanbanBoard.
        ''' </summary>
        Private Shared Sub AddAgendaRelations(relations As List(Of DRAVOLIOComponentRelationDeclaration))
            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOAgendaView),
                GetType(DRAVOLIOCalendarView),
                DRAVOLIOComponentRelationKind.DependsOn,
                "AgendaView is the scheduled range-view companion to CalendarView and must keep day/week/month navigation semantics aligned."))

            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOAgendaView),
                GetType(DRAVOLIOListRowContract),
                DRAVOLIOComponentRelationKind.Uses,
                "AgendaView event chips are governed by the shared selectable list-row rendering contract for item interaction states."))
        End Sub

        ''' <summary>
        ''' This is the only Contains entry in this provider: metric cards are the dashboard's main
        ''' content. Their card chrome comes through a separate Uses entry on the card family.
        ''' </summary>
        Private Shared Sub AddDashboardRelations(relations As List(Of DRAVOLIOComponentRelationDeclaration))
            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIODashboardGrid),
                GetType(DRAVOLIOMetricCard),
                DRAVOLIOComponentRelationKind.Contains,
                "DashboardGrid owns metric-card-like widget surfaces as its primary product content."))

            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIODashboardGrid),
                GetType(DRAVOLIOCard),
                DRAVOLIOComponentRelationKind.Uses,
                "DashboardGrid widgets use the registered card surface family for panel/card presentation."))
        End Sub

        ''' <summary>
        ''' The master pane follows the list-view family, while the detail surfaces use the card
        ''' family.
        ''' </summary>
        Private Shared Sub AddMasterDetailRelations(relations As List(Of DRAVOLIOComponentRelationDeclaration))
            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOMasterDetailView),
                GetType(DRAVOLIOListView),
                DRAVOLIOComponentRelationKind.DependsOn,
                "MasterDetailView master-pane navigation is governed by the list-view product family baseline."))

            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOMasterDetailView),
                GetType(DRAVOLIOCard),
                DRAVOLIOComponentRelationKind.Uses,
                "MasterDetailView detail surfaces use the registered card surface family instead of an untracked ad-hoc panel surface."))
        End Sub

        ''' <summary>
        ''' SplitView has a single entry, and the DependsOn entry of AppLayout below points at it.
        ''' </summary>
        Private Shared Sub AddSplitViewRelations(relations As List(Of DRAVOLIOComponentRelationDeclaration))
            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOSplitView),
                GetType(DRAVOLIOCard),
                DRAVOLIOComponentRelationKind.Uses,
                "SplitView panes use the registered card surface family for pane chrome and interaction states."))
        End Sub

        ''' <summary>
        ''' AppLayout's DependsOn target is SplitView. Its Uses entry makes it the fifth control to
        ''' name the card family, after KanbanBoard, DashboardGrid, MasterDetailView and SplitView.
        ''' </summary>
        Private Shared Sub AddAppLayoutRelations(relations As List(Of DRAVOLIOComponentRelationDeclaration))
            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOAppLayout),
                GetType(DRAVOLIOSplitView),
                DRAVOLIOComponentRelationKind.DependsOn,
                "AppLayout slot ownership is the application-shell companion to SplitView-style multi-pane composition."))

            relations.Add(DRAVOLIOComponentRelationDeclaration.Create(
                GetType(DRAVOLIOAppLayout),
                GetType(DRAVOLIOCard),
                DRAVOLIOComponentRelationKind.Uses,
                "AppLayout visual slots use the registered card surface family for shell section presentation."))
        End Sub

    End Class
End Namespace
