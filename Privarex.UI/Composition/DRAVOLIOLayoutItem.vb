' Describes one child entry of a layout node, which wraps either a leaf control or a nested layout
' node together with its per-axis size policies, alignment, visibility rule, margin, dock, key and
' control ownership. The constructor is private, so the two shared factories are the only way to
' create an entry. FromControl and FromNode check their argument, and the constructor fills in
' defaults for missing values. Ownership is normalised so that a control which already reports a
' composition-owned lifetime is always marked as owned. Layout nodes read IsVisibleForLayout to
' decide whether the entry takes part in measuring and arranging.
Imports System.ComponentModel
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Composition

    ''' <summary>
    ''' Immutable low-level declarative child entry consumed by DRAVOLIO layout nodes.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutItem

        ''' <summary>
        ''' Exactly one of _Control and _Node is set. FromControl passes a non-null control with no
        ''' node, and FromNode passes a non-null node with no control.
        ''' </summary>
        Private ReadOnly _Control As DRAVOLIOControlBase
        Private ReadOnly _Node As IMASLayoutNode
        Private ReadOnly _WidthPolicy As DRAVOLIOSizePolicy
        Private ReadOnly _HeightPolicy As DRAVOLIOSizePolicy
        Private ReadOnly _Alignment As DRAVOLIOLayoutAlignment
        Private ReadOnly _VisibilityPolicy As DRAVOLIOLayoutVisibilityPolicy
        Private ReadOnly _Margin As DRAVOLIOLayoutThickness
        Private ReadOnly _Dock As DRAVOLIOLayoutDock
        Private ReadOnly _Key As String
        ''' <summary>
        ''' After NormalizeOwnership this holds only OwnedByComposition or Borrowed.
        ''' </summary>
        Private ReadOnly _ControlOwnership As DRAVOLIOLayoutControlOwnership

        Friend ReadOnly Property Control As DRAVOLIOControlBase
            Get
                Return _Control
            End Get
        End Property

        Friend ReadOnly Property Node As IMASLayoutNode
            Get
                Return _Node
            End Get
        End Property

        Friend ReadOnly Property WidthPolicy As DRAVOLIOSizePolicy
            Get
                Return _WidthPolicy
            End Get
        End Property

        Friend ReadOnly Property HeightPolicy As DRAVOLIOSizePolicy
            Get
                Return _HeightPolicy
            End Get
        End Property

        Friend ReadOnly Property Alignment As DRAVOLIOLayoutAlignment
            Get
                Return _Alignment
            End Get
        End Property

        Friend ReadOnly Property VisibilityPolicy As DRAVOLIOLayoutVisibilityPolicy
            Get
                Return _VisibilityPolicy
            End Get
        End Property

        Friend ReadOnly Property Margin As DRAVOLIOLayoutThickness
            Get
                Return _Margin
            End Get
        End Property

        Friend ReadOnly Property Dock As DRAVOLIOLayoutDock
            Get
                Return _Dock
            End Get
        End Property

        Friend ReadOnly Property Key As String
            Get
                Return _Key
            End Get
        End Property

        Friend ReadOnly Property ControlOwnership As DRAVOLIOLayoutControlOwnership
            Get
                Return _ControlOwnership
            End Get
        End Property

        ''' <summary>
        ''' Reachable only through FromControl and FromNode, which have already rejected a null
        ''' control or node.
        ''' </summary>
        Private Sub New(control As DRAVOLIOControlBase, node As IMASLayoutNode, widthPolicy As DRAVOLIOSizePolicy, heightPolicy As DRAVOLIOSizePolicy, alignment As DRAVOLIOLayoutAlignment, visibilityPolicy As DRAVOLIOLayoutVisibilityPolicy, margin As DRAVOLIOLayoutThickness, dock As DRAVOLIOLayoutDock, key As String, controlOwnership As DRAVOLIOLayoutControlOwnership)
            _Control = control
            _Node = node
            ' A missing width or height policy becomes Auto, so consumers reading WidthPolicy and
            ' HeightPolicy see a policy rather than Nothing.
            _WidthPolicy = If(widthPolicy, DRAVOLIOSizePolicy.Auto)
            _HeightPolicy = If(heightPolicy, DRAVOLIOSizePolicy.Auto)
            _Alignment = alignment
            _VisibilityPolicy = visibilityPolicy
            _Margin = margin
            _Dock = dock
            ' A Nothing key is stored as an empty string, so Key never returns Nothing.
            _Key = If(key, "")
            ' Ownership is normalised rather than copied, because the control's own lifetime flag
            ' can override a Borrowed request.
            _ControlOwnership = NormalizeOwnership(control, controlOwnership)
        End Sub

#Region "Factories"

        ''' <summary>
        ''' Creates an immutable child entry for a leaf DRAVOLIO control.
        ''' </summary>
        Friend Shared Function FromControl(control As DRAVOLIOControlBase, Optional width As DRAVOLIOSizePolicy = Nothing, Optional height As DRAVOLIOSizePolicy = Nothing, Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch, Optional visibility As DRAVOLIOLayoutVisibilityPolicy = DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace, Optional margin As DRAVOLIOLayoutThickness = Nothing, Optional dock As DRAVOLIOLayoutDock = DRAVOLIOLayoutDock.Center, Optional key As String = "", Optional controlOwnership As DRAVOLIOLayoutControlOwnership = DRAVOLIOLayoutControlOwnership.Borrowed) As DRAVOLIOLayoutItem
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            ' TypeOf ... Is also matches types derived from DRAVOLIOMenuBar, so menu bar
            ' subclasses are rejected as well.
            If TypeOf control Is DRAVOLIOMenuBar Then
                Throw New InvalidOperationException("DRAVOLIOMenuBar is application chrome and cannot be used as DRAVOLIOComposition/DRAVOLIOPage content. Use window.Controls.AddMenuBar(...) only; the shell owns the MainMenuBar position below the TopBar.")
            End If

            Return New DRAVOLIOLayoutItem(control, Nothing, width, height, alignment, visibility, margin, dock, key, controlOwnership)
        End Function

        ''' <summary>
        ''' Creates an immutable child entry that delegates layout to a nested node.
        ''' </summary>
        Friend Shared Function FromNode(node As IMASLayoutNode, Optional width As DRAVOLIOSizePolicy = Nothing, Optional height As DRAVOLIOSizePolicy = Nothing, Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch, Optional visibility As DRAVOLIOLayoutVisibilityPolicy = DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace, Optional margin As DRAVOLIOLayoutThickness = Nothing, Optional dock As DRAVOLIOLayoutDock = DRAVOLIOLayoutDock.Center, Optional key As String = "") As DRAVOLIOLayoutItem
            If node Is Nothing Then Throw New ArgumentNullException(NameOf(node))

            ' Nested nodes have no control to own, so FromNode offers no ownership parameter and
            ' always passes Borrowed.
            Return New DRAVOLIOLayoutItem(Nothing, node, width, height, alignment, visibility, margin, dock, key, DRAVOLIOLayoutControlOwnership.Borrowed)
        End Function

#End Region

        ''' <summary>
        ''' An explicit OwnedByComposition request always wins. Otherwise the control's
        ''' CompositionLifetimeOwnedInternal flag decides. For example, a Borrowed request for a
        ''' control whose flag is True yields OwnedByComposition, and a Nothing control with a
        ''' Borrowed request yields Borrowed.
        ''' </summary>
        Private Shared Function NormalizeOwnership(control As DRAVOLIOControlBase, requestedOwnership As DRAVOLIOLayoutControlOwnership) As DRAVOLIOLayoutControlOwnership
            If requestedOwnership = DRAVOLIOLayoutControlOwnership.OwnedByComposition Then
                Return DRAVOLIOLayoutControlOwnership.OwnedByComposition
            End If
            If control IsNot Nothing AndAlso control.CompositionLifetimeOwnedInternal Then
                Return DRAVOLIOLayoutControlOwnership.OwnedByComposition
            End If
            Return DRAVOLIOLayoutControlOwnership.Borrowed
        End Function

        ''' <summary>
        ''' ReserveSpaceWhenHidden always counts as visible, and node entries always count as
        ''' visible because they have no Visible flag to consult. Only a control entry under any
        ''' other policy follows Control.Visible, so a hidden control with HiddenDoesNotTakeSpace is
        ''' dropped by CollectVisibleItems.
        ''' </summary>
        Friend ReadOnly Property IsVisibleForLayout As Boolean
            Get
                If VisibilityPolicy = DRAVOLIOLayoutVisibilityPolicy.ReserveSpaceWhenHidden Then Return True
                If Control Is Nothing Then
                    Return True
                End If

                Return Control.Visible
            End Get
        End Property
    End Class
End Namespace
