Imports System.ComponentModel
Imports SkiaSharp

Namespace Composition

    ''' <summary>
    ''' Lays out screen regions by docking them by role (see DRAVOLIOScreenRegion.ToLayoutItem):
    ''' header and command at the top, footer at the bottom, navigation left, inspector right,
    ''' content in the middle. Nothing regions are skipped.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOScreenRegionLayoutNode
        Implements IMASLayoutNode

        Private ReadOnly _dock As DRAVOLIODockLayoutNode

        Friend Sub New(regions As IEnumerable(Of DRAVOLIOScreenRegion), Optional padding As DRAVOLIOLayoutThickness = Nothing)
            Dim items As New List(Of DRAVOLIOLayoutItem)()
            If regions IsNot Nothing Then
                For Each region As DRAVOLIOScreenRegion In regions
                    If region IsNot Nothing Then items.Add(region.ToLayoutItem())
                Next
            End If
            _dock = New DRAVOLIODockLayoutNode(items, padding)
        End Sub

        Public Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutNode.Measure
            Return _dock.Measure(context)
        End Function

        Public Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult Implements IMASLayoutNode.Arrange
            Return _dock.Arrange(context)
        End Function

    End Class

End Namespace
