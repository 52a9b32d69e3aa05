' Builds a vertical details group from an optional title, an optional description and a list of
' detail rows, and turns it into one layout item. The constructor stores the parts once: it drops
' null rows, passes spacing through the section size tokens and turns a null key into an empty
' string. ToLayoutItem stacks the title, then the description, then each row's own layout item
' from top to bottom. Only at that point does it replace an empty padding or margin with the
' details defaults, and only when default visual polish is on.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Composition
    ''' <summary>Represents one readable details group with a title and detail rows.</summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIODetailsSection
        ''' <summary>
        ''' Unlike the form section title, this title is not checked for null, and ToLayoutItem
        ''' leaves it out when it is absent.
        ''' </summary>
        Private ReadOnly _Title As DRAVOLIOControlBase
        Private ReadOnly _Description As DRAVOLIOControlBase
        ''' <summary>
        ''' Holds only non-null rows, in the order given; a null source gives an empty list rather
        ''' than Nothing.
        ''' </summary>
        Private ReadOnly _Rows As IReadOnlyList(Of DRAVOLIODetailsRow)
        Private ReadOnly _Spacing As Single
        ''' <summary>
        ''' Kept exactly as passed, so Padding reports what the caller gave; an empty value is
        ''' swapped for the details default only when the layout item is built.
        ''' </summary>
        Private ReadOnly _Padding As DRAVOLIOLayoutThickness
        Private ReadOnly _Margin As DRAVOLIOLayoutThickness
        Private ReadOnly _Key As String
        Private ReadOnly _UseDefaultVisualPolish As Boolean

        Friend ReadOnly Property Title As DRAVOLIOControlBase
            Get
                Return Me._Title
            End Get
        End Property

        Friend ReadOnly Property Description As DRAVOLIOControlBase
            Get
                Return Me._Description
            End Get
        End Property

        Friend ReadOnly Property Rows As IReadOnlyList(Of DRAVOLIODetailsRow)
            Get
                Return Me._Rows
            End Get
        End Property

        Friend ReadOnly Property Spacing As Single
            Get
                Return Me._Spacing
            End Get
        End Property

        Friend ReadOnly Property Padding As DRAVOLIOLayoutThickness
            Get
                Return Me._Padding
            End Get
        End Property

        Friend ReadOnly Property Margin As DRAVOLIOLayoutThickness
            Get
                Return Me._Margin
            End Get
        End Property

        Friend ReadOnly Property Key As String
            Get
                Return Me._Key
            End Get
        End Property

        Friend ReadOnly Property UseDefaultVisualPolish As Boolean
            Get
                Return Me._UseDefaultVisualPolish
            End Get
        End Property

        Friend Sub New(title As DRAVOLIOControlBase,
                       rows As IEnumerable(Of DRAVOLIODetailsRow),
                       Optional description As DRAVOLIOControlBase = Nothing,
                       Optional spacing As Single = 12.0F,
                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional margin As DRAVOLIOLayoutThickness = Nothing,
                       Optional key As String = "",
                       Optional useDefaultVisualPolish As Boolean = True)
            Me._Title = title
            Me._Description = description
            Me._Rows = NormalizeRows(rows)
            Me._Spacing = SafeSpacing(spacing)
            Me._Padding = padding
            Me._Margin = margin
            ' A null key becomes an empty string, so Key is never Nothing.
            Me._Key = If(key, String.Empty)
            Me._UseDefaultVisualPolish = useDefaultVisualPolish
        End Sub

        ''' <summary>
        ''' Example: a title, no description and two rows give three children in the stack, with the
        ''' title first; with no title and no rows the stack is empty, but the node is still
        ''' returned with its padding, margin and key.
        ''' </summary>
        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            'title and optional description act as the details group header
            Dim children As New List(Of DRAVOLIOLayoutItem)()
            If Me.Title IsNot Nothing Then children.Add(DRAVOLIOComposition.Item(Me.Title, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch))
            If Me.Description IsNot Nothing Then children.Add(DRAVOLIOComposition.Item(Me.Description, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch))
            For Each row As DRAVOLIODetailsRow In Me.Rows
                If row Is Nothing Then Continue For

                children.Add(row.ToLayoutItem())
            Next

            Dim hostedItems As DRAVOLIOLayoutItem() = children.ToArray()
            ' The outer node fills the available width and takes its height from its content; the
            ' resolved padding goes on the inner stack, while the resolved margin and the key sit
            ' on this outer node.
            Return DRAVOLIOComposition.NodeItem(
                DRAVOLIOComposition.Vertical(hostedItems, Me.Spacing, ResolveSectionPadding(Me.Padding, Me.UseDefaultVisualPolish), DRAVOLIOLayoutAlignment.Stretch),
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveSectionMargin(Me.Margin, Me.UseDefaultVisualPolish),
                Me.Key)
        End Function

        ''' <summary>
        ''' Copies into a new list, so later changes to the caller's collection do not reach the
        ''' section.
        ''' </summary>
        Private Shared Function NormalizeRows(rows As IEnumerable(Of DRAVOLIODetailsRow)) As IReadOnlyList(Of DRAVOLIODetailsRow)
            Dim values As New List(Of DRAVOLIODetailsRow)()
            If rows IsNot Nothing Then
                For Each row As DRAVOLIODetailsRow In rows
                    If row IsNot Nothing Then values.Add(row)
                Next
            End If

            Return values.AsReadOnly()
        End Function

        ''' <summary>
        ''' Uses the details padding token only when polish is on and the given thickness counts as
        ''' empty by the section token rule; with polish off an empty padding is passed through
        ''' unchanged.
        ''' </summary>
        Private Shared Function ResolveSectionPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness(value) Then Return DRAVOLIOCompositionSectionSizeTokens.DetailsPadding()

            Return value
        End Function

        Private Shared Function ResolveSectionMargin(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness(value) Then Return DRAVOLIOCompositionSectionSizeTokens.DetailsMargin()

            Return value
        End Function

        ''' <summary>
        ''' Delegates to the section size tokens, the same spacing rule that the form and settings
        ''' sections apply to their own spacing.
        ''' </summary>
        Private Shared Function SafeSpacing(value As Single) As Single
            Return DRAVOLIOCompositionSectionSizeTokens.SafeSpacing(value)
        End Function
    End Class
End Namespace
