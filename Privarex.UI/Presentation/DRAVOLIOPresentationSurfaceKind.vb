Namespace Presentation

    ''' <summary>
    ''' Shared product presentation surface contract for real controls and scenario diagnostics.
    ''' </summary>
    Friend Enum DRAVOLIOPresentationSurfaceKind
        ''' <summary>
        ''' Standard single-value control with no selected-item list contract.
        ''' </summary>
        Standard

        ''' <summary>
        ''' Selection list or picker surface with list and popup semantics.
        ''' </summary>
        SelectionList

        ''' <summary>
        ''' Two-list collection surface with source, destination, and transfer actions.
        ''' </summary>
        CollectionPair

        ''' <summary>
        ''' Hierarchical item surface with parent, child, and expansion semantics.
        ''' </summary>
        Tree

        ''' <summary>
        ''' Visual tile gallery with selected, enabled, and loading tile states.
        ''' </summary>
        TileGallery

        ''' <summary>
        ''' Tabular data grid with header visibility, sorting, filtering, and cell states.
        ''' </summary>
        DataGrid = 6

        ''' <summary>
        ''' Document-like multiline editor with large content and caret/input heavy states.
        ''' </summary>
        Document

        ''' <summary>
        ''' Property/document inspector surface with grouped metadata and value editors.
        ''' </summary>
        Inspector
    End Enum
End Namespace
