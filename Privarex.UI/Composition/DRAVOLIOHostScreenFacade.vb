' Wraps the static DRAVOLIOScreen builders for one host runtime. Each builder method passes its
' arguments straight through and returns the resulting layout node, and Show or ShowFactory hands
' a node or node factory to that runtime. No scroll key is involved, so unlike the page facade
' nothing is rewritten by the runtime before building.
Imports System.ComponentModel
Imports Privarex.UI.Controls

Namespace Composition

    ''' <summary>
    ''' Screen counterpart of DRAVOLIOHostPageFacade for dock and shell layouts. It keeps no state
    ''' besides the runtime and builds no labels, so nothing here is cached or pruned between
    ''' rebuilds. The caller supplies every control.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOHostScreenFacade
        ''' <summary>
        ''' Fixed at construction and never Nothing, since the constructor throws for a missing
        ''' runtime.
        ''' </summary>
        Private ReadOnly _runtime As DRAVOLIOCompositionHostRuntime

        Friend Sub New(runtime As DRAVOLIOCompositionHostRuntime)
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            _runtime = runtime
        End Sub

        ''' <summary>
        ''' Control-based dock with four edges and a content area. Each edge size policy is passed
        ''' through as given, Nothing included.
        ''' </summary>
        Friend Function Dock(Optional top As DRAVOLIOControlBase = Nothing, Optional bottom As DRAVOLIOControlBase = Nothing, Optional left As DRAVOLIOControlBase = Nothing, Optional right As DRAVOLIOControlBase = Nothing, Optional content As DRAVOLIOControlBase = Nothing, Optional topHeight As DRAVOLIOSizePolicy = Nothing, Optional bottomHeight As DRAVOLIOSizePolicy = Nothing, Optional leftWidth As DRAVOLIOSizePolicy = Nothing, Optional rightWidth As DRAVOLIOSizePolicy = Nothing, Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Return DRAVOLIOScreen.Dock(top, bottom, left, right, content, topHeight, bottomHeight, leftWidth, rightWidth, padding)
        End Function

        ''' <summary>
        ''' Takes prepared layout items, and only padding applies. It maps to an overload of
        ''' DRAVOLIOScreen.Dock rather than to a separate method.
        ''' </summary>
        Friend Function DockItems(children As IEnumerable(Of DRAVOLIOLayoutItem), Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Return DRAVOLIOScreen.Dock(children, padding)
        End Function

        ''' <summary>
        ''' Same slots as Dock, but each takes a built node, such as a page returned by
        ''' DRAVOLIOHostPageFacade.
        ''' </summary>
        Friend Function DockNodes(Optional top As IMASLayoutNode = Nothing, Optional bottom As IMASLayoutNode = Nothing, Optional left As IMASLayoutNode = Nothing, Optional right As IMASLayoutNode = Nothing, Optional content As IMASLayoutNode = Nothing, Optional topHeight As DRAVOLIOSizePolicy = Nothing, Optional bottomHeight As DRAVOLIOSizePolicy = Nothing, Optional leftWidth As DRAVOLIOSizePolicy = Nothing, Optional rightWidth As DRAVOLIOSizePolicy = Nothing, Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Return DRAVOLIOScreen.DockNodes(top, bottom, left, right, content, topHeight, bottomHeight, leftWidth, rightWidth, padding)
        End Function

        ''' <summary>
        ''' Top bar and sidebar around the content, with only the bar height and the sidebar width
        ''' adjustable.
        ''' </summary>
        Friend Function AppShell(Optional topBar As DRAVOLIOControlBase = Nothing, Optional sidebar As DRAVOLIOControlBase = Nothing, Optional content As DRAVOLIOControlBase = Nothing, Optional topBarHeight As DRAVOLIOSizePolicy = Nothing, Optional sidebarWidth As DRAVOLIOSizePolicy = Nothing, Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Return DRAVOLIOScreen.AppShell(topBar, sidebar, content, topBarHeight, sidebarWidth, padding)
        End Function

        ''' <summary>
        ''' Stacks top, content and bottom, with no side slots.
        ''' </summary>
        Friend Function ContentShell(Optional top As DRAVOLIOControlBase = Nothing, Optional content As DRAVOLIOControlBase = Nothing, Optional bottom As DRAVOLIOControlBase = Nothing, Optional topHeight As DRAVOLIOSizePolicy = Nothing, Optional bottomHeight As DRAVOLIOSizePolicy = Nothing, Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Return DRAVOLIOScreen.ContentShell(top, content, bottom, topHeight, bottomHeight, padding)
        End Function

        ''' <summary>
        ''' Makes the same runtime call as DRAVOLIOHostPageFacade.Show. The Boolean comes back from the
        ''' runtime unchanged.
        ''' </summary>
        Friend Function Show(screen As IMASLayoutNode) As Boolean
            Return _runtime.SetLayout(screen)
        End Function

        ''' <summary>
        ''' Passes the factory and applyImmediately to the runtime. This facade has no label cache,
        ''' so no build bracketing applies to it.
        ''' </summary>
        Friend Function ShowFactory(factory As Func(Of IMASLayoutNode), Optional applyImmediately As Boolean = True) As Boolean
            Return _runtime.SetLayoutFactory(factory, applyImmediately)
        End Function
    End Class
End Namespace
