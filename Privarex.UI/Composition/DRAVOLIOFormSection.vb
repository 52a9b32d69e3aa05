' Describes a form as label-and-control pairs grouped under a required title, and converts both
' levels into nested layout items. Each DRAVOLIOFormField checks that its label and control exist,
' fills in any width and height policies it was not given, and builds a horizontal row of the two.
' DRAVOLIOFormSection keeps the non-null fields in order and stacks the title, an optional
' description and each field's row vertically. Field rows take their defaults from the page size
' tokens and never apply default padding or margin. The section, in contrast, swaps an empty
' padding or margin for the form defaults when visual polish is on.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Composition
    ''' <summary>Represents one readable form field relation between a label and a control.</summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOFormField
        ''' <summary>
        ''' Required, like the field control; the constructor throws for either one, so ToLayoutItem
        ''' can add both without null checks.
        ''' </summary>
        Private ReadOnly _Label As DRAVOLIOControlBase
        Private ReadOnly _Field As DRAVOLIOControlBase
        ''' <summary>
        ''' Filled in at construction: the label width comes from the page token, the field width
        ''' fills the rest of the row, and both heights default to Auto.
        ''' </summary>
        Private ReadOnly _LabelWidth As DRAVOLIOSizePolicy
        Private ReadOnly _FieldWidth As DRAVOLIOSizePolicy
        Private ReadOnly _FieldHeight As DRAVOLIOSizePolicy
        Private ReadOnly _RowHeight As DRAVOLIOSizePolicy
        Private ReadOnly _Spacing As Single
        ''' <summary>
        ''' Used exactly as given; unlike the sections, a field row has no polish flag and no
        ''' default margin.
        ''' </summary>
        Private ReadOnly _Margin As DRAVOLIOLayoutThickness
        Private ReadOnly _Key As String

        Friend ReadOnly Property Label As DRAVOLIOControlBase
            Get
                Return Me._Label
            End Get
        End Property

        Friend ReadOnly Property Field As DRAVOLIOControlBase
            Get
                Return Me._Field
            End Get
        End Property

        Friend ReadOnly Property LabelWidth As DRAVOLIOSizePolicy
            Get
                Return Me._LabelWidth
            End Get
        End Property

        Friend ReadOnly Property FieldWidth As DRAVOLIOSizePolicy
            Get
                Return Me._FieldWidth
            End Get
        End Property

        Friend ReadOnly Property FieldHeight As DRAVOLIOSizePolicy
            Get
                Return Me._FieldHeight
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

        ''' <summary>
        ''' Example: New(label, box) gives a label width from the page token, a field width of
        ''' Fill(1.0), Auto field and row heights, spacing from SafeSpacing(14) and an empty key.
        ''' </summary>
        Friend Sub New(label As DRAVOLIOControlBase,
                       field As DRAVOLIOControlBase,
                       Optional labelWidth As DRAVOLIOSizePolicy = Nothing,
                       Optional fieldWidth As DRAVOLIOSizePolicy = Nothing,
                       Optional fieldHeight As DRAVOLIOSizePolicy = Nothing,
                       Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                       Optional spacing As Single = 14.0F,
                       Optional margin As DRAVOLIOLayoutThickness = Nothing,
                       Optional key As String = "")
            If label Is Nothing Then Throw New ArgumentNullException(NameOf(label))
            If field Is Nothing Then Throw New ArgumentNullException(NameOf(field))

            Me._Label = label
            Me._Field = field
            Me._LabelWidth = If(labelWidth, DRAVOLIOCompositionPageSizeTokens.FormFieldLabelWidthPolicy())
            Me._FieldWidth = If(fieldWidth, DRAVOLIOSizePolicy.Fill(1.0F))
            Me._FieldHeight = If(fieldHeight, DRAVOLIOSizePolicy.Auto())
            Me._RowHeight = If(rowHeight, DRAVOLIOSizePolicy.Auto())
            Me._Spacing = SafeSpacing(spacing)
            Me._Margin = margin
            Me._Key = If(key, String.Empty)
        End Sub

        ''' <summary>
        ''' Builds a two-item horizontal row: the label is centered vertically at Auto height, and
        ''' the field stretches within the row using its own height policy.
        ''' </summary>
        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            Dim rowChildren As DRAVOLIOLayoutItem() = New DRAVOLIOLayoutItem() {
                DRAVOLIOComposition.Item(Me.Label, Me.LabelWidth, DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Center),
                DRAVOLIOComposition.Item(Me.Field, Me.FieldWidth, Me.FieldHeight, DRAVOLIOLayoutAlignment.Stretch)
            }
            ' The row carries no padding of its own; the wrapping node fills the parent width,
            ' takes its height from RowHeight, and carries the margin and the key.
            Return DRAVOLIOComposition.NodeItem(
                DRAVOLIOComposition.Horizontal(rowChildren, Me.Spacing, DRAVOLIOLayoutThickness.None(), DRAVOLIOLayoutAlignment.Stretch),
                DRAVOLIOSizePolicy.Fill(1.0F),
                Me.RowHeight,
                DRAVOLIOLayoutAlignment.Stretch,
                Me.Margin,
                Me.Key)
        End Function

        ''' <summary>
        ''' Uses the page size tokens, not the section tokens used by DRAVOLIOFormSection, so the
        ''' spacing rule for field rows and the one for form sections can change separately.
        ''' </summary>
        Private Shared Function SafeSpacing(value As Single) As Single
            Return DRAVOLIOCompositionPageSizeTokens.SafeSpacing(value)
        End Function
    End Class

    ''' <summary>Represents one readable form group with a title and form fields.</summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOFormSection
        ''' <summary>
        ''' The title is the only required part of a form section; the constructor throws
        ''' ArgumentNullException without it.
        ''' </summary>
        Private ReadOnly _Title As DRAVOLIOControlBase
        Private ReadOnly _Description As DRAVOLIOControlBase
        ''' <summary>
        ''' Fields with null entries removed, in input order; never Nothing.
        ''' </summary>
        Private ReadOnly _Fields As IReadOnlyList(Of DRAVOLIOFormField)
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

        Friend ReadOnly Property Fields As IReadOnlyList(Of DRAVOLIOFormField)
            Get
                Return Me._Fields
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
        ''' The default spacing between stacked children is 10, tighter than the default of 14
        ''' between a label and its control inside each field.
        ''' </summary>
        Friend Sub New(title As DRAVOLIOControlBase,
                       fields As IEnumerable(Of DRAVOLIOFormField),
                       Optional description As DRAVOLIOControlBase = Nothing,
                       Optional spacing As Single = 10.0F,
                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional margin As DRAVOLIOLayoutThickness = Nothing,
                       Optional key As String = "",
                       Optional useDefaultVisualPolish As Boolean = True)
            If title Is Nothing Then Throw New ArgumentNullException(NameOf(title))

            Me._Title = title
            Me._Description = description
            Me._Fields = NormalizeFields(fields)
            Me._Spacing = SafeSpacing(spacing)
            Me._Padding = padding
            Me._Margin = margin
            Me._Key = If(key, String.Empty)
            Me._UseDefaultVisualPolish = useDefaultVisualPolish
        End Sub

        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            'title and optional description act as the form group header
            Dim children As New List(Of DRAVOLIOLayoutItem)()
            ' Added without a check because the constructor guarantees a title; it is always the
            ' first child, followed by the description if there is one and then one row per field.
            children.Add(DRAVOLIOComposition.Item(Me.Title, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch))
            If Me.Description IsNot Nothing Then children.Add(DRAVOLIOComposition.Item(Me.Description, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Stretch))
            For Each field As DRAVOLIOFormField In Me.Fields
                If field Is Nothing Then Continue For

                children.Add(field.ToLayoutItem())
            Next

            Dim hostedItems As DRAVOLIOLayoutItem() = children.ToArray()
            ' Example: a title, a description and two fields make a stack of four children; the
            ' stack gets the resolved form padding, and the outer node gets the resolved form
            ' margin and the key.
            Return DRAVOLIOComposition.NodeItem(
                DRAVOLIOComposition.Vertical(hostedItems, Me.Spacing, ResolveSectionPadding(Me.Padding, Me.UseDefaultVisualPolish), DRAVOLIOLayoutAlignment.Stretch),
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Auto(),
                DRAVOLIOLayoutAlignment.Stretch,
                ResolveSectionMargin(Me.Margin, Me.UseDefaultVisualPolish),
                Me.Key)
        End Function

        ''' <summary>
        ''' Builds a fresh list, so the section does not follow later edits to the caller's
        ''' collection; a null collection gives an empty list.
        ''' </summary>
        Private Shared Function NormalizeFields(fields As IEnumerable(Of DRAVOLIOFormField)) As IReadOnlyList(Of DRAVOLIOFormField)
            Dim values As New List(Of DRAVOLIOFormField)()
            If fields IsNot Nothing Then
                For Each field As DRAVOLIOFormField In fields
                    If field IsNot Nothing Then values.Add(field)
                Next
            End If

            Return values.AsReadOnly()
        End Function

        ''' <summary>
        ''' Form defaults apply only when polish is on and the given thickness is empty by the
        ''' section token rule; any non-empty value is used unchanged.
        ''' </summary>
        Private Shared Function ResolveSectionPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness(value) Then Return DRAVOLIOCompositionSectionSizeTokens.FormPadding()

            Return value
        End Function

        ''' <summary>
        ''' Same rule as the padding resolver, but it falls back to the form margin token, which
        ''' ends up on the outer node rather than on the stack.
        ''' </summary>
        Private Shared Function ResolveSectionMargin(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness(value) Then Return DRAVOLIOCompositionSectionSizeTokens.FormMargin()

            Return value
        End Function

        Private Shared Function SafeSpacing(value As Single) As Single
            Return DRAVOLIOCompositionSectionSizeTokens.SafeSpacing(value)
        End Function
    End Class
End Namespace
