' Describes settings screens as rows that pair a text column with an editor, grouped into titled
' sections, and converts both into nested layout items. Each DRAVOLIOSettingsRow requires a label
' and an editor, and stacks the label over an optional description. It sets that text column
' beside the editor in a horizontal row whose padding and margin fall back to page row defaults
' when polish is on and the given value is empty. DRAVOLIOSettingsSection keeps the non-null rows
' in order and stacks an optional title, an optional description and each row vertically. It falls
' back to settings defaults for its own padding and margin.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Composition
    ''' <summary>Represents one settings row relation between a label, description, and editor.</summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSettingsRow
        ''' <summary>
        ''' Required together with the editor; the constructor throws ArgumentNullException for
        ''' either one, while the description may be Nothing.
        ''' </summary>
        Private ReadOnly _Label As DRAVOLIOControlBase
        Private ReadOnly _Description As DRAVOLIOControlBase
        Private ReadOnly _Editor As DRAVOLIOControlBase
        ''' <summary>
        ''' Defaults to Fill(1.0), so the text column takes the width left after the editor, whose
        ''' own default width comes from the page size tokens.
        ''' </summary>
        Private ReadOnly _LabelColumnWidth As DRAVOLIOSizePolicy
        Private ReadOnly _EditorWidth As DRAVOLIOSizePolicy
        Private ReadOnly _EditorHeight As DRAVOLIOSizePolicy
        Private ReadOnly _RowHeight As DRAVOLIOSizePolicy
        ''' <summary>
        ''' The gap between the text column and the editor; it defaults to 18 and is passed through
        ''' the page token spacing rule.
        ''' </summary>
        Private ReadOnly _Spacing As Single
        ''' <summary>
        ''' Padding and margin are stored as given; ResolveRowPadding and ResolveRowMargin replace
        ''' empty values only while the layout is being built.
        ''' </summary>
        Private ReadOnly _Padding As DRAVOLIOLayoutThickness
        Private ReadOnly _Margin As DRAVOLIOLayoutThickness
        Private ReadOnly _Key As String
        Private ReadOnly _UseDefaultVisualPolish As Boolean

        Friend ReadOnly Property Label As DRAVOLIOControlBase
            Get
                Return Me._Label
            End Get
        End Property

        Friend ReadOnly Property Description As DRAVOLIOControlBase
            Get
                Return Me._Description
            End Get
        End Property

        Friend ReadOnly Property Editor As DRAVOLIOControlBase
            Get
                Return Me._Editor
            End Get
        End Property

        Friend ReadOnly Property LabelColumnWidth As DRAVOLIOSizePolicy
            Get
                Return Me._LabelColumnWidth
            End Get
        End Property

        Friend ReadOnly Property EditorWidth As DRAVOLIOSizePolicy
            Get
                Return Me._EditorWidth
            End Get
        End Property

        Friend ReadOnly Property EditorHeight As DRAVOLIOSizePolicy
            Get
                Return Me._EditorHeight
            End Get
        End Property

        Friend ReadOnly Property RowHeight As DRAVOLIOSizePolicy
            Get
                Return Me._RowHeight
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

        ''' <summary>
        ''' Example: New(label, toggle) gives a Fill(1.0) text column, the token editor width, Auto
        ''' editor and row heights, spacing from SafeSpacing(18), an empty key and polish on.
        ''' </summary>
        Friend Sub New(label As DRAVOLIOControlBase,
                       editor As DRAVOLIOControlBase,
                       Optional description As DRAVOLIOControlBase = Nothing,
                       Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
                       Optional editorWidth As DRAVOLIOSizePolicy = Nothing,
                       Optional editorHeight As DRAVOLIOSizePolicy = Nothing,
                       Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                       Optional spacing As Single = 18.0F,
                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional margin As DRAVOLIOLayoutThickness = Nothing,
                       Optional key As String = "",
                       Optional useDefaultVisualPolish As Boolean = True)
            If label Is Nothing Then Throw New ArgumentNullException(NameOf(label))
            If editor Is Nothing Then Throw New ArgumentNullException(NameOf(editor))

            Me._Label = label
            Me._Description = description
            Me._Editor = editor
            Me._LabelColumnWidth = If(labelColumnWidth, DRAVOLIOSizePolicy.Fill(1.0F))
            Me._EditorWidth = If(editorWidth, DRAVOLIOCompositionPageSizeTokens.SettingsEditorWidthPolicy())
            Me._EditorHeight = If(editorHeight, DRAVOLIOSizePolicy.Auto())
            Me._RowHeight = If(rowHeight, DRAVOLIOSizePolicy.Auto())
            Me._Spacing = SafeSpacing(spacing)
            Me._Padding = padding
            Me._Margin = margin
            Me._Key = If(key, String.Empty)
            Me._UseDefaultVisualPolish = useDefaultVisualPolish
        End Sub

        ''' <summary>
        ''' Produces a node whose inner horizontal row has exactly two children: the text column
        ''' stack and the editor.
        ''' </summary>
        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            'label and optional description form the left text column
            Dim labelItems As New List(Of DRAVOLIOLayoutItem)()
            labelItems.Add(DRAVOLIOComposition.Item(Me.Label, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch))
            If Me.Description IsNot Nothing Then labelItems.Add(DRAVOLIOComposition.Item(Me.Description, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch))
            Dim labelHostedItems As DRAVOLIOLayoutItem() = labelItems.ToArray()
            ' The stack gap is 4 when a description sits under the label and 0 when the label is
            ' alone; the stack itself has no padding.
            Dim labelStack As IMASLayoutNode = DRAVOLIOComposition.Vertical(labelHostedItems, If(Me.Description Is Nothing, 0.0F, 4.0F), DRAVOLIOLayoutThickness.None(), DRAVOLIOLayoutAlignment.Stretch)
            'the editor column is kept readable and centered vertically relative to the settings row
            Dim rowChildren As DRAVOLIOLayoutItem() = New DRAVOLIOLayoutItem() {
                DRAVOLIOComposition.NodeItem(labelStack, Me.LabelColumnWidth, DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch),
                DRAVOLIOComposition.Item(Me.Editor, Me.EditorWidth, Me.EditorHeight, DRAVOLIOLayoutAlignment.Center)
            }
            ' The row centers its children vertically, so an editor shorter than the text column
            ' sits at its middle. The outer node fills the parent width, takes its height from
            ' RowHeight, and carries the resolved margin and the key.
            Return DRAVOLIOComposition.NodeItem(
                DRAVOLIOComposition.Horizontal(rowChildren, Me.Spacing, ResolveRowPadding(Me.Padding, Me.UseDefaultVisualPolish), DRAVOLIOLayoutAlignment.Center),
                DRAVOLIOSizePolicy.Fill(1.0F),
                Me.RowHeight,
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveRowMargin(Me.Margin, Me.UseDefaultVisualPolish),
                Me.Key)
        End Function

        ''' <summary>
        ''' Unlike the sections, rows take their defaults from the page size tokens; with polish off
        ''' an empty padding stays empty.
        ''' </summary>
        Private Shared Function ResolveRowPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then Return DRAVOLIOCompositionPageSizeTokens.RowPadding()

            Return value
        End Function

        ''' <summary>
        ''' Mirrors the padding resolver but falls back to the page row margin, which lands on the
        ''' outer node instead of the inner row.
        ''' </summary>
        Private Shared Function ResolveRowMargin(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then Return DRAVOLIOCompositionPageSizeTokens.RowMargin()

            Return value
        End Function

        ''' <summary>
        ''' Shared by both resolvers, so padding and margin use one emptiness rule.
        ''' </summary>
        Private Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
            Return DRAVOLIOCompositionPageSizeTokens.IsEmptyThickness(value)
        End Function

        Private Shared Function SafeSpacing(value As Single) As Single
            Return DRAVOLIOCompositionPageSizeTokens.SafeSpacing(value)
        End Function
    End Class

    ''' <summary>Represents one settings group with a title, optional description, and setting rows.</summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSettingsSection
        ''' <summary>
        ''' Not checked for null, unlike the form section title; a section without a title starts
        ''' directly with its description or its first row.
        ''' </summary>
        Private ReadOnly _Title As DRAVOLIOControlBase
        Private ReadOnly _Description As DRAVOLIOControlBase
        ''' <summary>
        ''' Non-null rows in input order, copied at construction; never Nothing.
        ''' </summary>
        Private ReadOnly _Rows As IReadOnlyList(Of DRAVOLIOSettingsRow)
        Private ReadOnly _Spacing As Single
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

        Friend ReadOnly Property Rows As IReadOnlyList(Of DRAVOLIOSettingsRow)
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

        ''' <summary>
        ''' The default spacing of 12 between stacked children is run through the section token
        ''' spacing rule.
        ''' </summary>
        Friend Sub New(title As DRAVOLIOControlBase,
                       rows As IEnumerable(Of DRAVOLIOSettingsRow),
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
            Me._Key = If(key, String.Empty)
            Me._UseDefaultVisualPolish = useDefaultVisualPolish
        End Sub

        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            'title and optional description act as the settings group header
            Dim children As New List(Of DRAVOLIOLayoutItem)()
            ' Each header part is added only when present, so the first child may be the title,
            ' the description or the first row.
            If Me.Title IsNot Nothing Then children.Add(DRAVOLIOComposition.Item(Me.Title, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch))
            If Me.Description IsNot Nothing Then children.Add(DRAVOLIOComposition.Item(Me.Description, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch))
            For Each row As DRAVOLIOSettingsRow In Me.Rows
                If row Is Nothing Then Continue For

                children.Add(row.ToLayoutItem())
            Next

            Dim hostedItems As DRAVOLIOLayoutItem() = children.ToArray()
            ' Example: no title, a description and three rows give four children. With polish on,
            ' an empty padding becomes the settings padding token on the stack and an empty margin
            ' becomes the settings margin token on the outer node.
            Return DRAVOLIOComposition.NodeItem(
                DRAVOLIOComposition.Vertical(hostedItems, Me.Spacing, ResolveSectionPadding(Me.Padding, Me.UseDefaultVisualPolish), DRAVOLIOLayoutAlignment.Stretch),
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveSectionMargin(Me.Margin, Me.UseDefaultVisualPolish),
                Me.Key)
        End Function

        ''' <summary>
        ''' Null rows are dropped here, so Rows never holds Nothing; a null source yields an empty
        ''' read-only list.
        ''' </summary>
        Private Shared Function NormalizeRows(rows As IEnumerable(Of DRAVOLIOSettingsRow)) As IReadOnlyList(Of DRAVOLIOSettingsRow)
            Dim values As New List(Of DRAVOLIOSettingsRow)()
            If rows IsNot Nothing Then
                For Each row As DRAVOLIOSettingsRow In rows
                    If row IsNot Nothing Then values.Add(row)
                Next
            End If

            Return values.AsReadOnly()
        End Function

        ''' <summary>
        ''' Applies the settings defaults only when polish is on and the value is empty by the
        ''' section token rule.
        ''' </summary>
        Private Shared Function ResolveSectionPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness(value) Then Return DRAVOLIOCompositionSectionSizeTokens.SettingsPadding()

            Return value
        End Function

        Private Shared Function ResolveSectionMargin(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness(value) Then Return DRAVOLIOCompositionSectionSizeTokens.SettingsMargin()

            Return value
        End Function

        ''' <summary>
        ''' Uses the section tokens, while DRAVOLIOSettingsRow uses the page tokens for its own
        ''' spacing.
        ''' </summary>
        Private Shared Function SafeSpacing(value As Single) As Single
            Return DRAVOLIOCompositionSectionSizeTokens.SafeSpacing(value)
        End Function
    End Class
End Namespace
