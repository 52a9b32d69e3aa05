Imports System.ComponentModel
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports SkiaSharp

Namespace Composition
    ''' <summary>
    ''' Factory helpers for building layout items and nodes. The private constructor means the class
    ''' only exposes shared members.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOComposition
        ''' <summary>
        ''' No instance is ever created, so every member is reached through the class name, as
        ''' DRAVOLIODetailsRow.ToLayoutItem does.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Items made here never take space when hidden and are docked to Center. The control is
        ''' Borrowed unless the caller says otherwise.
        ''' </summary>
        Friend Shared Function Item(control As DRAVOLIOControlBase,
                                     Optional width As DRAVOLIOSizePolicy = Nothing,
                                     Optional height As DRAVOLIOSizePolicy = Nothing,
                                     Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                     Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                     Optional key As String = "",
                                     Optional controlOwnership As DRAVOLIOLayoutControlOwnership = DRAVOLIOLayoutControlOwnership.Borrowed) As DRAVOLIOLayoutItem
            ' Width, height and margin are passed on to FromControl as given, so whatever default
            ' a Nothing policy or margin gets is decided there. Only the visibility policy and
            ' Center dock are fixed here.
            Return DRAVOLIOLayoutItem.FromControl(control, width, height, alignment, DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace, margin, DRAVOLIOLayoutDock.Center, key, controlOwnership)
        End Function

        ''' <summary>
        ''' Same as Item, except the control is marked OwnedByComposition.
        ''' </summary>
        Friend Shared Function OwnedItem(control As DRAVOLIOControlBase,
                                         Optional width As DRAVOLIOSizePolicy = Nothing,
                                         Optional height As DRAVOLIOSizePolicy = Nothing,
                                         Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                         Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                         Optional key As String = "") As DRAVOLIOLayoutItem
            ' Routing through Item rather than FromControl means any change to Item's fixed
            ' visibility or dock also changes owned items, so the two stay identical apart from
            ' ownership.
            Return Item(control, width, height, alignment, margin, key, DRAVOLIOLayoutControlOwnership.OwnedByComposition)
        End Function

        ''' <summary>
        ''' Docked items are always Stretch-aligned, and no alignment can be passed in.
        ''' </summary>
        Friend Shared Function DockItem(control As DRAVOLIOControlBase,
                                        dock As DRAVOLIOLayoutDock,
                                        Optional width As DRAVOLIOSizePolicy = Nothing,
                                        Optional height As DRAVOLIOSizePolicy = Nothing,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "",
                                        Optional controlOwnership As DRAVOLIOLayoutControlOwnership = DRAVOLIOLayoutControlOwnership.Borrowed) As DRAVOLIOLayoutItem
            ' DockItem calls FromControl directly instead of going through Item, so edits to
            ' Item's fixed arguments do not reach docked items. The dock side comes only from the
            ' caller.
            Return DRAVOLIOLayoutItem.FromControl(control, width, height, DRAVOLIOLayoutAlignment.Stretch, DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace, margin, dock, key, controlOwnership)
        End Function

        ''' <summary>
        ''' Node items carry no ownership argument. Hidden items take no space and are docked to
        ''' Center.
        ''' </summary>
        Friend Shared Function NodeItem(node As IMASLayoutNode,
                                        Optional width As DRAVOLIOSizePolicy = Nothing,
                                        Optional height As DRAVOLIOSizePolicy = Nothing,
                                        Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "") As DRAVOLIOLayoutItem
            ' The argument order matches Item's call to FromControl minus the ownership argument,
            ' since FromNode takes none.
            Return DRAVOLIOLayoutItem.FromNode(node, width, height, alignment, DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace, margin, DRAVOLIOLayoutDock.Center, key)
        End Function

        ''' <summary>
        ''' Node counterpart of DockItem, with alignment fixed to Stretch and hidden nodes taking no
        ''' space. It is meant for children of the node built by Dock, which takes no per-child dock
        ''' of its own.
        ''' </summary>
        Friend Shared Function DockNodeItem(node As IMASLayoutNode,
                                            dock As DRAVOLIOLayoutDock,
                                            Optional width As DRAVOLIOSizePolicy = Nothing,
                                            Optional height As DRAVOLIOSizePolicy = Nothing,
                                            Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                            Optional key As String = "") As DRAVOLIOLayoutItem
            Return DRAVOLIOLayoutItem.FromNode(node, width, height, DRAVOLIOLayoutAlignment.Stretch, DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace, margin, dock, key)
        End Function

        ''' <summary>
        ''' The size policy shortcuts below forward straight to DRAVOLIOSizePolicy without checking
        ''' anything. Composition code can then build items and policies from one class, and any
        ''' validation of values happens in the policy.
        ''' </summary>
        Friend Shared Function Auto() As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Auto()
        End Function

        ''' <summary>
        ''' The default weight of 1 matches the Fill(1.0F) that DRAVOLIODetailsRow uses for its
        ''' value width and for the whole row width.
        ''' </summary>
        Friend Shared Function Fill(Optional weight As Single = 1) As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Fill(weight)
        End Function

        ''' <summary>
        ''' No default is given, so every fixed size states its length explicitly.
        ''' </summary>
        Friend Shared Function Fixed(value As Single) As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Fixed(value)
        End Function

        ''' <summary>
        ''' The defaults give an unbounded range from 0 to positive infinity.
        ''' </summary>
        Friend Shared Function Range(Optional min As Single = 0, Optional max As Single = Single.PositiveInfinity) As DRAVOLIOSizePolicy
            ' Min and max are forwarded as given, and nothing here checks that min is not above
            ' max.
            Return DRAVOLIOSizePolicy.Range(min, max)
        End Function

        ''' <summary>
        ''' With both defaults the spacer prefers a zero size.
        ''' </summary>
        Friend Shared Function Spacer(Optional preferredWidth As Single = 0, Optional preferredHeight As Single = 0) As IMASLayoutNode
            Return New DRAVOLIOSpacerLayoutNode(preferredWidth, preferredHeight)
        End Function

        ''' <summary>
        ''' The concrete node is returned as IMASLayoutNode, so callers can nest it through NodeItem
        ''' without knowing its type. A Nothing padding is passed unchanged to the node's base
        ''' constructor.
        ''' </summary>
        Friend Shared Function Vertical(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                        Optional spacing As Single = 0,
                                        Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                        Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch) As IMASLayoutNode
            Return New DRAVOLIOVerticalLayoutNode(children, spacing, padding, alignment)
        End Function

        ''' <summary>
        ''' Mirrors Vertical on the other axis and takes the same spacing, padding and alignment
        ''' defaults.
        ''' </summary>
        Friend Shared Function Horizontal(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                          Optional spacing As Single = 0,
                                          Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                          Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch) As IMASLayoutNode
            Return New DRAVOLIOHorizontalLayoutNode(children, spacing, padding, alignment)
        End Function

        ''' <summary>
        ''' There is no spacing or alignment argument. Each child's placement comes from the dock
        ''' stored in its item, as set by DockItem or DockNodeItem.
        ''' </summary>
        Friend Shared Function Dock(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                    Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Return New DRAVOLIODockLayoutNode(children, padding)
        End Function
    End Class

    ''' <summary>
    ''' A form row with a label column beside a value column, and an optional description stacked
    ''' under the value.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIODetailsRow
        ''' <summary>
        ''' Only the settings are stored here, and the layout tree is built later by ToLayoutItem.
        ''' The default spacing of 18 is the gap between the label column and the value stack.
        ''' </summary>
        Friend Sub New(label As DRAVOLIOControlBase,
                       valueControl As DRAVOLIOControlBase,
                       Optional description As DRAVOLIOControlBase = Nothing,
                       Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
                       Optional valueWidth As DRAVOLIOSizePolicy = Nothing,
                       Optional valueHeight As DRAVOLIOSizePolicy = Nothing,
                       Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                       Optional spacing As Single = 18,
                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional margin As DRAVOLIOLayoutThickness = Nothing,
                       Optional key As String = "",
                       Optional useDefaultVisualPolish As Boolean = True)
            ' The label and value are required, while the description may be Nothing.
            If label Is Nothing Then
                Throw New ArgumentNullException(NameOf(label))
            End If

            If valueControl Is Nothing Then
                Throw New ArgumentNullException(NameOf(valueControl))
            End If

            ' The controls are kept as given, and ToLayoutItem wraps them with Item's default
            ' Borrowed ownership, so the row never marks them as owned by the composition.
            Me.Label = label
            Me.ValueControl = valueControl
            Me.Description = description
            ' Unset policies fall back to the label column token, a Fill(1) value width and Auto
            ' heights.
            Me.LabelColumnWidth = If(labelColumnWidth, Layout.DRAVOLIOCompositionPageSizeTokens.DetailsLabelColumnWidthPolicy())
            Me.ValueWidth = If(valueWidth, DRAVOLIOSizePolicy.Fill(1.0F))
            Me.ValueHeight = If(valueHeight, DRAVOLIOSizePolicy.Auto())
            Me.RowHeight = If(rowHeight, DRAVOLIOSizePolicy.Auto())
            ' Spacing is passed through the shared token helper before it is stored, so the
            ' Spacing property and the row built from it hold the helper's result rather than the
            ' raw argument.
            Me.Spacing = SafeSpacing(spacing)
            ' Padding and margin are stored exactly as passed, Nothing included. The polish
            ' substitution happens only when ToLayoutItem resolves them, so these properties
            ' always report the caller's values.
            Me.Padding = padding
            Me.Margin = margin
            ' A null key becomes an empty string.
            Me.Key = If(key, String.Empty)
            ' This flag only decides whether an empty padding or margin is swapped for the row
            ' tokens, and nothing else reads it.
            Me.UseDefaultVisualPolish = useDefaultVisualPolish
        End Sub

        ''' <summary>
        ''' All properties are set once in the constructor, so repeated calls to ToLayoutItem build
        ''' fresh but equivalent item trees.
        ''' </summary>
        Friend ReadOnly Property Label As DRAVOLIOControlBase

        Friend ReadOnly Property ValueControl As DRAVOLIOControlBase

        Friend ReadOnly Property Description As DRAVOLIOControlBase

        Friend ReadOnly Property LabelColumnWidth As DRAVOLIOSizePolicy

        Friend ReadOnly Property ValueWidth As DRAVOLIOSizePolicy

        Friend ReadOnly Property ValueHeight As DRAVOLIOSizePolicy

        Friend ReadOnly Property RowHeight As DRAVOLIOSizePolicy

        Friend ReadOnly Property Spacing As Single

        Friend ReadOnly Property Padding As DRAVOLIOLayoutThickness

        Friend ReadOnly Property Margin As DRAVOLIOLayoutThickness

        Friend ReadOnly Property Key As String

        Friend ReadOnly Property UseDefaultVisualPolish As Boolean

        ''' <summary>
        ''' Builds a horizontal node of two items: the label, and a nested vertical stack holding
        ''' the value and optional description. That node is wrapped in a NodeItem that carries the
        ''' row's height, margin and key. Each call creates new items and nodes.
        ''' </summary>
        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            ' Inside its stack the value always fills the width. ValueWidth applies to the whole
            ' value stack within the row.
            Dim valueItems As New List(Of DRAVOLIOLayoutItem) From {
                DRAVOLIOComposition.Item(ValueControl, DRAVOLIOSizePolicy.Fill(1.0F), ValueHeight)
            }

            ' A description adds a second item to the stack, and only then does the stack get a
            ' nonzero gap.
            If Description IsNot Nothing Then
                ' The description's height is always Auto, whatever ValueHeight is, so a fixed
                ' value height does not stretch the description.
                valueItems.Add(DRAVOLIOComposition.Item(Description, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Auto()))
            End If

            ' With a description the gap is 4. The vertical node adds gaps only between visible
            ' items, so a hidden description leaves the value with no gap in the measured height.
            ' Padding None keeps the row padding as the only inset around the value.
            Dim valueStack = DRAVOLIOComposition.Vertical(
                valueItems.ToArray(),
                spacing:=If(Description Is Nothing, 0.0F, 4.0F),
                padding:=DRAVOLIOLayoutThickness.None(),
                alignment:=DRAVOLIOLayoutAlignment.Stretch)

            ' The row always fills its parent's width. RowHeight, the margin and the key apply to
            ' the whole row.
            Return DRAVOLIOComposition.NodeItem(
                DRAVOLIOComposition.Horizontal(
                    {
                        DRAVOLIOComposition.Item(Label, LabelColumnWidth, DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Start),
                        DRAVOLIOComposition.NodeItem(valueStack, ValueWidth, DRAVOLIOSizePolicy.Auto())
                    },
                    spacing:=Spacing,
                    padding:=ResolveRowPadding(Padding, UseDefaultVisualPolish),
                    alignment:=DRAVOLIOLayoutAlignment.Start),
                width:=DRAVOLIOSizePolicy.Fill(1.0F),
                height:=RowHeight,
                alignment:=DRAVOLIOLayoutAlignment.Stretch,
                margin:=ResolveRowMargin(Margin, UseDefaultVisualPolish),
                key:=Key)
        End Function

        ''' <summary>
        ''' With polish on, an empty padding is replaced by the row token. With polish off, the
        ''' value passes through unchanged, including Nothing.
        ''' </summary>
        Private Shared Function ResolveRowPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            ' Example: with polish on, a caller padding that the token test finds empty becomes
            ' RowPadding, while a nonempty one is kept as is.
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then Return Layout.DRAVOLIOCompositionPageSizeTokens.RowPadding()
            Return value
        End Function

        ''' <summary>
        ''' With polish on, an empty margin is replaced by the row token. With polish off, the value
        ''' passes through unchanged.
        ''' </summary>
        Private Shared Function ResolveRowMargin(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            ' The resolved margin goes on the outer NodeItem, so it sits outside the row padding
            ' that the horizontal node applies inside.
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then Return Layout.DRAVOLIOCompositionPageSizeTokens.RowMargin()
            Return value
        End Function

        ''' <summary>
        ''' Padding and margin share the token class's emptiness test, so both resolvers agree on
        ''' which thicknesses count as empty.
        ''' </summary>
        Private Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
            Return Layout.DRAVOLIOCompositionPageSizeTokens.IsEmptyThickness(value)
        End Function

        ''' <summary>
        ''' The same helper is used wherever row spacing is sanitized, so rows built here match the
        ''' token rules.
        ''' </summary>
        Private Shared Function SafeSpacing(value As Single) As Single
            Return Layout.DRAVOLIOCompositionPageSizeTokens.SafeSpacing(value)
        End Function
    End Class
End Namespace
