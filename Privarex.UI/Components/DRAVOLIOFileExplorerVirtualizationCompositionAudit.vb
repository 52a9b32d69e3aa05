Imports System.Collections.ObjectModel
Imports Privarex.UI.Virtualization

Namespace Components
''' <summary>
''' A static-only holder. It describes the explorer's registration as the shared vertical
''' virtualization consumer, with the tree and list as dependents.
''' </summary>
Friend NotInheritable Class DRAVOLIOFileExplorerVirtualizationCompositionAudit

    ' #Canonical: DRAVOLIOFileExplorerView maintains one shared vertical scroll/range/tile authority across tree and detail presentation surfaces.
    ' #LayoutContract: DRAVOLIOFileExplorerView remains the composed vertical range owner; DRAVOLIOTreeView and DRAVOLIOListView only consume that range and do not redefine orchestration ownership.
    ' #VisualContract: The file-explorer composition promotes one shared vertical scroller and one shared vertical range owner; child controls consume that authority instead of becoming parallel ranges.

    Friend Const ExplorerConsumerId As String = "DRAVOLIOFileExplorerView"
    Friend Const TreeConsumerId As String = "DRAVOLIOTreeView"
    Friend Const ListConsumerId As String = "DRAVOLIOListView"

    ''' <summary>
    ''' A read-only wrapper, so callers cannot alter the declared child dependencies.
    ''' </summary>
    Private Shared ReadOnly DependencyIds As IReadOnlyList(Of String) =
        New ReadOnlyCollection(Of String)(New String() {TreeConsumerId, ListConsumerId})

    Private Sub New()
    End Sub

    Friend Shared Function CreateConsumerBinding() As DRAVOLIOVirtualizationConsumerBinding
        ' The Boolean arguments are positional, and their order must match the binding
        ' constructor.
        Return New DRAVOLIOVirtualizationConsumerBinding(
            ExplorerConsumerId,
            "DRAVOLIOFileExplorerView composed file-navigation surface",
            GetType(DRAVOLIOFileExplorerView),
            DRAVOLIOVirtualizationConsumerKind.FileExplorerSurface,
            DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer,
            DRAVOLIOVirtualizationAxis.Vertical,
            True,
            True,
            True,
            True,
            DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides,
            True,
            True,
            DependencyIds)
    End Function

    ''' <summary>
    ''' The comparison is ordinal and case-sensitive. The explorer's own id returns False.
    ''' </summary>
    Friend Shared Function IsOfficialChildConsumerId(id As String) As Boolean
        Return String.Equals(id, TreeConsumerId, StringComparison.Ordinal) OrElse
               String.Equals(id, ListConsumerId, StringComparison.Ordinal)
    End Function

End Class
End Namespace
