Option Strict On
Option Explicit On

Imports Privarex.UI.Components
Imports Privarex.UI.Components.ListPopup

Namespace Virtualization

    ''' <summary>
    ''' The current virtualization consumers: the item surfaces that plan through the shared
    ''' virtualized items controller, and the file explorer that consumes it through its tree
    ''' and list.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationConsumerCatalog

        Private Sub New()
        End Sub

        Friend Shared Function GetCurrentConsumers() As IReadOnlyList(Of DRAVOLIOVirtualizationConsumerBinding)
            Return New DRAVOLIOVirtualizationConsumerBinding() {
                Active("DRAVOLIOListBox", "DRAVOLIOListBox linear text list", GetType(DRAVOLIOListBox), DRAVOLIOVirtualizationConsumerKind.LinearTextList, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides),
                Active("DRAVOLIOListView", "DRAVOLIOListView multi-mode item list", GetType(DRAVOLIOListView), DRAVOLIOVirtualizationConsumerKind.MultiModeItemList, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides),
                Active("DRAVOLIODataGrid", "DRAVOLIODataGrid tabular rows", GetType(DRAVOLIODataGrid), DRAVOLIOVirtualizationConsumerKind.TabularDataGrid, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides),
                Active("DRAVOLIOTreeView", "DRAVOLIOTreeView hierarchical tree", GetType(DRAVOLIOTreeView), DRAVOLIOVirtualizationConsumerKind.HierarchicalTree, DRAVOLIOVirtualizationExtentStrategy.HierarchicalVisibleProjection),
                Active("DRAVOLIOTileBox", "DRAVOLIOTileBox tile surface", GetType(DRAVOLIOTileBox), DRAVOLIOVirtualizationConsumerKind.TileSurface, DRAVOLIOVirtualizationExtentStrategy.TileGridMeasuredCells),
                Active("DRAVOLIODropDownListFloatContent", "DRAVOLIODropDownListFloatContent popup list", GetType(DRAVOLIODropDownListFloatContent), DRAVOLIOVirtualizationConsumerKind.PopupList, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides),
                DRAVOLIOFileExplorerVirtualizationCompositionAudit.CreateConsumerBinding()
            }
        End Function

        ''' <summary>
        ''' An active vertical consumer of the shared controller that keeps scroll, layout and
        ''' selection, and requires auto invalidation and a boundary audit.
        ''' </summary>
        Private Shared Function Active(id As String, displayName As String, consumerType As Type, kind As DRAVOLIOVirtualizationConsumerKind, extentStrategy As DRAVOLIOVirtualizationExtentStrategy) As DRAVOLIOVirtualizationConsumerBinding
            Return New DRAVOLIOVirtualizationConsumerBinding(id, displayName, consumerType, kind,
                DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer,
                DRAVOLIOVirtualizationAxis.Vertical,
                True, True, True, True,
                extentStrategy,
                True, True)
        End Function

    End Class

End Namespace
