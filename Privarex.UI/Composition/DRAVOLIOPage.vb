' Builds page layouts as IMASLayoutNode trees from controls and layout nodes: forms, editor pages,
' settings and details pages, empty-state pages, wizard steps, selection dialogs and plain
' vertical stacks. Text overloads turn strings into labels through DRAVOLIOPageLabelRecipeFactory
' and pass them to the control overloads. Those either construct section, row and field objects or
' stack items in a DRAVOLIOComposition.Vertical node. Page builders add items in a fixed order:
' header (title, description), then body, then an End-aligned actions item. The stack is then
' wrapped in a vertical scroll node or a max-width column. Spacing goes through SafeSpacing, and
' padding and margins through resolvers that use DRAVOLIOCompositionPageSizeTokens values when
' useDefaultVisualPolish is on.
Imports System.ComponentModel
Imports System.Globalization
Imports Privarex.UI.Layout

Namespace Composition

''' <summary>
''' A static factory: every member is Shared, and the private constructor below prevents instances,
''' so no state is kept between calls. The EditorBrowsable attribute with Advanced hides the type
''' from the default IntelliSense member listing in Visual Studio.
''' </summary>
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOPage

    ''' <summary>
    ''' Default gap for the two Vertical overloads and VerticalNodes. Those pass it to
    ''' DRAVOLIOComposition.Vertical as given, without SafeSpacing.
    ''' </summary>
    Private Const DEFAULT_PAGE_SPACING As Single = 12.0F
    ''' <summary>
    ''' Default gap between rows for Form, EditorPage and WizardPage. SettingsPage and DetailsPage
    ''' use a literal 18 instead.
    ''' </summary>
    Private Const DEFAULT_FORM_SPACING As Single = 16.0F
    ''' <summary>
    ''' Default spacing for the Section overloads, forwarded unchanged to the DRAVOLIOFormSection
    ''' constructor.
    ''' </summary>
    Private Const DEFAULT_FORM_SECTION_SPACING As Single = 14.0F
    ''' <summary>
    ''' Default spacing for the Field overloads, forwarded unchanged to the DRAVOLIOFormField
    ''' constructor.
    ''' </summary>
    Private Const DEFAULT_FORM_FIELD_SPACING As Single = 14.0F
    ''' <summary>
    ''' Default gap between buttons in ActionsRow and WizardActionsRow; it passes through
    ''' SafeSpacing there.
    ''' </summary>
    Private Const DEFAULT_FORM_ACTIONS_SPACING As Single = 10.0F
    Private Const DEFAULT_HEADER_HEIGHT As Single = 44.0F
    Private Const DEFAULT_DESCRIPTION_HEIGHT As Single = 44.0F
    Private Const DEFAULT_ACTIONS_HEIGHT As Single = 44.0F
    Private Const DEFAULT_ACTIONS_WIDTH As Single = 220.0F
    Private Const DEFAULT_FIELD_HEIGHT As Single = 44.0F

    ''' <summary>
    ''' Core form builder; the field and EditorPage overloads end here. The rows stack top to bottom
    ''' as title, description, the given items and the submit area, and each missing control drops
    ''' its row. The result is a scroll node when scrollEnabled is True, otherwise the stack,
    ''' possibly inside a max-width column.
    ''' </summary>
    Public Shared Function Form(
        fields As IEnumerable(Of DRAVOLIOLayoutItem),
        Optional title As Controls.DRAVOLIOControlBase = Nothing,
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional submitArea As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
        Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 0,
        Optional scrollEnabled As Boolean = False,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        ' The order of Add calls into this list is the vertical order of the page, so header items
        ' must be added before fields and the submit area after them.
        Dim items As New List(Of DRAVOLIOLayoutItem)()

        ' Title row: full width via Fill(1), height from titleHeight or Auto, stretched, with the
        ' polished title margin or None. It gets an empty key and Borrowed ownership.
        If title IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    title,
                    DRAVOLIOSizePolicy.Fill(1),
                    If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveFormTitleMargin(useDefaultVisualPolish),
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed
                )
            )
        End If

        ' Same pattern as the title, but with the description margin token. Without a title, the
        ' description becomes the first row.
        If description IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    description,
                    DRAVOLIOSizePolicy.Fill(1),
                    If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveFormDescriptionMargin(useDefaultVisualPolish),
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed
                )
            )
        End If

        ' Items are added exactly as given, in order, without filtering or rekeying. A Nothing
        ' sequence still yields a page with header and submit rows.
        If fields IsNot Nothing Then

            For Each fieldItem In fields
                items.Add(fieldItem)
            Next

        End If

        ' The submit area is a single control. Its width defaults to Auto rather than Fill, and
        ' End alignment pushes it to the trailing edge. The section-based builders take a layout
        ' node here instead.
        If submitArea IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    submitArea,
                    If(submitAreaWidth, DRAVOLIOSizePolicy.Auto()),
                    If(submitAreaHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.[End],
                    ResolveFormActionsMargin(useDefaultVisualPolish),
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed
                )
            )
        End If

        ' Padding is resolved before layout. For example, with padding left as Nothing and polish
        ' on, FormPagePadding is used if IsEmptyThickness reports empty. With polish off, the
        ' Nothing goes through unchanged.
        Dim content As IMASLayoutNode =
            DRAVOLIOComposition.Vertical(
                items.ToArray(),
                SafeSpacing(spacing),
                ResolveFormPadding(padding, useDefaultVisualPolish),
                DRAVOLIOLayoutAlignment.Stretch)

        ' Scrolling and the width cap are exclusive here. With scroll on, maxContentWidth is
        ' handed to the scroll node and no extra wrapper column is created. A Nothing scrollKey
        ' becomes String.Empty.
        If scrollEnabled Then
            Return New DRAVOLIOVerticalScrollLayoutNode(content, If(scrollKey, String.Empty), maxContentWidth, Nothing)
        End If

        ' Without scrolling, WrapMaxContentWidth decides whether a fixed-width centred column is
        ' added or the stack is returned as is.
        Return WrapMaxContentWidth(content, maxContentWidth)

    End Function

    ''' <summary>
    ''' Converts DRAVOLIOFormField entries into layout items via ToLayoutItem, keeping their order.
    ''' All other arguments are passed unchanged to the item overload, so defaults and behaviour
    ''' match it.
    ''' </summary>
    Public Shared Function Form(
        fields As IEnumerable(Of DRAVOLIOFormField),
        Optional title As Controls.DRAVOLIOControlBase = Nothing,
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional submitArea As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
        Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 0,
        Optional scrollEnabled As Boolean = False,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        Dim items As New List(Of DRAVOLIOLayoutItem)()

        ' A Nothing sequence and Nothing entries are skipped, so the forwarded array may be empty,
        ' leaving only the header and submit rows.
        If fields IsNot Nothing Then
            For Each fieldEntry In fields
                If fieldEntry IsNot Nothing Then
                    items.Add(fieldEntry.ToLayoutItem())
                End If
            Next
        End If

        ' items.ToArray() is a DRAVOLIOLayoutItem array, so this call binds to the item overload and
        ' does not recurse into this one.
        Return Form(
            items.ToArray(),
            title,
            description,
            submitArea,
            spacing,
            padding,
            titleHeight,
            descriptionHeight,
            submitAreaWidth,
            submitAreaHeight,
            maxContentWidth,
            scrollEnabled,
            scrollKey,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Section-based form. Here actions is a layout node, for example one built by ActionsRow, not
    ''' a single control. Building is shared with SettingsPage and DetailsPage through
    ''' BuildSectionTemplatePage.
    ''' </summary>
    Public Shared Function Form(
        sections As IEnumerable(Of DRAVOLIOFormSection),
        Optional title As Controls.DRAVOLIOControlBase = Nothing,
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional actions As IMASLayoutNode = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 0,
        Optional scrollEnabled As Boolean = False,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        ' TSection is inferred as DRAVOLIOFormSection from the lambda. Passing ResolveFormPadding
        ' gives this page the same padding token as the item-based Form.
        Return BuildSectionTemplatePage(
            sections,
            Function(sectionItem) sectionItem.ToLayoutItem(),
            title,
            description,
            actions,
            spacing,
            padding,
            titleHeight,
            descriptionHeight,
            actionsWidth,
            actionsHeight,
            maxContentWidth,
            scrollEnabled,
            scrollKey,
            useDefaultVisualPolish,
            AddressOf ResolveFormPadding)

    End Function

    ''' <summary>
    ''' Plain forwarding to the DRAVOLIOFormSection constructor. Whatever that type does with
    ''' Nothing padding, margin or description applies here.
    ''' </summary>
    Public Shared Function Section(
        title As Controls.DRAVOLIOControlBase,
        fields As IEnumerable(Of DRAVOLIOFormField),
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SECTION_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOFormSection

        Return New DRAVOLIOFormSection(
            title,
            fields,
            description,
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' The title label is always created, even for an empty or whitespace titleText.
    ''' SettingsSection and DetailsSection instead skip blank titles. The description label is
    ''' created only when descriptionText has visible characters.
    ''' </summary>
    Public Shared Function Section(
        titleText As String,
        fields As IEnumerable(Of DRAVOLIOFormField),
        Optional descriptionText As String = "",
        Optional spacing As Single = DEFAULT_FORM_SECTION_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOFormSection

        Dim titleControl As Controls.DRAVOLIOLabel =
            DRAVOLIOPageLabelRecipeFactory.CreateSectionTitle(titleText)
        Dim descriptionControl As Controls.DRAVOLIOLabel = Nothing

        If Not String.IsNullOrWhiteSpace(descriptionText) Then
            descriptionControl =
                DRAVOLIOPageLabelRecipeFactory.CreateSectionDescription(descriptionText)
        End If

        ' The casts to DRAVOLIOControlBase make the call resolve to the control overload.
        ' descriptionControl may still be Nothing here, which that overload accepts as an optional
        ' description.
        Return Section(
            CType(titleControl, Controls.DRAVOLIOControlBase),
            fields,
            CType(descriptionControl, Controls.DRAVOLIOControlBase),
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Forwards to the DRAVOLIOFormField constructor. Size policies left as Nothing arrive there as
    ''' Nothing, so their defaults come from that type, not from this class.
    ''' </summary>
    Public Shared Function Field(
        labelControl As Controls.DRAVOLIOControlBase,
        fieldControl As Controls.DRAVOLIOControlBase,
        Optional labelWidth As DRAVOLIOSizePolicy = Nothing,
        Optional fieldWidth As DRAVOLIOSizePolicy = Nothing,
        Optional fieldHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = DEFAULT_FORM_FIELD_SPACING,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "") As DRAVOLIOFormField

        Return New DRAVOLIOFormField(
            labelControl,
            fieldControl,
            labelWidth,
            fieldWidth,
            fieldHeight,
            rowHeight,
            spacing,
            margin,
            key)

    End Function

    ''' <summary>
    ''' Always creates a label through CreateFormFieldLabel, including for empty text, then forwards
    ''' to the control overload with every other argument unchanged.
    ''' </summary>
    Public Shared Function Field(
        labelText As String,
        fieldControl As Controls.DRAVOLIOControlBase,
        Optional labelWidth As DRAVOLIOSizePolicy = Nothing,
        Optional fieldWidth As DRAVOLIOSizePolicy = Nothing,
        Optional fieldHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = DEFAULT_FORM_FIELD_SPACING,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "") As DRAVOLIOFormField

        Return Field(
            CType(DRAVOLIOPageLabelRecipeFactory.CreateFormFieldLabel(labelText), Controls.DRAVOLIOControlBase),
            fieldControl,
            labelWidth,
            fieldWidth,
            fieldHeight,
            rowHeight,
            spacing,
            margin,
            key)

    End Function

    ''' <summary>
    ''' Parameters come height first, then width, but DRAVOLIOComposition.Item takes width before height,
    ''' so the two are swapped on the way through. Keep that swap if arguments are added or
    ''' reordered. Width defaults to Fill(1), so the control spans the column. Height defaults to
    ''' Auto.
    ''' </summary>
    Public Shared Function Item(
        control As Controls.DRAVOLIOControlBase,
        Optional height As DRAVOLIOSizePolicy = Nothing,
        Optional width As DRAVOLIOSizePolicy = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "") As DRAVOLIOLayoutItem

        ' Alignment is always Stretch and ownership Borrowed. The key stays empty unless given,
        ' and the margin goes through without polish tokens.
        Return DRAVOLIOComposition.Item(
            control,
            If(width, DRAVOLIOSizePolicy.Fill(1)),
            If(height, DRAVOLIOSizePolicy.Auto()),
            DRAVOLIOLayoutAlignment.Stretch,
            margin,
            key,
            DRAVOLIOLayoutControlOwnership.Borrowed)

    End Function

    ''' <summary>
    ''' Orders the buttons secondary first and primary last, so the primary action ends the row. If
    ''' both are Nothing the result is an empty horizontal row, not Nothing.
    ''' </summary>
    Public Shared Function ActionsRow(
        primary As Controls.DRAVOLIOControlBase,
        Optional secondary As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_ACTIONS_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        ' Only non-Nothing controls are added, so a missing secondary leaves the primary as the
        ' single child with index 0.
        Dim controlList As New List(Of Controls.DRAVOLIOControlBase)()

        If secondary IsNot Nothing Then
            controlList.Add(secondary)
        End If

        If primary IsNot Nothing Then
            controlList.Add(primary)
        End If

        ' controlList.ToArray() is a DRAVOLIOControlBase array, so this call binds to the sequence
        ' overload below and does not recurse.
        Return ActionsRow(
            controlList.ToArray(),
            spacing,
            padding,
            key,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Each non-Nothing control becomes an Auto-by-Auto item centred across the row, with no
    ''' margin. The row is a horizontal node with safe spacing and the actions padding token when
    ''' polish applies.
    ''' </summary>
    Public Shared Function ActionsRow(
        controls As IEnumerable(Of Controls.DRAVOLIOControlBase),
        Optional spacing As Single = DEFAULT_FORM_ACTIONS_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        Dim items As New List(Of DRAVOLIOLayoutItem)()

        If controls IsNot Nothing Then

            ' The index counts only controls actually added, so Nothing entries leave no gaps. For
            ' example, key "footer" with {Nothing, okButton, cancelButton} gives "footer.0" for
            ' okButton and "footer.1" for cancelButton.
            Dim itemIndex As Integer = 0
            For Each control In controls
                If control IsNot Nothing Then
                    ' With an empty key the children keep empty keys instead of getting ".0" and
                    ' the like. InvariantCulture keeps the digits the same under any current
                    ' culture.
                    Dim childKey As String =
                        If(String.IsNullOrEmpty(key),
                           String.Empty,
                           key & "." & itemIndex.ToString(CultureInfo.InvariantCulture))

                    items.Add(
                        DRAVOLIOComposition.Item(
                            control,
                            DRAVOLIOSizePolicy.Auto(),
                            DRAVOLIOSizePolicy.Auto(),
                            DRAVOLIOLayoutAlignment.Center,
                            Nothing,
                            childKey,
                            DRAVOLIOLayoutControlOwnership.Borrowed))

                    itemIndex += 1
                End If
            Next
        End If

        ' The row itself is Center-aligned. Its width depends on how the caller places it, for
        ' example as an Auto-width End-aligned actions item in the page builders.
        Return DRAVOLIOComposition.Horizontal(
            items.ToArray(),
            SafeSpacing(spacing),
            ResolveActionsPadding(padding, useDefaultVisualPolish),
            DRAVOLIOLayoutAlignment.Center)

    End Function

    ''' <summary>
    ''' Wraps one control as a trailing actions item with Auto width and height by default. Unlike
    ''' Form's submit row, the margin comes from the caller and no polish token is applied.
    ''' </summary>
    Public Shared Function Actions(
        control As Controls.DRAVOLIOControlBase,
        Optional width As DRAVOLIOSizePolicy = Nothing,
        Optional height As DRAVOLIOSizePolicy = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "") As DRAVOLIOLayoutItem

        Return DRAVOLIOComposition.Item(
            control,
            If(width, DRAVOLIOSizePolicy.Auto()),
            If(height, DRAVOLIOSizePolicy.Auto()),
            DRAVOLIOLayoutAlignment.[End],
            margin,
            key,
            DRAVOLIOLayoutControlOwnership.Borrowed)

    End Function

    ''' <summary>
    ''' Same as the section-based Form, but it scrolls and caps content width at 760 by default. All
    ''' arguments are forwarded unchanged.
    ''' </summary>
    Public Shared Function EditorPage(
        sections As IEnumerable(Of DRAVOLIOFormSection),
        Optional title As Controls.DRAVOLIOControlBase = Nothing,
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional actions As IMASLayoutNode = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 760,
        Optional scrollEnabled As Boolean = True,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        ' sections is a DRAVOLIOFormSection sequence and actions a node, so this binds to the
        ' section-based Form overload.
        Return Form(
            sections,
            title,
            description,
            actions,
            spacing,
            padding,
            titleHeight,
            descriptionHeight,
            actionsWidth,
            actionsHeight,
            maxContentWidth,
            scrollEnabled,
            scrollKey,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Same as the field-based Form, with the editor defaults of a 760 width cap and scrolling on.
    ''' </summary>
    Public Shared Function EditorPage(
        fields As IEnumerable(Of DRAVOLIOFormField),
        Optional title As Controls.DRAVOLIOControlBase = Nothing,
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional submitArea As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
        Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 760,
        Optional scrollEnabled As Boolean = True,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        Return Form(
            fields,
            title,
            description,
            submitArea,
            spacing,
            padding,
            titleHeight,
            descriptionHeight,
            submitAreaWidth,
            submitAreaHeight,
            maxContentWidth,
            scrollEnabled,
            scrollKey,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Settings pages use a wider default gap of 18 and the SettingsPagePadding token. Otherwise
    ''' they follow the same header, sections, actions order as the section-based Form.
    ''' </summary>
    Public Shared Function SettingsPage(
        sections As IEnumerable(Of DRAVOLIOSettingsSection),
        Optional title As Controls.DRAVOLIOControlBase = Nothing,
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional actions As IMASLayoutNode = Nothing,
        Optional spacing As Single = 18,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 760,
        Optional scrollEnabled As Boolean = True,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        ' TSection is DRAVOLIOSettingsSection here. Each section supplies its own layout item via
        ' ToLayoutItem, and a Nothing result is dropped by BuildSectionTemplatePage.
        Return BuildSectionTemplatePage(
            sections,
            Function(sectionItem) sectionItem.ToLayoutItem(),
            title,
            description,
            actions,
            spacing,
            padding,
            titleHeight,
            descriptionHeight,
            actionsWidth,
            actionsHeight,
            maxContentWidth,
            scrollEnabled,
            scrollKey,
            useDefaultVisualPolish,
            AddressOf ResolveSettingsPagePadding)

    End Function

    ''' <summary>
    ''' Forwards to the DRAVOLIOSettingsSection constructor. The default spacing of 12 is tighter
    ''' than the page gap of 18.
    ''' </summary>
    Public Shared Function SettingsSection(
        title As Controls.DRAVOLIOControlBase,
        rows As IEnumerable(Of DRAVOLIOSettingsRow),
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = 12,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsSection

        Return New DRAVOLIOSettingsSection(
            title,
            rows,
            description,
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Both labels are optional. A blank titleText yields a section whose title is Nothing, so how
    ''' an untitled section looks depends on DRAVOLIOSettingsSection.
    ''' </summary>
    Public Shared Function SettingsSection(
        titleText As String,
        rows As IEnumerable(Of DRAVOLIOSettingsRow),
        Optional descriptionText As String = "",
        Optional spacing As Single = 12,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsSection

        Dim titleControl As Controls.DRAVOLIOLabel = Nothing
        Dim descriptionControl As Controls.DRAVOLIOLabel = Nothing

        If Not String.IsNullOrWhiteSpace(titleText) Then
            titleControl =
                DRAVOLIOPageLabelRecipeFactory.CreateSettingsTitle(titleText)
        End If

        If Not String.IsNullOrWhiteSpace(descriptionText) Then
            descriptionControl =
                DRAVOLIOPageLabelRecipeFactory.CreateSettingsDescription(descriptionText)
        End If

        Return SettingsSection(
            CType(titleControl, Controls.DRAVOLIOControlBase),
            rows,
            CType(descriptionControl, Controls.DRAVOLIOControlBase),
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Forwards every argument to the DRAVOLIOSettingsRow constructor. Column and editor sizes left
    ''' as Nothing are resolved by that type.
    ''' </summary>
    Public Shared Function SettingRow(
        label As Controls.DRAVOLIOControlBase,
        editor As Controls.DRAVOLIOControlBase,
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
        Optional editorWidth As DRAVOLIOSizePolicy = Nothing,
        Optional editorHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = 18,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsRow

        Return New DRAVOLIOSettingsRow(
            label,
            editor,
            description,
            labelColumnWidth,
            editorWidth,
            editorHeight,
            rowHeight,
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' The row label is always created, even for blank text. The description label exists only for
    ''' non-blank descriptionText.
    ''' </summary>
    Public Shared Function SettingRow(
        labelText As String,
        editor As Controls.DRAVOLIOControlBase,
        Optional descriptionText As String = "",
        Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
        Optional editorWidth As DRAVOLIOSizePolicy = Nothing,
        Optional editorHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = 18,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsRow

        Dim labelControl As Controls.DRAVOLIOLabel =
            DRAVOLIOPageLabelRecipeFactory.CreateSettingsRowLabel(labelText)
        Dim descriptionControl As Controls.DRAVOLIOLabel = Nothing

        If Not String.IsNullOrWhiteSpace(descriptionText) Then
            descriptionControl =
                DRAVOLIOPageLabelRecipeFactory.CreateSettingsRowDescription(descriptionText)
        End If

        Return SettingRow(
            CType(labelControl, Controls.DRAVOLIOControlBase),
            editor,
            CType(descriptionControl, Controls.DRAVOLIOControlBase),
            labelColumnWidth,
            editorWidth,
            editorHeight,
            rowHeight,
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Details pages mirror SettingsPage, with spacing 18, a 760 cap and scrolling on by default,
    ''' but use the DetailsPagePadding token.
    ''' </summary>
    Public Shared Function DetailsPage(
        sections As IEnumerable(Of DRAVOLIODetailsSection),
        Optional title As Controls.DRAVOLIOControlBase = Nothing,
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional actions As IMASLayoutNode = Nothing,
        Optional spacing As Single = 18,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 760,
        Optional scrollEnabled As Boolean = True,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        Return BuildSectionTemplatePage(
            sections,
            Function(sectionItem) sectionItem.ToLayoutItem(),
            title,
            description,
            actions,
            spacing,
            padding,
            titleHeight,
            descriptionHeight,
            actionsWidth,
            actionsHeight,
            maxContentWidth,
            scrollEnabled,
            scrollKey,
            useDefaultVisualPolish,
            AddressOf ResolveDetailsPagePadding)

    End Function

    ''' <summary>
    ''' Forwards to the DRAVOLIODetailsSection constructor with row spacing 12 by default.
    ''' </summary>
    Public Shared Function DetailsSection(
        title As Controls.DRAVOLIOControlBase,
        rows As IEnumerable(Of DRAVOLIODetailsRow),
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = 12,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsSection

        Return New DRAVOLIODetailsSection(
            title,
            rows,
            description,
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' As with SettingsSection, a blank title or description leaves that control Nothing, not an
    ''' empty label.
    ''' </summary>
    Public Shared Function DetailsSection(
        titleText As String,
        rows As IEnumerable(Of DRAVOLIODetailsRow),
        Optional descriptionText As String = "",
        Optional spacing As Single = 12,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsSection

        Dim titleControl As Controls.DRAVOLIOLabel = Nothing
        Dim descriptionControl As Controls.DRAVOLIOLabel = Nothing

        If Not String.IsNullOrWhiteSpace(titleText) Then
            titleControl =
                DRAVOLIOPageLabelRecipeFactory.CreateDetailsTitle(titleText)
        End If

        If Not String.IsNullOrWhiteSpace(descriptionText) Then
            descriptionControl =
                DRAVOLIOPageLabelRecipeFactory.CreateDetailsDescription(descriptionText)
        End If

        Return DetailsSection(
            CType(titleControl, Controls.DRAVOLIOControlBase),
            rows,
            CType(descriptionControl, Controls.DRAVOLIOControlBase),
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Forwards to the DRAVOLIODetailsRow constructor. The value side is any control, unlike the
    ''' text overload, which builds a label.
    ''' </summary>
    Public Shared Function DetailsRow(
        label As Controls.DRAVOLIOControlBase,
        valueControl As Controls.DRAVOLIOControlBase,
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
        Optional valueWidth As DRAVOLIOSizePolicy = Nothing,
        Optional valueHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = 18,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsRow

        Return New DRAVOLIODetailsRow(
            label,
            valueControl,
            description,
            labelColumnWidth,
            valueWidth,
            valueHeight,
            rowHeight,
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Both the label and the value are always built as labels, including for empty strings, so the
    ''' row is display text. Only the description is skipped when blank.
    ''' </summary>
    Public Shared Function DetailsRow(
        labelText As String,
        valueText As String,
        Optional descriptionText As String = "",
        Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
        Optional valueWidth As DRAVOLIOSizePolicy = Nothing,
        Optional valueHeight As DRAVOLIOSizePolicy = Nothing,
        Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
        Optional spacing As Single = 18,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional margin As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsRow

        Dim labelControl As Controls.DRAVOLIOLabel =
            DRAVOLIOPageLabelRecipeFactory.CreateDetailsRowLabel(labelText)
        Dim valueControl As Controls.DRAVOLIOLabel =
            DRAVOLIOPageLabelRecipeFactory.CreateDetailsValue(valueText)
        Dim descriptionControl As Controls.DRAVOLIOLabel = Nothing

        If Not String.IsNullOrWhiteSpace(descriptionText) Then
            descriptionControl =
                DRAVOLIOPageLabelRecipeFactory.CreateDetailsRowDescription(descriptionText)
        End If

        Return DetailsRow(
            CType(labelControl, Controls.DRAVOLIOControlBase),
            CType(valueControl, Controls.DRAVOLIOControlBase),
            CType(descriptionControl, Controls.DRAVOLIOControlBase),
            labelColumnWidth,
            valueWidth,
            valueHeight,
            rowHeight,
            spacing,
            padding,
            margin,
            key,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Stacks illustration, title, message and actions, all Center-aligned, in a padded column. By
    ''' default it caps the column at 560 and centres it vertically between two spacers.
    ''' </summary>
    Public Shared Function EmptyStatePage(
        title As Controls.DRAVOLIOControlBase,
        Optional message As Controls.DRAVOLIOControlBase = Nothing,
        Optional actions As IMASLayoutNode = Nothing,
        Optional illustration As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = 12,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional maxContentWidth As Single = 560,
        Optional centerVertically As Boolean = True,
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        Dim items As New List(Of DRAVOLIOLayoutItem)()

        ' The illustration keeps its natural size (Auto by Auto) and is centred, with a margin
        ' only when polish is on.
        If illustration IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    illustration,
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOLayoutAlignment.Center,
                    ResolveEmptyIllustrationMargin(useDefaultVisualPolish),
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed))
        End If

        ' Title and message get Fill(1) width with Center alignment, while the illustration and
        ' actions are Auto-sized and centred.
        If title IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    title,
                    DRAVOLIOSizePolicy.Fill(1),
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOLayoutAlignment.Center,
                    ResolveEmptyTitleMargin(useDefaultVisualPolish),
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed))
        End If

        If message IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    message,
                    DRAVOLIOSizePolicy.Fill(1),
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOLayoutAlignment.Center,
                    ResolveEmptyMessageMargin(useDefaultVisualPolish),
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed))
        End If

        ' Actions are already a layout node, so NodeItem is used. It takes no ownership argument,
        ' unlike the control items above.
        If actions IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.NodeItem(
                    actions,
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOLayoutAlignment.Center,
                    ResolveEmptyActionsMargin(useDefaultVisualPolish),
                    ""))
        End If

        ' The inner column is Center-aligned, unlike the Stretch alignment of form pages. Padding
        ' is the EmptyStatePadding token only when polish is on and no padding was given.
        Dim content As IMASLayoutNode =
            DRAVOLIOComposition.Vertical(
                items.ToArray(),
                SafeSpacing(spacing),
                ResolveEmptyStatePadding(padding, useDefaultVisualPolish),
                DRAVOLIOLayoutAlignment.Center)

        ' The width cap is applied before vertical centring, so the spacers below span the full
        ' height around an already width-capped block.
        Dim constrained As IMASLayoutNode =
            WrapMaxContentWidth(content, maxContentWidth)

        ' Without vertical centring, the capped block is returned directly and sits wherever the
        ' parent places it.
        If Not centerVertically Then
            Return constrained
        End If

        ' The block sits between two empty spacer nodes with equal Fill(1) heights, and the block
        ' itself is Auto height. Gap 0 and None padding keep the spacers from adding fixed space.
        Return DRAVOLIOComposition.Vertical(
            New DRAVOLIOLayoutItem() {
                DRAVOLIOComposition.NodeItem(
                    New DRAVOLIOSpacerLayoutNode(0, 0),
                    Nothing,
                    DRAVOLIOSizePolicy.Fill(1),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    ""),
                DRAVOLIOComposition.NodeItem(
                    constrained,
                    Nothing,
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    ""),
                DRAVOLIOComposition.NodeItem(
                    New DRAVOLIOSpacerLayoutNode(0, 0),
                    Nothing,
                    DRAVOLIOSizePolicy.Fill(1),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    "")
            },
            0,
            DRAVOLIOLayoutThickness.None(),
            DRAVOLIOLayoutAlignment.Stretch)

    End Function

    ''' <summary>
    ''' The title label is always created, even for blank text. The message label exists only for
    ''' non-blank messageText. Actions, illustration and layout options pass through unchanged.
    ''' </summary>
    Public Shared Function EmptyStatePage(
        titleText As String,
        Optional messageText As String = "",
        Optional actions As IMASLayoutNode = Nothing,
        Optional illustration As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = 12,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional maxContentWidth As Single = 560,
        Optional centerVertically As Boolean = True,
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        Dim titleControl As Controls.DRAVOLIOLabel =
            DRAVOLIOPageLabelRecipeFactory.CreateEmptyStateTitle(titleText)
        Dim messageControl As Controls.DRAVOLIOLabel = Nothing

        If Not String.IsNullOrWhiteSpace(messageText) Then
            messageControl =
                DRAVOLIOPageLabelRecipeFactory.CreateEmptyStateMessage(messageText)
        End If

        Return EmptyStatePage(
            CType(titleControl, Controls.DRAVOLIOControlBase),
            CType(messageControl, Controls.DRAVOLIOControlBase),
            actions,
            illustration,
            spacing,
            padding,
            maxContentWidth,
            centerVertically,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Rows stack as progress, step title, step description, content, actions, and each Nothing
    ''' argument drops its row. The stack gets the wizard padding token and, by default, scrolling
    ''' with a 760 cap.
    ''' </summary>
    Public Shared Function WizardPage(
        stepTitle As Controls.DRAVOLIOControlBase,
        Optional stepDescription As Controls.DRAVOLIOControlBase = Nothing,
        Optional content As IMASLayoutNode = Nothing,
        Optional actions As IMASLayoutNode = Nothing,
        Optional progress As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 760,
        Optional scrollEnabled As Boolean = True,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        Dim items As New List(Of DRAVOLIOLayoutItem)()

        ' The progress control spans the width at Auto height, with its own margin token, above
        ' the step title.
        If progress IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    progress,
                    DRAVOLIOSizePolicy.Fill(1),
                    DRAVOLIOSizePolicy.Auto(),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveWizardProgressMargin(useDefaultVisualPolish),
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed))
        End If

        ' Step title and description reuse the form title and description margins, so they match
        ' Form headers when polish is on.
        If stepTitle IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    stepTitle,
                    DRAVOLIOSizePolicy.Fill(1),
                    If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveFormTitleMargin(useDefaultVisualPolish),
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed))
        End If

        If stepDescription IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    stepDescription,
                    DRAVOLIOSizePolicy.Fill(1),
                    If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveFormDescriptionMargin(useDefaultVisualPolish),
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed))
        End If

        ' Content defaults to Fill(1) height, so it takes the remaining height, with no margin.
        ' Passing contentHeight replaces that.
        If content IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.NodeItem(
                    content,
                    DRAVOLIOSizePolicy.Fill(1),
                    If(contentHeight, DRAVOLIOSizePolicy.Fill(1)),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    ""))
        End If

        ' Same trailing actions item as the section pages: Auto size unless given, End alignment,
        ' form actions margin.
        If actions IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.NodeItem(
                    actions,
                    If(actionsWidth, DRAVOLIOSizePolicy.Auto()),
                    If(actionsHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.[End],
                    ResolveFormActionsMargin(useDefaultVisualPolish),
                    ""))
        End If

        ' The scroll and width choice happens after stacking. With the defaults, the whole wizard,
        ' actions included, sits inside a scroll node with maxContentWidth 760.
        Return WrapScrollableOrMaxContentWidth(
            DRAVOLIOComposition.Vertical(
                items.ToArray(),
                SafeSpacing(spacing),
                ResolveWizardPagePadding(padding, useDefaultVisualPolish),
                DRAVOLIOLayoutAlignment.Stretch),
            maxContentWidth,
            scrollEnabled,
            scrollKey)

    End Function

    ''' <summary>
    ''' Control-based wizard step. It wraps the content control in a one-item node and then
    ''' delegates to the node overload.
    ''' </summary>
    Public Shared Function WizardPage(
        stepTitle As Controls.DRAVOLIOControlBase,
        stepDescription As Controls.DRAVOLIOControlBase,
        content As Controls.DRAVOLIOControlBase,
        Optional actions As IMASLayoutNode = Nothing,
        Optional progress As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 760,
        Optional scrollEnabled As Boolean = True,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        Dim contentNode As IMASLayoutNode = Nothing

        If content IsNot Nothing Then
            ' The wrapper is a one-item vertical stack with zero spacing and no padding, so it
            ' only turns the control into a node. contentHeight applies to the control inside the
            ' wrapper here and again to the wrapper row in the node overload.
            contentNode =
                DRAVOLIOComposition.Vertical(
                    New DRAVOLIOLayoutItem() {
                        DRAVOLIOComposition.Item(
                            content,
                            DRAVOLIOSizePolicy.Fill(1),
                            If(contentHeight, DRAVOLIOSizePolicy.Fill(1)),
                            DRAVOLIOLayoutAlignment.Stretch,
                            Nothing,
                            "",
                            DRAVOLIOLayoutControlOwnership.Borrowed)
                    },
                    0,
                    DRAVOLIOLayoutThickness.None(),
                    DRAVOLIOLayoutAlignment.Stretch)
        End If

        ' contentNode is typed IMASLayoutNode, so this binds to the node overload. If content was
        ' Nothing, contentNode stays Nothing and no content row is added.
        Return WizardPage(
            stepTitle,
            stepDescription,
            contentNode,
            actions,
            progress,
            spacing,
            padding,
            titleHeight,
            descriptionHeight,
            contentHeight,
            actionsWidth,
            actionsHeight,
            maxContentWidth,
            scrollEnabled,
            scrollKey,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Buttons go in the order cancel, back, next, so next ends the row. With key "wiz" and all
    ''' three present, the keys are "wiz.0", "wiz.1" and "wiz.2". Without back, next becomes
    ''' "wiz.1".
    ''' </summary>
    Public Shared Function WizardActionsRow(
        nextButton As Controls.DRAVOLIOControlBase,
        Optional backButton As Controls.DRAVOLIOControlBase = Nothing,
        Optional cancelButton As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = DEFAULT_FORM_ACTIONS_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional key As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        Dim controlList As New List(Of Controls.DRAVOLIOControlBase)()

        If cancelButton IsNot Nothing Then
            controlList.Add(cancelButton)
        End If

        If backButton IsNot Nothing Then
            controlList.Add(backButton)
        End If

        If nextButton IsNot Nothing Then
            controlList.Add(nextButton)
        End If

        ' Passing an array selects the sequence overload of ActionsRow, which applies SafeSpacing
        ' and the actions padding token.
        Return ActionsRow(
            controlList.ToArray(),
            spacing,
            padding,
            key,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Everything is passed to DRAVOLIOSelectionDialogPage.Create. The defaults here are no width cap,
    ''' no scrolling and a spacing of 12.
    ''' </summary>
    Public Shared Function SelectionDialogPage(
        Optional title As Controls.DRAVOLIOControlBase = Nothing,
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional toolbar As IMASLayoutNode = Nothing,
        Optional content As IMASLayoutNode = Nothing,
        Optional actions As IMASLayoutNode = Nothing,
        Optional spacing As Single = 12,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional toolbarHeight As DRAVOLIOSizePolicy = Nothing,
        Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 0,
        Optional scrollEnabled As Boolean = False,
        Optional scrollKey As String = "",
        Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

        Return DRAVOLIOSelectionDialogPage.Create(
            title,
            description,
            toolbar,
            content,
            actions,
            spacing,
            padding,
            titleHeight,
            descriptionHeight,
            toolbarHeight,
            contentHeight,
            actionsWidth,
            actionsHeight,
            maxContentWidth,
            scrollEnabled,
            scrollKey,
            useDefaultVisualPolish)

    End Function

    ''' <summary>
    ''' Shared body of the section-based Form, SettingsPage and DetailsPage. The Class constraint
    ''' allows the Nothing checks on entries. The delegate arguments are checked first and throw
    ''' ArgumentNullException before any item is built.
    ''' </summary>
    Private Shared Function BuildSectionTemplatePage(Of TSection As Class)(
        sections As IEnumerable(Of TSection),
        sectionToItem As Func(Of TSection, DRAVOLIOLayoutItem),
        title As Controls.DRAVOLIOControlBase,
        description As Controls.DRAVOLIOControlBase,
        actions As IMASLayoutNode,
        spacing As Single,
        padding As DRAVOLIOLayoutThickness,
        titleHeight As DRAVOLIOSizePolicy,
        descriptionHeight As DRAVOLIOSizePolicy,
        actionsWidth As DRAVOLIOSizePolicy,
        actionsHeight As DRAVOLIOSizePolicy,
        maxContentWidth As Single,
        scrollEnabled As Boolean,
        scrollKey As String,
        useDefaultVisualPolish As Boolean,
        paddingResolver As Func(Of DRAVOLIOLayoutThickness, Boolean, DRAVOLIOLayoutThickness)) As IMASLayoutNode

        If sectionToItem Is Nothing Then
            Throw New ArgumentNullException(NameOf(sectionToItem))
        End If

        If paddingResolver Is Nothing Then
            Throw New ArgumentNullException(NameOf(paddingResolver))
        End If

        ' The order is header, then sections, then actions, so AddTemplateHeaderItems must run
        ' before the loop and AddTemplateActionsItem after it.
        Dim items As New List(Of DRAVOLIOLayoutItem)()

        AddTemplateHeaderItems(
            items,
            title,
            description,
            titleHeight,
            descriptionHeight,
            useDefaultVisualPolish)

        If sections IsNot Nothing Then

            ' A Nothing section is skipped before conversion, and a Nothing layout item after it.
            ' For example, three sections with the middle one Nothing give title, description,
            ' first section, third section, actions.
            For Each sectionEntry In sections
                If sectionEntry IsNot Nothing Then
                    Dim layoutItem = sectionToItem(sectionEntry)

                    If layoutItem IsNot Nothing Then
                        items.Add(layoutItem)
                    End If
                End If
            Next

        End If

        AddTemplateActionsItem(
            items,
            actions,
            actionsWidth,
            actionsHeight,
            useDefaultVisualPolish)

        ' The resolver chosen by the caller decides which padding token applies. Spacing always
        ' goes through SafeSpacing before DRAVOLIOComposition.Vertical.
        Return WrapScrollableOrMaxContentWidth(
            DRAVOLIOComposition.Vertical(
                items.ToArray(),
                SafeSpacing(spacing),
                paddingResolver(padding, useDefaultVisualPolish),
                DRAVOLIOLayoutAlignment.Stretch),
            maxContentWidth,
            scrollEnabled,
            scrollKey)

    End Function

    ''' <summary>
    ''' Appends the title and description rows to the caller's list, with the same sizing and
    ''' margins as Form. The list must not be Nothing.
    ''' </summary>
    Private Shared Sub AddTemplateHeaderItems(
        items As IList(Of DRAVOLIOLayoutItem),
        title As Controls.DRAVOLIOControlBase,
        description As Controls.DRAVOLIOControlBase,
        titleHeight As DRAVOLIOSizePolicy,
        descriptionHeight As DRAVOLIOSizePolicy,
        useDefaultVisualPolish As Boolean)

        If items Is Nothing Then
            Throw New ArgumentNullException(NameOf(items))
        End If

        If title IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    title,
                    DRAVOLIOSizePolicy.Fill(1),
                    If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveFormTitleMargin(useDefaultVisualPolish),
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed))
        End If

        If description IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    description,
                    DRAVOLIOSizePolicy.Fill(1),
                    If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    ResolveFormDescriptionMargin(useDefaultVisualPolish),
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed))
        End If

    End Sub

    ''' <summary>
    ''' Appends the actions node as the last row when present, Auto-sized by default and
    ''' End-aligned, with the form actions margin.
    ''' </summary>
    Private Shared Sub AddTemplateActionsItem(
        items As IList(Of DRAVOLIOLayoutItem),
        actions As IMASLayoutNode,
        actionsWidth As DRAVOLIOSizePolicy,
        actionsHeight As DRAVOLIOSizePolicy,
        useDefaultVisualPolish As Boolean)

        If items Is Nothing Then
            Throw New ArgumentNullException(NameOf(items))
        End If

        If actions IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.NodeItem(
                    actions,
                    If(actionsWidth, DRAVOLIOSizePolicy.Auto()),
                    If(actionsHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.[End],
                    ResolveFormActionsMargin(useDefaultVisualPolish),
                    ""))
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing for a Nothing node. Scrolling takes precedence, and the scroll node then
    ''' receives maxContentWidth. Otherwise the width cap, if any, is applied by
    ''' WrapMaxContentWidth.
    ''' </summary>
    Private Shared Function WrapScrollableOrMaxContentWidth(
        node As IMASLayoutNode,
        maxContentWidth As Single,
        scrollEnabled As Boolean,
        scrollKey As String) As IMASLayoutNode

        If node Is Nothing Then
            Return Nothing
        End If

        If scrollEnabled Then
            Return New DRAVOLIOVerticalScrollLayoutNode(node, If(scrollKey, String.Empty), maxContentWidth, Nothing)
        End If

        Return WrapMaxContentWidth(node, maxContentWidth)

    End Function
    ''' <summary>
    ''' Padding resolvers use the same rule: a token replaces the caller's padding only when polish
    ''' is on and IsEmptyThickness reports it empty. Any non-empty padding always wins, and with
    ''' polish off the value passes through even if empty.
    ''' </summary>
    Private Shared Function ResolveWizardPagePadding(
        value As DRAVOLIOLayoutThickness,
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
            Return DRAVOLIOCompositionPageSizeTokens.WizardPagePadding()
        End If

        Return value

    End Function

    ''' <summary>
    ''' Margin resolvers take no caller value: polish on gives the token and polish off gives None.
    ''' Callers cannot change these margins except by turning polish off.
    ''' </summary>
    Private Shared Function ResolveWizardProgressMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return DRAVOLIOCompositionPageSizeTokens.WizardProgressMargin()

    End Function

    ''' <summary>
    ''' Detail pages get their own padding token under the shared empty-and-polish rule.
    ''' </summary>
    Private Shared Function ResolveDetailsPagePadding(
        value As DRAVOLIOLayoutThickness,
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
            Return DRAVOLIOCompositionPageSizeTokens.DetailsPagePadding()
        End If

        Return value

    End Function

    ''' <summary>
    ''' Empty-state padding token, applied to the inner centred column before the width cap and
    ''' vertical centring.
    ''' </summary>
    Private Shared Function ResolveEmptyStatePadding(
        value As DRAVOLIOLayoutThickness,
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
            Return DRAVOLIOCompositionPageSizeTokens.EmptyStatePadding()
        End If

        Return value

    End Function

    ''' <summary>
    ''' Illustration margin: token with polish, otherwise None.
    ''' </summary>
    Private Shared Function ResolveEmptyIllustrationMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return DRAVOLIOCompositionPageSizeTokens.EmptyIllustrationMargin()

    End Function

    ''' <summary>
    ''' Empty-state title margin: token with polish, otherwise None.
    ''' </summary>
    Private Shared Function ResolveEmptyTitleMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return DRAVOLIOCompositionPageSizeTokens.EmptyTitleMargin()

    End Function

    ''' <summary>
    ''' Empty-state message margin: token with polish, otherwise None.
    ''' </summary>
    Private Shared Function ResolveEmptyMessageMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return DRAVOLIOCompositionPageSizeTokens.EmptyMessageMargin()

    End Function

    ''' <summary>
    ''' Empty-state actions margin: token with polish, otherwise None.
    ''' </summary>
    Private Shared Function ResolveEmptyActionsMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return DRAVOLIOCompositionPageSizeTokens.EmptyActionsMargin()

    End Function

    ''' <summary>
    ''' Settings pages get their own padding token under the shared empty-and-polish rule.
    ''' </summary>
    Private Shared Function ResolveSettingsPagePadding(
        value As DRAVOLIOLayoutThickness,
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
            Return DRAVOLIOCompositionPageSizeTokens.SettingsPagePadding()
        End If

        Return value

    End Function

    ''' <summary>
    ''' Used by the item-based Form directly and by the section-based Form through
    ''' BuildSectionTemplatePage, so both form shapes share one padding token.
    ''' </summary>
    Private Shared Function ResolveFormPadding(
        value As DRAVOLIOLayoutThickness,
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
            Return DRAVOLIOCompositionPageSizeTokens.FormPagePadding()
        End If

        Return value

    End Function

    ''' <summary>
    ''' Padding for the horizontal actions row built by ActionsRow, under the same empty-and-polish
    ''' rule.
    ''' </summary>
    Private Shared Function ResolveActionsPadding(
        value As DRAVOLIOLayoutThickness,
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
            Return DRAVOLIOCompositionPageSizeTokens.ActionsPadding()
        End If

        Return value

    End Function

    ''' <summary>
    ''' Title margin shared by Form headers, section page headers and wizard step titles.
    ''' </summary>
    Private Shared Function ResolveFormTitleMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return DRAVOLIOCompositionPageSizeTokens.FormTitleMargin()

    End Function

    ''' <summary>
    ''' Description margin shared by Form headers, section page headers and wizard step
    ''' descriptions.
    ''' </summary>
    Private Shared Function ResolveFormDescriptionMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return DRAVOLIOCompositionPageSizeTokens.FormDescriptionMargin()

    End Function

    ''' <summary>
    ''' Margin of the trailing actions row in Form, the section pages and WizardPage.
    ''' </summary>
    Private Shared Function ResolveFormActionsMargin(
        useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness

        If Not useDefaultVisualPolish Then
            Return DRAVOLIOLayoutThickness.None()
        End If

        Return DRAVOLIOCompositionPageSizeTokens.FormActionsMargin()

    End Function

    ''' <summary>
    ''' What counts as padding not given is decided entirely by DRAVOLIOCompositionPageSizeTokens.
    ''' All padding resolvers depend on this one check.
    ''' </summary>
    Private Shared Function IsEmptyThickness(
        value As DRAVOLIOLayoutThickness) As Boolean

        Return DRAVOLIOCompositionPageSizeTokens.IsEmptyThickness(value)

    End Function

    ''' <summary>
    ''' Every page builder and ActionsRow filter spacing through this. The Vertical overloads and
    ''' VerticalNodes do not.
    ''' </summary>
    Private Shared Function SafeSpacing(
        value As Single) As Single

        Return DRAVOLIOCompositionPageSizeTokens.SafeSpacing(value)

    End Function

    ''' <summary>
    ''' Puts the node in a one-item vertical column: the child gets a fixed width equal to the cap,
    ''' Fill(1) height, and Center alignment. For example, 760 gives a 760-wide centred child that
    ''' still fills the column height.
    ''' </summary>
    Private Shared Function WrapMaxContentWidth(
        node As IMASLayoutNode,
        maxContentWidth As Single) As IMASLayoutNode

        If node Is Nothing Then
            Return Nothing
        End If

        ' When the tokens' finite-positive check rejects the cap, the node is returned unwrapped
        ' and no extra layout level is added.
        If Not IsFinitePositive(maxContentWidth) Then
            Return node
        End If

        Return DRAVOLIOComposition.Vertical(
            New DRAVOLIOLayoutItem() {
                DRAVOLIOComposition.NodeItem(
                    node,
                    DRAVOLIOSizePolicy.Fixed(maxContentWidth),
                    DRAVOLIOSizePolicy.Fill(1),
                    DRAVOLIOLayoutAlignment.Center,
                    Nothing,
                    "")
            },
            0,
            DRAVOLIOLayoutThickness.None(),
            DRAVOLIOLayoutAlignment.Center)

    End Function

    ''' <summary>
    ''' The accepted values are decided by DRAVOLIOCompositionPageSizeTokens.IsFinitePositive, which
    ''' alone decides whether a width cap applies.
    ''' </summary>
    Private Shared Function IsFinitePositive(
        value As Single) As Boolean

        Return DRAVOLIOCompositionPageSizeTokens.IsFinitePositive(value)

    End Function

    ''' <summary>
    ''' Private so the class cannot be instantiated; all members are reached through the type name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Spacing and padding reach DRAVOLIOComposition.Vertical as given. This overload applies no
    ''' SafeSpacing, no padding token and no polish, and only the max-width wrap is added.
    ''' </summary>
    Public Shared Function Vertical(
        children As IEnumerable(Of DRAVOLIOLayoutItem),
        Optional spacing As Single = DEFAULT_PAGE_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
        Optional maxContentWidth As Single = 0) As IMASLayoutNode

        ' Children are passed through in their given order. Only the width cap decides whether an
        ' extra centred column is added around the stack.
        Return WrapMaxContentWidth(
            DRAVOLIOComposition.Vertical(
                children,
                spacing,
                padding,
                alignment),
            maxContentWidth)

    End Function

    'Height token wrapper.
    Public Shared Function Vertical(
        Optional title As Controls.DRAVOLIOControlBase = Nothing,
        Optional description As Controls.DRAVOLIOControlBase = Nothing,
        Optional content As Controls.DRAVOLIOControlBase = Nothing,
        Optional actions As Controls.DRAVOLIOControlBase = Nothing,
        Optional spacing As Single = DEFAULT_PAGE_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 0) As IMASLayoutNode

        ' The rows pass Nothing as their width and use no margins. Whatever DRAVOLIOComposition.Item
        ' does with a Nothing width decides how wide they are.
        Dim items As New List(Of DRAVOLIOLayoutItem)()

        ' The title row's height defaults to Auto, so it takes the label's natural height.
        If title IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    title,
                    Nothing,
                    If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed
                )
            )
        End If

        ' The description row follows the title and also defaults to Auto height.
        If description IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    description,
                    Nothing,
                    If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed
                )
            )
        End If

        ' Content defaults to Fill(1) height, so it takes the space left after title, description
        ' and actions.
        If content IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    content,
                    Nothing,
                    If(contentHeight, DRAVOLIOSizePolicy.Fill(1)),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed
                )
            )
        End If

        ' Actions are the only row here with an explicit width, Auto by default, and End
        ' alignment.
        If actions IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.Item(
                    actions,
                    If(actionsWidth, DRAVOLIOSizePolicy.Auto()),
                    If(actionsHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.[End],
                    Nothing,
                    "",
                    DRAVOLIOLayoutControlOwnership.Borrowed
                )
            )
        End If

        ' items.ToArray() is a DRAVOLIOLayoutItem array, so this binds to the item overload above.
        ' Spacing and padding therefore reach DRAVOLIOComposition.Vertical unchanged.
        Return DRAVOLIOPage.Vertical(
            items.ToArray(),
            spacing,
            padding,
            alignment,
            maxContentWidth)

    End Function

    ''' <summary>
    ''' Node counterpart of the control-based Vertical. It uses the same row order, the same size
    ''' defaults (Auto for header rows, Fill(1) for content, Auto and End for actions) and the same
    ''' Nothing widths, but builds NodeItem entries without an ownership argument.
    ''' </summary>
    Public Shared Function VerticalNodes(
        Optional title As IMASLayoutNode = Nothing,
        Optional description As IMASLayoutNode = Nothing,
        Optional content As IMASLayoutNode = Nothing,
        Optional actions As IMASLayoutNode = Nothing,
        Optional spacing As Single = DEFAULT_PAGE_SPACING,
        Optional padding As DRAVOLIOLayoutThickness = Nothing,
        Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
        Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
        Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
        Optional contentHeight As DRAVOLIOSizePolicy = Nothing,
        Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
        Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
        Optional maxContentWidth As Single = 0) As IMASLayoutNode

        Dim items As New List(Of DRAVOLIOLayoutItem)()

        If title IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.NodeItem(
                    title,
                    Nothing,
                    If(titleHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    ""))
        End If

        If description IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.NodeItem(
                    description,
                    Nothing,
                    If(descriptionHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    ""))
        End If

        If content IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.NodeItem(
                    content,
                    Nothing,
                    If(contentHeight, DRAVOLIOSizePolicy.Fill(1)),
                    DRAVOLIOLayoutAlignment.Stretch,
                    Nothing,
                    ""))
        End If

        If actions IsNot Nothing Then
            items.Add(
                DRAVOLIOComposition.NodeItem(
                    actions,
                    If(actionsWidth, DRAVOLIOSizePolicy.Auto()),
                    If(actionsHeight, DRAVOLIOSizePolicy.Auto()),
                    DRAVOLIOLayoutAlignment.[End],
                    Nothing,
                    ""))
        End If

        ' The named arguments, together with the item array, make this call resolve to the item
        ' overload of Vertical, which adds only the optional width cap.
        Return DRAVOLIOPage.Vertical(
            items.ToArray(),
            spacing:=spacing,
            padding:=padding,
            alignment:=alignment,
            maxContentWidth:=maxContentWidth)

    End Function

End Class

End Namespace
