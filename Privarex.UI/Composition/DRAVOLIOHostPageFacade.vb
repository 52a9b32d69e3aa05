' Wraps the static DRAVOLIOPage builders so that one host runtime can build and show page layouts.
' On top of them it does two things: scroll keys are passed through the runtime's BuildScrollKey,
' and the text overloads get their labels from a per-facade cache. A label is cached under its
' kind plus either the caller's key or a running ordinal, and when that key comes up again the
' same label is reused with fresh text. A rebuild that is bracketed by BeginLayoutFactoryBuild and
' EndLayoutFactoryBuild resets the ordinal and then prunes every cache entry not requested in
' between. Show and ShowFactory hand the finished node or factory to the runtime.
Imports System.ComponentModel
Imports Privarex.UI.Controls

Namespace Composition

    ''' <summary>
    ''' Builds page layouts through DRAVOLIOPage for one host runtime. Overloads that take plain strings
    ''' turn them into DRAVOLIOLabel controls through GetTextRecipeLabel, so the same label instances are
    ''' handed back on each rebuild. Overloads that take controls pass them through unchanged.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOHostPageFacade
        ''' <summary>
        ''' Set once by the constructor, which rejects Nothing, so every scroll key and Show call
        ''' can use it without a null check.
        ''' </summary>
        Private ReadOnly _runtime As DRAVOLIOCompositionHostRuntime
        ''' <summary>
        ''' Label cache keyed by the output of BuildTextRecipeCacheKey, for example
        ''' "Form.Field.Label|Key|email" or "Details.Row.Value|Ordinal|3". Ordinal comparison makes
        ''' keys case-sensitive, so "Email" and "email" get separate labels. Entries live until
        ''' EndLayoutFactoryBuild prunes them or ClearTextRecipeCache empties the dictionary.
        ''' </summary>
        Private ReadOnly _textRecipeControls As New Dictionary(Of String, DRAVOLIOLabel)(StringComparer.Ordinal)
        ''' <summary>
        ''' Cache keys requested since BeginLayoutFactoryBuild. It is only filled while a build is
        ''' open, and EndLayoutFactoryBuild reads it to decide which labels survive.
        ''' </summary>
        Private ReadOnly _textRecipeUsedKeys As New HashSet(Of String)(StringComparer.Ordinal)
        ''' <summary>
        ''' Next ordinal for keyless labels, shared by all kinds, so the fifth keyless label of any
        ''' kind in a build gets 4. It is reset to 0 only by BeginLayoutFactoryBuild and
        ''' ClearTextRecipeCache.
        ''' </summary>
        Private _textRecipeBuildOrdinal As Integer
        ''' <summary>
        ''' True between BeginLayoutFactoryBuild and EndLayoutFactoryBuild or ClearTextRecipeCache.
        ''' It gates both the recording of used keys and the pruning.
        ''' </summary>
        Private _isInsideLayoutFactoryBuild As Boolean

        ''' <summary>
        ''' The label cache starts empty and fills on the first text overload call; construction
        ''' creates no controls.
        ''' </summary>
        Friend Sub New(runtime As DRAVOLIOCompositionHostRuntime)
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            _runtime = runtime
        End Sub

        ''' <summary>
        ''' Control-based vertical page. Arguments go to DRAVOLIOPage.Vertical unchanged, with no
        ''' label caching and no scroll key handling.
        ''' </summary>
        Friend Function Vertical(Optional title As DRAVOLIOControlBase = Nothing, Optional description As DRAVOLIOControlBase = Nothing, Optional content As DRAVOLIOControlBase = Nothing, Optional actions As DRAVOLIOControlBase = Nothing, Optional spacing As Single = 12, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch, Optional titleHeight As DRAVOLIOSizePolicy = Nothing, Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing, Optional contentHeight As DRAVOLIOSizePolicy = Nothing, Optional actionsWidth As DRAVOLIOSizePolicy = Nothing, Optional actionsHeight As DRAVOLIOSizePolicy = Nothing, Optional maxContentWidth As Single = 0) As IMASLayoutNode
            Return DRAVOLIOPage.Vertical(title, description, content, actions, spacing, padding, alignment, titleHeight, descriptionHeight, contentHeight, actionsWidth, actionsHeight, maxContentWidth)
        End Function

        ''' <summary>
        ''' Same DRAVOLIOPage.Vertical builder, but for ready-made layout items. Only spacing,
        ''' padding, alignment and maxContentWidth apply, because this overload has no title,
        ''' description, content or actions slots.
        ''' </summary>
        Friend Function VerticalItems(children As IEnumerable(Of DRAVOLIOLayoutItem), Optional spacing As Single = 12, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch, Optional maxContentWidth As Single = 0) As IMASLayoutNode
            Return DRAVOLIOPage.Vertical(children, spacing, padding, alignment, maxContentWidth)
        End Function

        ''' <summary>
        ''' Node-based twin of Vertical: each slot takes an already built layout node, such as an
        ''' ActionsRow result, rather than a single control.
        ''' </summary>
        Friend Function VerticalNodes(Optional title As IMASLayoutNode = Nothing, Optional description As IMASLayoutNode = Nothing, Optional content As IMASLayoutNode = Nothing, Optional actions As IMASLayoutNode = Nothing, Optional spacing As Single = 12, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch, Optional titleHeight As DRAVOLIOSizePolicy = Nothing, Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing, Optional contentHeight As DRAVOLIOSizePolicy = Nothing, Optional actionsWidth As DRAVOLIOSizePolicy = Nothing, Optional actionsHeight As DRAVOLIOSizePolicy = Nothing, Optional maxContentWidth As Single = 0) As IMASLayoutNode
            Return DRAVOLIOPage.VerticalNodes(title, description, content, actions, spacing, padding, alignment, titleHeight, descriptionHeight, contentHeight, actionsWidth, actionsHeight, maxContentWidth)
        End Function

        ''' <summary>
        ''' The Form overloads default to maxContentWidth 0 with scrolling off. Settings, editor,
        ''' wizard and details pages default to 760 with scrolling on. Every scrollable page sends
        ''' its scrollKey through the runtime before DRAVOLIOPage sees it, including the empty default.
        ''' </summary>
        Friend Function Form(fields As IEnumerable(Of DRAVOLIOLayoutItem), Optional title As DRAVOLIOControlBase = Nothing, Optional description As DRAVOLIOControlBase = Nothing, Optional submitArea As DRAVOLIOControlBase = Nothing, Optional spacing As Single = 16, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional titleHeight As DRAVOLIOSizePolicy = Nothing, Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing, Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing, Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing, Optional maxContentWidth As Single = 0, Optional scrollEnabled As Boolean = False, Optional scrollKey As String = "", Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' The raw scrollKey never reaches DRAVOLIOPage. BuildHostScrollKey replaces it with
            ' whatever the runtime returns for it.
            Return DRAVOLIOPage.Form(fields, title, description, submitArea, spacing, padding, titleHeight, descriptionHeight, submitAreaWidth, submitAreaHeight, maxContentWidth, scrollEnabled, BuildHostScrollKey(scrollKey), useDefaultVisualPolish)
        End Function

        Friend Function Form(fields As IEnumerable(Of DRAVOLIOFormField), Optional title As DRAVOLIOControlBase = Nothing, Optional description As DRAVOLIOControlBase = Nothing, Optional submitArea As DRAVOLIOControlBase = Nothing, Optional spacing As Single = 16, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional titleHeight As DRAVOLIOSizePolicy = Nothing, Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing, Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing, Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing, Optional maxContentWidth As Single = 0, Optional scrollEnabled As Boolean = False, Optional scrollKey As String = "", Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' Same as the layout item overload, but for DRAVOLIOFormField rows such as those made
            ' by Field.
            Return DRAVOLIOPage.Form(fields, title, description, submitArea, spacing, padding, titleHeight, descriptionHeight, submitAreaWidth, submitAreaHeight, maxContentWidth, scrollEnabled, BuildHostScrollKey(scrollKey), useDefaultVisualPolish)
        End Function

        Friend Function Form(sections As IEnumerable(Of DRAVOLIOFormSection), Optional title As DRAVOLIOControlBase = Nothing, Optional description As DRAVOLIOControlBase = Nothing, Optional actions As IMASLayoutNode = Nothing, Optional spacing As Single = 16, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional titleHeight As DRAVOLIOSizePolicy = Nothing, Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing, Optional actionsWidth As DRAVOLIOSizePolicy = Nothing, Optional actionsHeight As DRAVOLIOSizePolicy = Nothing, Optional maxContentWidth As Single = 0, Optional scrollEnabled As Boolean = False, Optional scrollKey As String = "", Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            ' Section-based form, where the bottom slot is an actions node sized by actionsWidth
            ' and actionsHeight rather than a single submitArea control.
            Return DRAVOLIOPage.Form(sections, title, description, actions, spacing, padding, titleHeight, descriptionHeight, actionsWidth, actionsHeight, maxContentWidth, scrollEnabled, BuildHostScrollKey(scrollKey), useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Control overload. Title and description pass through as given, so no cache entry is made
        ''' or used.
        ''' </summary>
        Friend Function Section(title As DRAVOLIOControlBase, fields As IEnumerable(Of DRAVOLIOFormField), Optional description As DRAVOLIOControlBase = Nothing, Optional spacing As Single = 14, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional margin As DRAVOLIOLayoutThickness = Nothing, Optional key As String = "", Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOFormSection
            Return DRAVOLIOPage.Section(title, fields, description, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Text overload. The title label is always fetched from the cache, even for a blank title,
        ''' while the description label is only fetched when descriptionText has visible characters.
        ''' Both labels share the caller's key but differ in kind, so "Form.Section.Title|Key|k" and
        ''' "Form.Section.Description|Key|k" never collide.
        ''' </summary>
        Friend Function Section(titleText As String, fields As IEnumerable(Of DRAVOLIOFormField), Optional descriptionText As String = "", Optional spacing As Single = 14, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional margin As DRAVOLIOLayoutThickness = Nothing, Optional key As String = "", Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOFormSection
            ' With key "" the title takes the next ordinal. With key "general" it is cached under
            ' "Form.Section.Title|Key|general" and is the same instance on the next rebuild.
            Dim titleControl = GetTextRecipeLabel("Form.Section.Title", titleText, key, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateSectionTitle)
            Dim descriptionControl As DRAVOLIOLabel = Nothing
            ' A blank description consumes no ordinal. If a description appears in one rebuild and
            ' not the next, every later keyless label in that build moves by one ordinal and picks
            ' up a different cached instance, though its text is still rewritten.
            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                descriptionControl = GetTextRecipeLabel("Form.Section.Description", descriptionText, key, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateSectionDescription)
            End If

            ' key is also passed on to DRAVOLIOPage.Section, separately from its use in the label
            ' cache key.
            Return DRAVOLIOPage.Section(titleControl, fields, descriptionControl, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        Friend Function Field(label As DRAVOLIOControlBase, fieldControl As DRAVOLIOControlBase, Optional labelWidth As DRAVOLIOSizePolicy = Nothing, Optional fieldWidth As DRAVOLIOSizePolicy = Nothing, Optional fieldHeight As DRAVOLIOSizePolicy = Nothing, Optional rowHeight As DRAVOLIOSizePolicy = Nothing, Optional spacing As Single = 12, Optional margin As DRAVOLIOLayoutThickness = Nothing, Optional key As String = "") As DRAVOLIOFormField
            Return DRAVOLIOPage.Field(label, fieldControl, labelWidth, fieldWidth, fieldHeight, rowHeight, spacing, margin, key)
        End Function

        ''' <summary>
        ''' The label text becomes a cached DRAVOLIOLabel built by CreateFormFieldLabel. The same
        ''' key string names both the label cache entry and the field passed to DRAVOLIOPage.Field.
        ''' </summary>
        Friend Function Field(labelText As String, fieldControl As DRAVOLIOControlBase, Optional labelWidth As DRAVOLIOSizePolicy = Nothing, Optional fieldWidth As DRAVOLIOSizePolicy = Nothing, Optional fieldHeight As DRAVOLIOSizePolicy = Nothing, Optional rowHeight As DRAVOLIOSizePolicy = Nothing, Optional spacing As Single = 12, Optional margin As DRAVOLIOLayoutThickness = Nothing, Optional key As String = "") As DRAVOLIOFormField
            Return DRAVOLIOPage.Field(GetTextRecipeLabel("Form.Field.Label", labelText, key, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateFormFieldLabel), fieldControl, labelWidth, fieldWidth, fieldHeight, rowHeight, spacing, margin, key)
        End Function

        ''' <summary>
        ''' Pass-through that wraps one control as a layout item, with height given before width.
        ''' </summary>
        Friend Function Item(control As DRAVOLIOControlBase, Optional height As DRAVOLIOSizePolicy = Nothing, Optional width As DRAVOLIOSizePolicy = Nothing, Optional margin As DRAVOLIOLayoutThickness = Nothing, Optional key As String = "") As DRAVOLIOLayoutItem
            Return DRAVOLIOPage.Item(control, height, width, margin, key)
        End Function

        ''' <summary>
        ''' Primary plus an optional secondary control. For more than two controls use the
        ''' IEnumerable overload below.
        ''' </summary>
        Friend Function ActionsRow(primary As DRAVOLIOControlBase, Optional secondary As DRAVOLIOControlBase = Nothing, Optional spacing As Single = 10, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional key As String = "", Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            Return DRAVOLIOPage.ActionsRow(primary, secondary, spacing, padding, key, useDefaultVisualPolish)
        End Function

        Friend Function ActionsRow(controls As IEnumerable(Of DRAVOLIOControlBase), Optional spacing As Single = 10, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional key As String = "", Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            Return DRAVOLIOPage.ActionsRow(controls, spacing, padding, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Wraps one control for an actions slot. Width comes before height here, the reverse of
        ''' the order in Item.
        ''' </summary>
        Friend Function Actions(control As DRAVOLIOControlBase, Optional width As DRAVOLIOSizePolicy = Nothing, Optional height As DRAVOLIOSizePolicy = Nothing, Optional margin As DRAVOLIOLayoutThickness = Nothing, Optional key As String = "") As DRAVOLIOLayoutItem
            Return DRAVOLIOPage.Actions(control, width, height, margin, key)
        End Function

        ''' <summary>
        ''' Takes sections built by either SettingsSection overload, plus an actions node such as
        ''' ActionsRow output.
        ''' </summary>
        Friend Function SettingsPage(
            sections As IEnumerable(Of DRAVOLIOSettingsSection),
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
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

            ' Arguments go across in declaration order; only scrollKey is changed, through
            ' BuildHostScrollKey.
            Return DRAVOLIOPage.SettingsPage(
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
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Control overload. The title may be Nothing, which is what the text overload passes for a
        ''' blank title.
        ''' </summary>
        Friend Function SettingsSection(title As DRAVOLIOControlBase, rows As IEnumerable(Of DRAVOLIOSettingsRow), Optional description As DRAVOLIOControlBase = Nothing, Optional spacing As Single = 12, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional margin As DRAVOLIOLayoutThickness = Nothing, Optional key As String = "", Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsSection
            Return DRAVOLIOPage.SettingsSection(title, rows, description, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Unlike the form Section, a blank titleText here yields no title label at all.
        ''' titleControl then reaches DRAVOLIOPage.SettingsSection as Nothing, and no ordinal is
        ''' consumed.
        ''' </summary>
        Friend Function SettingsSection(titleText As String, rows As IEnumerable(Of DRAVOLIOSettingsRow), Optional descriptionText As String = "", Optional spacing As Single = 12, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional margin As DRAVOLIOLayoutThickness = Nothing, Optional key As String = "", Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsSection
            Dim titleControl As DRAVOLIOLabel = Nothing
            If Not String.IsNullOrWhiteSpace(titleText) Then
                ' Cached under the kind "Settings.Section.Title", which differs from
                ' "Form.Section.Title". The same explicit key used for a form section and a
                ' settings section therefore maps to two labels.
                titleControl = GetTextRecipeLabel("Settings.Section.Title", titleText, key, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateSettingsTitle)
            End If

            Dim descriptionControl As DRAVOLIOLabel = Nothing
            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                descriptionControl = GetTextRecipeLabel("Settings.Section.Description", descriptionText, key, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateSettingsDescription)
            End If

            Return DRAVOLIOPage.SettingsSection(titleControl, rows, descriptionControl, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Control overload of a settings row. Label, editor and description are passed through as
        ''' supplied.
        ''' </summary>
        Friend Function SettingRow(
            label As DRAVOLIOControlBase,
            editor As DRAVOLIOControlBase,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
            Optional editorWidth As DRAVOLIOSizePolicy = Nothing,
            Optional editorHeight As DRAVOLIOSizePolicy = Nothing,
            Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
            Optional spacing As Single = 18,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIOSettingsRow

            Return DRAVOLIOPage.SettingRow(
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
        ''' Text overload for the label and description only. The editor has no text form and stays
        ''' a control.
        ''' </summary>
        Friend Function SettingRow(
            labelText As String,
            editor As DRAVOLIOControlBase,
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

            ' The row label is fetched even when labelText is blank, so without a key it always
            ' consumes an ordinal. Null text becomes an empty label text.
            Dim labelControl = GetTextRecipeLabel("Settings.Row.Label", labelText, key, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateSettingsRowLabel)

            Dim descriptionControl As DRAVOLIOLabel = Nothing
            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                ' Example: SettingRow("Theme", picker, "Light or dark") with no key, as the first
                ' call in a build, uses "Settings.Row.Label|Ordinal|0" and
                ' "Settings.Row.Description|Ordinal|1". Without the description, the next keyless
                ' label would take 1 instead.
                descriptionControl = GetTextRecipeLabel("Settings.Row.Description", descriptionText, key, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateSettingsRowDescription)
            End If

            ' labelControl always holds a label here, while descriptionControl is Nothing when the
            ' description text is blank.
            Return DRAVOLIOPage.SettingRow(
                labelControl,
                editor,
                descriptionControl,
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
        ''' Section-based editor page. Sections come from either Section overload, and actions come
        ''' as a node.
        ''' </summary>
        Friend Function EditorPage(
            sections As IEnumerable(Of DRAVOLIOFormSection),
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional actions As IMASLayoutNode = Nothing,
            Optional spacing As Single = 16,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
            Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
            Optional actionsWidth As DRAVOLIOSizePolicy = Nothing,
            Optional actionsHeight As DRAVOLIOSizePolicy = Nothing,
            Optional maxContentWidth As Single = 760,
            Optional scrollEnabled As Boolean = True,
            Optional scrollKey As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            ' Only scrollKey is rewritten before the call; everything else is passed unchanged.
            Return DRAVOLIOPage.EditorPage(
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
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Field-based editor page. submitArea is a single control sized by submitAreaWidth and
        ''' submitAreaHeight, where the section overload takes an actions node.
        ''' </summary>
        Friend Function EditorPage(
            fields As IEnumerable(Of DRAVOLIOFormField),
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional submitArea As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = 16,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional titleHeight As DRAVOLIOSizePolicy = Nothing,
            Optional descriptionHeight As DRAVOLIOSizePolicy = Nothing,
            Optional submitAreaWidth As DRAVOLIOSizePolicy = Nothing,
            Optional submitAreaHeight As DRAVOLIOSizePolicy = Nothing,
            Optional maxContentWidth As Single = 760,
            Optional scrollEnabled As Boolean = True,
            Optional scrollKey As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            Return DRAVOLIOPage.EditorPage(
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
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Content and actions are nodes here. progress is an optional control passed straight
        ''' through.
        ''' </summary>
        Friend Function WizardPage(
            stepTitle As DRAVOLIOControlBase,
            Optional stepDescription As DRAVOLIOControlBase = Nothing,
            Optional content As IMASLayoutNode = Nothing,
            Optional actions As IMASLayoutNode = Nothing,
            Optional progress As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = 16,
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

            Return DRAVOLIOPage.WizardPage(
                stepTitle,
                stepDescription,
                content,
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
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' stepDescription and content are required here, so a call that supplies only stepTitle
        ''' binds to the node overload above. content here is a single control instead of a node.
        ''' </summary>
        Friend Function WizardPage(
            stepTitle As DRAVOLIOControlBase,
            stepDescription As DRAVOLIOControlBase,
            content As DRAVOLIOControlBase,
            Optional actions As IMASLayoutNode = Nothing,
            Optional progress As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = 16,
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

            Return DRAVOLIOPage.WizardPage(
                stepTitle,
                stepDescription,
                content,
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
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Next is required; back and cancel are optional and passed through in the same order.
        ''' </summary>
        Friend Function WizardActionsRow(nextButton As DRAVOLIOControlBase, Optional backButton As DRAVOLIOControlBase = Nothing, Optional cancelButton As DRAVOLIOControlBase = Nothing, Optional spacing As Single = 10, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional key As String = "", Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode
            Return DRAVOLIOPage.WizardActionsRow(nextButton, backButton, cancelButton, spacing, padding, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Details page built from details sections, with the same defaults as SettingsPage,
        ''' including spacing 18.
        ''' </summary>
        Friend Function DetailsPage(
            sections As IEnumerable(Of DRAVOLIODetailsSection),
            Optional title As DRAVOLIOControlBase = Nothing,
            Optional description As DRAVOLIOControlBase = Nothing,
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

            Return DRAVOLIOPage.DetailsPage(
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
                BuildHostScrollKey(scrollKey),
                useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Control overload. Title and description pass through unchanged.
        ''' </summary>
        Friend Function DetailsSection(
            title As DRAVOLIOControlBase,
            rows As IEnumerable(Of DRAVOLIODetailsRow),
            Optional description As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = 12,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsSection

            Return DRAVOLIOPage.DetailsSection(title, rows, description, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' As in SettingsSection, a blank titleText gives a Nothing title and consumes no ordinal.
        ''' </summary>
        Friend Function DetailsSection(
            titleText As String,
            rows As IEnumerable(Of DRAVOLIODetailsRow),
            Optional descriptionText As String = "",
            Optional spacing As Single = 12,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "",
            Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsSection

            Dim titleControl As DRAVOLIOLabel = Nothing
            If Not String.IsNullOrWhiteSpace(titleText) Then
                titleControl = GetTextRecipeLabel("Details.Section.Title", titleText, key, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateDetailsTitle)
            End If

            Dim descriptionControl As DRAVOLIOLabel = Nothing
            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                descriptionControl = GetTextRecipeLabel("Details.Section.Description", descriptionText, key, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateDetailsDescription)
            End If

            Return DRAVOLIOPage.DetailsSection(titleControl, rows, descriptionControl, spacing, padding, margin, key, useDefaultVisualPolish)
        End Function

        Friend Function DetailsRow(
            label As DRAVOLIOControlBase,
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
            Optional useDefaultVisualPolish As Boolean = True) As DRAVOLIODetailsRow

            Return DRAVOLIOPage.DetailsRow(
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

        Friend Function DetailsRow(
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

            ' Label and value are both always fetched, so a keyless details row takes two ordinals
            ' even with blank texts, and three when it has a description.
            Dim labelControl = GetTextRecipeLabel("Details.Row.Label", labelText, key, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateDetailsRowLabel)
            ' The value uses the kind "Details.Row.Value" under the same key as the label. With
            ' key "size" the two entries are "Details.Row.Label|Key|size" and
            ' "Details.Row.Value|Key|size".
            Dim valueControl = GetTextRecipeLabel("Details.Row.Value", valueText, key, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateDetailsValue)

            Dim descriptionControl As DRAVOLIOLabel = Nothing
            If Not String.IsNullOrWhiteSpace(descriptionText) Then
                ' The description uses a third kind, so it never replaces the label or value entry
                ' that shares its key.
                descriptionControl = GetTextRecipeLabel("Details.Row.Description", descriptionText, key, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateDetailsRowDescription)
            End If

            Return DRAVOLIOPage.DetailsRow(
                labelControl,
                valueControl,
                descriptionControl,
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
        ''' Empty state page defaulting to maxContentWidth 560. It has no scroll parameters, so no
        ''' scroll key passes through the runtime.
        ''' </summary>
        Friend Function EmptyStatePage(
            title As DRAVOLIOControlBase,
            Optional message As DRAVOLIOControlBase = Nothing,
            Optional actions As IMASLayoutNode = Nothing,
            Optional illustration As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = 12,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional maxContentWidth As Single = 560,
            Optional centerVertically As Boolean = True,
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            Return DRAVOLIOPage.EmptyStatePage(title, message, actions, illustration, spacing, padding, maxContentWidth, centerVertically, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Text overload. It has no key parameter, so both labels always take ordinals.
        ''' </summary>
        Friend Function EmptyStatePage(
            titleText As String,
            Optional messageText As String = "",
            Optional actions As IMASLayoutNode = Nothing,
            Optional illustration As DRAVOLIOControlBase = Nothing,
            Optional spacing As Single = 12,
            Optional padding As DRAVOLIOLayoutThickness = Nothing,
            Optional maxContentWidth As Single = 560,
            Optional centerVertically As Boolean = True,
            Optional useDefaultVisualPolish As Boolean = True) As IMASLayoutNode

            ' String.Empty forces the ordinal branch of BuildTextRecipeCacheKey. Across rebuilds,
            ' the title stays the same instance only while the number of keyless labels requested
            ' before it stays the same.
            Dim titleControl = GetTextRecipeLabel("EmptyState.Title", titleText, String.Empty, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateEmptyStateTitle)

            Dim messageControl As DRAVOLIOLabel = Nothing
            ' A blank message gives Nothing and skips the cache entirely.
            If Not String.IsNullOrWhiteSpace(messageText) Then
                messageControl = GetTextRecipeLabel("EmptyState.Message", messageText, String.Empty, AddressOf DRAVOLIOPageLabelRecipeFactory.CreateEmptyStateMessage)
            End If

            Return DRAVOLIOPage.EmptyStatePage(titleControl, messageControl, actions, illustration, spacing, padding, maxContentWidth, centerVertically, useDefaultVisualPolish)
        End Function

        ''' <summary>
        ''' Opens a rebuild. The ordinal restarts at 0, so keyless labels requested in the same
        ''' order as last time land on the same cache entries, and used-key tracking starts empty.
        ''' Cached labels are kept so this build can reuse them.
        ''' </summary>
        Friend Sub BeginLayoutFactoryBuild()
            _textRecipeBuildOrdinal = 0
            _textRecipeUsedKeys.Clear()
            ' Calling this again before EndLayoutFactoryBuild simply restarts tracking; keys
            ' recorded before the second call no longer count as used.
            _isInsideLayoutFactoryBuild = True
        End Sub

        ''' <summary>
        ''' Closes a rebuild by dropping every cached label whose key was not requested since
        ''' BeginLayoutFactoryBuild. Example: the last build used ordinals 0 to 5 and this one only
        ''' 0 to 3, so the entries for 4 and 5 are removed.
        ''' </summary>
        Friend Sub EndLayoutFactoryBuild()
            ' Outside a build the used-key set is never filled, so pruning now would empty the
            ' whole cache; returning leaves it intact.
            If Not _isInsideLayoutFactoryBuild Then Return

            ' The keys are copied into a list first, because removing from a Dictionary while
            ' enumerating its Keys collection throws InvalidOperationException.
            For Each staleKey In New List(Of String)(_textRecipeControls.Keys)
                If Not _textRecipeUsedKeys.Contains(staleKey) Then
                    _textRecipeControls.Remove(staleKey)
                End If
            Next

            ' Leaves the facade outside a build. Later text overload calls neither record keys nor
            ' get pruned until the next BeginLayoutFactoryBuild.
            _textRecipeUsedKeys.Clear()
            _isInsideLayoutFactoryBuild = False
        End Sub

        ''' <summary>
        ''' Drops every cached label and leaves build mode. An EndLayoutFactoryBuild that follows
        ''' returns at once without pruning, and the next text call builds a fresh label through its
        ''' factory.
        ''' </summary>
        Friend Sub ClearTextRecipeCache()
            _textRecipeControls.Clear()
            _textRecipeUsedKeys.Clear()
            _textRecipeBuildOrdinal = 0
            _isInsideLayoutFactoryBuild = False
        End Sub

        ''' <summary>
        ''' Returns the cached label for kind and key, creating it through factory on a miss. It
        ''' then sets the text on every call, so a reused label shows the current text.
        ''' </summary>
        Private Function GetTextRecipeLabel(kind As String, text As String, explicitKey As String, factory As Func(Of String, DRAVOLIOLabel)) As DRAVOLIOLabel
            ' Checked before the cache is read, so a null factory fails even when the label is
            ' already cached, and no ordinal is consumed.
            If factory Is Nothing Then
                Throw New ArgumentNullException(NameOf(factory))
            End If

            ' Building the key may advance the shared ordinal. Each keyless call consumes exactly
            ' one ordinal, even on a cache hit, and a keyed call consumes none.
            Dim cacheKey = BuildTextRecipeCacheKey(kind, explicitKey)
            Dim label As DRAVOLIOLabel = Nothing
            ' A stored Nothing counts as a miss and is replaced by a new label from the factory.
            If Not _textRecipeControls.TryGetValue(cacheKey, label) OrElse label Is Nothing Then
                ' The factory sees null text as empty, matching the Text assignment below.
                label = factory.Invoke(If(text, String.Empty))
                _textRecipeControls(cacheKey) = label
            End If

            ' Runs on hits as well as misses; for a new label it repeats the text just given to
            ' the factory.
            label.Text = If(text, String.Empty)

            ' Keys are only recorded inside a build, since only then will EndLayoutFactoryBuild
            ' read them.
            If _isInsideLayoutFactoryBuild Then
                _textRecipeUsedKeys.Add(cacheKey)
            End If

            Return label
        End Function

        ''' <summary>
        ''' Maps kind plus explicit key to a cache key. A key that is blank after trimming falls
        ''' back to the ordinal, which is why call order matters for keyless labels.
        ''' </summary>
        Private Function BuildTextRecipeCacheKey(kind As String, explicitKey As String) As String
            Dim safeKind = If(kind, String.Empty).Trim()
            ' Fallback for a blank kind. Each call in this class passes a literal kind, so it
            ' applies only to a caller that passes none.
            If safeKind.Length = 0 Then safeKind = "Label"

            ' Trimming makes " email " and "email" the same entry, and a whitespace-only key
            ' counts as no key.
            Dim safeKey = If(explicitKey, String.Empty).Trim()
            If safeKey.Length > 0 Then
                ' Keyed labels leave the ordinal untouched, so adding or removing a keyed call
                ' does not shift the keyless ones.
                Return safeKind & "|Key|" & safeKey
            End If

            ' Read, then increment: the first keyless call after BeginLayoutFactoryBuild gets 0,
            ' the next gets 1, and so on across all kinds.
            Dim ordinal = _textRecipeBuildOrdinal
            _textRecipeBuildOrdinal += 1
            ' InvariantCulture keeps the digits the same under any current culture, so the keys
            ' match between rebuilds.
            Return safeKind & "|Ordinal|" & ordinal.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Every scroll key passes through here, empty strings included; the facade adds nothing of
        ''' its own to the key.
        ''' </summary>
        Private Function BuildHostScrollKey(scrollKey As String) As String
            Return _runtime.BuildScrollKey(scrollKey)
        End Function

        ''' <summary>
        ''' Hands a finished layout to the runtime and returns its Boolean unchanged; the label
        ''' cache is not touched.
        ''' </summary>
        Friend Function Show(page As IMASLayoutNode) As Boolean
            Return _runtime.SetLayout(page)
        End Function

        ''' <summary>
        ''' Nothing in this class calls BeginLayoutFactoryBuild or EndLayoutFactoryBuild around the
        ''' factory, so label pruning happens only where those methods are called.
        ''' </summary>
        Friend Function ShowFactory(factory As Func(Of IMASLayoutNode), Optional applyImmediately As Boolean = True) As Boolean
            Return _runtime.SetLayoutFactory(factory, applyImmediately)
        End Function
    End Class
End Namespace
