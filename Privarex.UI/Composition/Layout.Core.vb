' Declares the layout contracts, nodes that measure and arrange themselves and participants that
' report preferred and minimum sizes, plus enums for alignment, control ownership, diagnostic
' severity, docking, hidden-item spacing, screen region role and size policy.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Composition
    ''' <summary>
    ''' EditorBrowsableState.Advanced lets editors hide the type unless advanced members are shown;
    ''' every type here carries it except the control ownership enum.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASLayoutNode
        Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize
        Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASLayoutParticipant
        Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
        Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
    End Interface

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Enum DRAVOLIOLayoutAlignment
        Start
        Center
        ''' <summary>
        ''' End is bracketed because it is a Visual Basic keyword.
        ''' </summary>
        [End]
        Stretch
    End Enum

    Friend Enum DRAVOLIOLayoutControlOwnership
        Borrowed
        OwnedByComposition
    End Enum

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Enum DRAVOLIOLayoutDiagnosticSeverity
        Info
        Warning
        [Error]
    End Enum

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Enum DRAVOLIOLayoutDock
        Top
        Bottom
        Left
        Right
        Center
    End Enum

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Enum DRAVOLIOLayoutVisibilityPolicy
        ''' <summary>
        ''' HiddenDoesNotTakeSpace is zero and so the default policy.
        ''' </summary>
        HiddenDoesNotTakeSpace
        ReserveSpaceWhenHidden
    End Enum

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Enum DRAVOLIOScreenRegionRole
        Header
        Command
        Navigation
        Content
        Inspector
        Footer
    End Enum

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Enum DRAVOLIOSizePolicyKind
        ''' <summary>
        ''' Auto is zero and so the default size policy.
        ''' </summary>
        Auto
        Fill
        Fixed
        Range
        Stretch
    End Enum
End Namespace
