' Two fluent builders collect controls and turn them into layout nodes: one lays out action
' buttons as a single horizontal stack, the other lays out filter inputs as a flow, a horizontal
' stack or a vertical stack. Each setter stores a value and returns the same builder, so calls
' chain, and nothing is laid out until BuildNode runs. BuildNode turns the stored entries into
' child nodes in insertion order and scales spacing and padding for the size profile.
' CollectControls walks the same entries to gather the added controls into a caller's list. The
' filter bar also takes nested form rows and creates ready-made search, combo, date and button
' controls, then adds them like any other control.
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Application
    ''' <summary>
    ''' Builds a horizontal row of action controls. Settings can be changed in any order before
    ''' BuildNode, because each one is read only at build time.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationActionGroupLayoutBuilder
        ''' <summary>
        ''' Entries in insertion order. BuildNode and CollectControls both walk this list, so the
        ''' layout order and the collected control order match.
        ''' </summary>
        Private ReadOnly _children As List(Of DRAVOLIOApplicationLayoutControlEntry)
        ''' <summary>
        ''' Unscaled spacing between children, in base units; BuildNode scales it for the profile.
        ''' </summary>
        Private _spacing As Single
        Private _padding As DRAVOLIOLayoutInset
        Private _groupSizingMode As DRAVOLIOLayoutGroupSizingMode
        Private _alignment As DRAVOLIOApplicationActionGroupAlignment
        ''' <summary>
        ''' Only the constructor assigns this, so the group always passes Center as its own cross
        ''' alignment, while each entry carries Stretch from Add.
        ''' </summary>
        Private _crossAlignment As DRAVOLIOLayoutCrossAlignment

        ''' <summary>
        ''' Defaults: Small spacing, no padding, equal-width children, end alignment on the main
        ''' axis and centered on the cross axis. The constructor is Friend, so instances come from
        ''' code in the same assembly.
        ''' </summary>
        Friend Sub New()
            _children = New List(Of DRAVOLIOApplicationLayoutControlEntry)()
            _spacing = DRAVOLIOLayoutSpacingResolver.ResolveBase(DRAVOLIOLayoutSpacing.Small)
            _padding = DRAVOLIOLayoutInset.Empty
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
            _alignment = DRAVOLIOApplicationActionGroupAlignment.End
            _crossAlignment = DRAVOLIOLayoutCrossAlignment.Center
        End Sub

        ''' <summary>
        ''' Resolves the spacing token to its base length now; scaling waits until BuildNode, so one
        ''' builder can serve several size profiles.
        ''' </summary>
        Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationActionGroupLayoutBuilder
            _spacing = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
            Return Me
        End Function

        ''' <summary>
        ''' Alias of Spacing, so both names set the same field and the last call wins.
        ''' </summary>
        Public Function Gap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationActionGroupLayoutBuilder
            Return Spacing(value)
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Spacing(value As Single) As DRAVOLIOApplicationActionGroupLayoutBuilder
            _spacing = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Gap(value As Single) As DRAVOLIOApplicationActionGroupLayoutBuilder
            Return Spacing(value)
        End Function

        ''' <summary>
        ''' Resolves the token to an inset through ResolveInsetBase and replaces any earlier
        ''' padding; it is scaled in BuildNode like spacing.
        ''' </summary>
        Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationActionGroupLayoutBuilder
            _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Padding(all As Single) As DRAVOLIOApplicationActionGroupLayoutBuilder
            _padding = New DRAVOLIOLayoutInset(all)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Padding(left As Single, top As Single, right As Single, bottom As Single) As DRAVOLIOApplicationActionGroupLayoutBuilder
            _padding = New DRAVOLIOLayoutInset(left, top, right, bottom)
            Return Me
        End Function

        ''' <summary>
        ''' Sizing modes are exclusive: each of these three setters overwrites the one before, and
        ''' the group passes the chosen mode to StackHorizontal.
        ''' </summary>
        Public Function EqualItemWidth() As DRAVOLIOApplicationActionGroupLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
            Return Me
        End Function

        Public Function EqualItemSize() As DRAVOLIOApplicationActionGroupLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
            Return Me
        End Function

        Public Function IntrinsicItemSize() As DRAVOLIOApplicationActionGroupLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
            Return Me
        End Function

        Public Function AlignStart() As DRAVOLIOApplicationActionGroupLayoutBuilder
            _alignment = DRAVOLIOApplicationActionGroupAlignment.Start
            Return Me
        End Function

        Public Function AlignCenter() As DRAVOLIOApplicationActionGroupLayoutBuilder
            _alignment = DRAVOLIOApplicationActionGroupAlignment.Center
            Return Me
        End Function

        Public Function AlignEnd() As DRAVOLIOApplicationActionGroupLayoutBuilder
            _alignment = DRAVOLIOApplicationActionGroupAlignment.End
            Return Me
        End Function

        ''' <summary>
        ''' Values outside the enum fall back to End. Example: Align(CType(7,
        ''' DRAVOLIOApplicationActionGroupAlignment)) fails IsDefined, so End is stored and
        ''' BuildNode maps it to the End main alignment.
        ''' </summary>
        Public Function Align(alignment As DRAVOLIOApplicationActionGroupAlignment) As DRAVOLIOApplicationActionGroupLayoutBuilder
            _alignment = NormalizeAlignment(alignment)
            Return Me
        End Function

        ''' <summary>
        ''' A null control is skipped without error, so conditional adds can pass Nothing. A null
        ''' size intent is stored as given, and each entry is pinned to Stretch on the cross axis.
        ''' </summary>
        Public Function Add(
            control As DRAVOLIOControlBase,
            Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationActionGroupLayoutBuilder
            If control IsNot Nothing Then
                _children.Add(New DRAVOLIOApplicationLayoutControlEntry(
                    control,
                    sizeIntent,
                    DRAVOLIOLayoutCrossAlignment.Stretch))
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Spacing and padding are stored unscaled and scaled here for the given profile, so the
        ''' same builder can be built for several profiles. A null profile goes through
        ''' DRAVOLIOSizeProfile.Normalize.
        ''' </summary>
        Friend Function BuildNode(Optional sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
            ' The profile is resolved once so that spacing and padding are scaled against the same
            ' profile.
            Dim effectiveSizeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
            Dim children As New List(Of DRAVOLIOLayoutNode)()

            For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
                ' Child entries build their nodes without the profile; only spacing and padding
                ' here depend on it.
                children.Add(child.BuildNode())
            Next

            Return DRAVOLIOLayoutBuilder.StackHorizontal(
                children,
                DRAVOLIOLayoutSpacingResolver.ScaleLength(_spacing, effectiveSizeProfile),
                DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, effectiveSizeProfile),
                _crossAlignment,
                _groupSizingMode,
                ResolveMainAlignment(_alignment))
        End Function

        ''' <summary>
        ''' A null target is ignored. Otherwise each entry appends its own controls, so the list
        ''' grows in the same order as the layout.
        ''' </summary>
        Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
            If target Is Nothing Then
                Return
            End If

            For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
                child.CollectControls(target)
            Next
        End Sub

        ''' <summary>
        ''' Maps any undefined enum value to End, the constructor default, so later code only sees
        ''' defined members.
        ''' </summary>
        Private Shared Function NormalizeAlignment(
            value As DRAVOLIOApplicationActionGroupAlignment) As DRAVOLIOApplicationActionGroupAlignment
            Return If(
                [Enum].IsDefined(GetType(DRAVOLIOApplicationActionGroupAlignment), value),
                value,
                DRAVOLIOApplicationActionGroupAlignment.End)
        End Function

        ''' <summary>
        ''' Normalizes again, so a value that skipped Align still maps cleanly. Start and any other
        ''' remaining member fall through to Start.
        ''' </summary>
        Private Shared Function ResolveMainAlignment(
            value As DRAVOLIOApplicationActionGroupAlignment) As DRAVOLIOLayoutMainAlignment
            Select Case NormalizeAlignment(value)
                Case DRAVOLIOApplicationActionGroupAlignment.Center
                    Return DRAVOLIOLayoutMainAlignment.Center

                Case DRAVOLIOApplicationActionGroupAlignment.[End]
                    Return DRAVOLIOLayoutMainAlignment.[End]

                Case Else
                    Return DRAVOLIOLayoutMainAlignment.Start
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Builds a filter bar whose direction chooses between a wrapping flow and a horizontal or
    ''' vertical stack. Entries can be plain controls or nested form-row builders.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationFilterBarLayoutBuilder
        ''' <summary>
        ''' Holds either DRAVOLIOApplicationLayoutControlEntry or
        ''' DRAVOLIOApplicationFormRowLayoutBuilder items. BuildEntryNode and CollectEntryControls
        ''' dispatch on the runtime type and drop anything else.
        ''' </summary>
        Private ReadOnly _entries As List(Of Object)
        Private _direction As DRAVOLIOApplicationFilterBarDirection
        Private _gap As Single
        Private _padding As DRAVOLIOLayoutInset
        Private _groupSizingMode As DRAVOLIOLayoutGroupSizingMode
        ''' <summary>
        ''' Main-axis alignment. It reaches the layout only in the two stack directions, because the
        ''' Flow call in BuildNode takes no main alignment.
        ''' </summary>
        Private _mainAlignment As DRAVOLIOApplicationFilterBarAlignment
        Private _crossAlignment As DRAVOLIOLayoutCrossAlignment
        ''' <summary>
        ''' False until Stretch, HugContent or CenterItems is called. While false, the cross
        ''' alignment comes from the direction rather than _crossAlignment.
        ''' </summary>
        Private _crossAlignmentExplicit As Boolean

        ''' <summary>
        ''' Defaults: wrap direction, Small gap, no padding, intrinsic field sizes, start alignment,
        ''' and a centered cross alignment that still counts as not chosen by the caller.
        ''' </summary>
        Friend Sub New()
            _entries = New List(Of Object)()
            _direction = DRAVOLIOApplicationFilterBarDirection.Wrap
            _gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(DRAVOLIOLayoutSpacing.Small)
            _padding = DRAVOLIOLayoutInset.Empty
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
            _mainAlignment = DRAVOLIOApplicationFilterBarAlignment.Start
            _crossAlignment = DRAVOLIOLayoutCrossAlignment.Center
        End Sub

        ''' <summary>
        ''' Direction setters only record the mode; BuildNode picks Flow, StackHorizontal or
        ''' StackVertical from it. Add, however, reads the direction when each entry is added.
        ''' </summary>
        Public Function Wrap() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _direction = DRAVOLIOApplicationFilterBarDirection.Wrap
            Return Me
        End Function

        Public Function Horizontal() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _direction = DRAVOLIOApplicationFilterBarDirection.Horizontal
            Return Me
        End Function

        Public Function Vertical() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _direction = DRAVOLIOApplicationFilterBarDirection.Vertical
            Return Me
        End Function

        ''' <summary>
        ''' Undefined enum values fall back to Wrap through NormalizeDirection, the same default as
        ''' the constructor.
        ''' </summary>
        Public Function Direction(value As DRAVOLIOApplicationFilterBarDirection) As DRAVOLIOApplicationFilterBarLayoutBuilder
            _direction = NormalizeDirection(value)
            Return Me
        End Function

        ''' <summary>
        ''' Resolves the token to a base length now; BuildNode scales it for the profile, so the
        ''' builder can be built for several profiles.
        ''' </summary>
        Public Function Gap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            _gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
            Return Me
        End Function

        ''' <summary>
        ''' Alias of Gap, kept for parity with the action group builder; both set the same field.
        ''' </summary>
        Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            Return Gap(value)
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Gap(value As Single) As DRAVOLIOApplicationFilterBarLayoutBuilder
            _gap = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Spacing(value As Single) As DRAVOLIOApplicationFilterBarLayoutBuilder
            Return Gap(value)
        End Function

        Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Padding(all As Single) As DRAVOLIOApplicationFilterBarLayoutBuilder
            _padding = New DRAVOLIOLayoutInset(all)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Padding(left As Single, top As Single, right As Single, bottom As Single) As DRAVOLIOApplicationFilterBarLayoutBuilder
            _padding = New DRAVOLIOLayoutInset(left, top, right, bottom)
            Return Me
        End Function

        ''' <summary>
        ''' The three field sizing setters overwrite one another. Intrinsic is the default, so
        ''' fields keep their own sizes unless one of the others is called.
        ''' </summary>
        Public Function EqualFieldWidth() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
            Return Me
        End Function

        Public Function EqualFieldSize() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
            Return Me
        End Function

        Public Function IntrinsicFieldSize() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
            Return Me
        End Function

        ''' <summary>
        ''' In Wrap direction the chosen alignment is stored but not passed to Flow, so it shows up
        ''' only after Horizontal or Vertical.
        ''' </summary>
        Public Function AlignStart() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _mainAlignment = DRAVOLIOApplicationFilterBarAlignment.Start
            Return Me
        End Function

        Public Function AlignCenter() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _mainAlignment = DRAVOLIOApplicationFilterBarAlignment.Center
            Return Me
        End Function

        Public Function AlignEnd() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _mainAlignment = DRAVOLIOApplicationFilterBarAlignment.End
            Return Me
        End Function

        ''' <summary>
        ''' Undefined values fall back to Start through NormalizeAlignment.
        ''' </summary>
        Public Function Align(alignment As DRAVOLIOApplicationFilterBarAlignment) As DRAVOLIOApplicationFilterBarLayoutBuilder
            _mainAlignment = NormalizeAlignment(alignment)
            Return Me
        End Function

        ''' <summary>
        ''' Explicit cross-alignment setters set the flag as well, so the choice outranks the
        ''' direction-based default both for entries added afterwards and for the whole bar.
        ''' </summary>
        Public Function Stretch() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _crossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch
            _crossAlignmentExplicit = True
            Return Me
        End Function

        ''' <summary>
        ''' Hugging content is expressed as Start on the cross axis, so items keep their own cross
        ''' size.
        ''' </summary>
        Public Function HugContent() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _crossAlignment = DRAVOLIOLayoutCrossAlignment.Start
            _crossAlignmentExplicit = True
            Return Me
        End Function

        Public Function CenterItems() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _crossAlignment = DRAVOLIOLayoutCrossAlignment.Center
            _crossAlignmentExplicit = True
            Return Me
        End Function

        ''' <summary>
        ''' The entry's cross alignment is fixed now, not at build time. Example: Add(x) followed by
        ''' Vertical() leaves x at Center while the bar itself builds with Stretch; Vertical()
        ''' followed by Add(x) gives x Stretch.
        ''' </summary>
        Public Function Add(
            control As DRAVOLIOControlBase,
            Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            If control IsNot Nothing Then
                _entries.Add(New DRAVOLIOApplicationLayoutControlEntry(
                    control,
                    sizeIntent,
                    ResolveEntryAlignment()))
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Uses FillWidth and Stretch whatever the current alignment settings, so this entry spans
        ''' the bar even when other entries hug their content.
        ''' </summary>
        Public Function FullWidth(control As DRAVOLIOControlBase) As DRAVOLIOApplicationFilterBarLayoutBuilder
            If control IsNot Nothing Then
                _entries.Add(New DRAVOLIOApplicationLayoutControlEntry(
                    control,
                    DRAVOLIOSize.FillWidth,
                    DRAVOLIOLayoutCrossAlignment.Stretch))
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Builds the search box, applies the placeholder, then runs configure, so configure can
        ''' override the placeholder before the control is added.
        ''' </summary>
        Public Function SearchBox(
            Optional placeholder As String = Nothing,
            Optional configure As Action(Of DRAVOLIOSearchTextBox) = Nothing,
            Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            Dim searchTextBox As DRAVOLIOSearchTextBox = DRAVOLIOSearchTextBox.Create(Nothing)
            ' A null or whitespace-only placeholder trims to empty and is skipped. Example: "
            ' Search  " becomes "Search", while "   " leaves the box without a placeholder.
            Dim normalizedPlaceholder As String = If(placeholder, String.Empty).Trim()

            If normalizedPlaceholder.Length > 0 Then
                searchTextBox.WithPlaceholder(normalizedPlaceholder)
            End If

            ApplyFilterBarControlConfiguration(searchTextBox, configure)
            Return Add(searchTextBox, sizeIntent)
        End Function

        Public Function ComboBox(
            Optional items As IEnumerable(Of String) = Nothing,
            Optional selectedIndex As Integer = -1,
            Optional configure As Action(Of DRAVOLIOComboBox) = Nothing,
            Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' Items are loaded before the selection, so selectedIndex refers to a position in the
            ' given items.
            Dim comboBoxControl As DRAVOLIOComboBox = DRAVOLIOComboBox.Create()

            If items IsNot Nothing Then
                comboBoxControl.WithItems(items)
            End If

            ' The default of -1 and any other negative index leave the selection untouched;
            ' non-negative indexes go to SelectIndex unchecked here.
            If selectedIndex >= 0 Then
                comboBoxControl.SelectIndex(selectedIndex)
            End If

            ApplyFilterBarControlConfiguration(comboBoxControl, configure)
            Return Add(comboBoxControl, sizeIntent)
        End Function

        Public Function DatePicker(
            Optional selectedDate As Date? = Nothing,
            Optional configure As Action(Of DRAVOLIODatePicker) = Nothing,
            Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' The selected date is set only when a value is given, so Nothing leaves the picker's
            ' own initial date as it is.
            Dim datePickerControl As DRAVOLIODatePicker = DRAVOLIODatePicker.Create()

            If selectedDate.HasValue Then
                datePickerControl.SelectedDate = selectedDate
            End If

            ApplyFilterBarControlConfiguration(datePickerControl, configure)
            Return Add(datePickerControl, sizeIntent)
        End Function

        ''' <summary>
        ''' With no size intent, the button hugs its content instead of taking the group sizing.
        ''' Example: Nothing gives DRAVOLIOSize.HugContent.
        ''' </summary>
        Public Function ClearAction(
            Optional text As String = Nothing,
            Optional action As Action(Of DRAVOLIOButton) = Nothing,
            Optional configure As Action(Of DRAVOLIOButton) = Nothing,
            Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' The text falls back to "Clear" when the caller gives none, and the subtle intent
            ' keeps it visually below the Apply button.
            Dim clearButton As DRAVOLIOButton = CreateFilterBarActionButton(text, "Clear", DRAVOLIOButtonIntent.Subtle, action)
            ApplyFilterBarControlConfiguration(clearButton, configure)
            Return Add(clearButton, If(sizeIntent, DRAVOLIOSize.HugContent))
        End Function

        Public Function ApplyAction(
            Optional text As String = Nothing,
            Optional action As Action(Of DRAVOLIOButton) = Nothing,
            Optional configure As Action(Of DRAVOLIOButton) = Nothing,
            Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' Same path as ClearAction, but with the "Apply" fallback and Primary intent. A null
            ' size intent also becomes HugContent here.
            Dim applyButton As DRAVOLIOButton = CreateFilterBarActionButton(text, "Apply", DRAVOLIOButtonIntent.Primary, action)
            ApplyFilterBarControlConfiguration(applyButton, configure)
            Return Add(applyButton, If(sizeIntent, DRAVOLIOSize.HugContent))
        End Function

        ''' <summary>
        ''' Wraps a label and an input in a new form-row builder. The label gets no size intent, and
        ''' the row is stored as a builder and built only when the bar is built.
        ''' </summary>
        Public Function Field(
            labelControl As DRAVOLIOControlBase,
            inputControl As DRAVOLIOControlBase,
            Optional inputSizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            Dim row As New DRAVOLIOApplicationFormRowLayoutBuilder()
            row.Label(labelControl, Nothing)
            row.Input(inputControl, inputSizeIntent)
            _entries.Add(row)
            Return Me
        End Function

        ''' <summary>
        ''' Unlike Add, a null callback throws. The row is appended only after buildAction returns,
        ''' so a throwing callback adds nothing.
        ''' </summary>
        Public Function FormRow(buildAction As Action(Of DRAVOLIOApplicationFormRowLayoutBuilder)) As DRAVOLIOApplicationFilterBarLayoutBuilder
            If buildAction Is Nothing Then
                Throw New ArgumentNullException(NameOf(buildAction))
            End If

            Dim row As New DRAVOLIOApplicationFormRowLayoutBuilder()
            buildAction.Invoke(row)
            _entries.Add(row)
            Return Me
        End Function

        ''' <summary>
        ''' Builds every entry's node in order, then hands the children, scaled gap and padding, and
        ''' resolved cross alignment to the layout chosen by direction.
        ''' </summary>
        Friend Function BuildNode(Optional sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
            Dim effectiveSizeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
            Dim children As New List(Of DRAVOLIOLayoutNode)()

            For Each entry As Object In _entries
                ' Control entries build without the profile, while form rows receive it so their
                ' inner spacing scales too. Unknown entry types return Nothing and are left out.
                Dim node As DRAVOLIOLayoutNode = BuildEntryNode(entry, effectiveSizeProfile)
                If node IsNot Nothing Then
                    children.Add(node)
                End If
            Next

            Dim scaledGap As Single = DRAVOLIOLayoutSpacingResolver.ScaleLength(_gap, effectiveSizeProfile)
            Dim scaledPadding As DRAVOLIOLayoutInset = DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, effectiveSizeProfile)
            ' Resolved at build time from current state, unlike the per-entry alignment captured
            ' in Add.
            Dim crossAlignment As DRAVOLIOLayoutCrossAlignment = ResolveCrossAlignmentForBuild()

            ' Direction is normalized again here, so an out-of-range value stored through any path
            ' still builds as Wrap.
            Select Case NormalizeDirection(_direction)
                Case DRAVOLIOApplicationFilterBarDirection.Horizontal
                    Return DRAVOLIOLayoutBuilder.StackHorizontal(
                        children,
                        scaledGap,
                        scaledPadding,
                        crossAlignment,
                        _groupSizingMode,
                        ResolveMainAlignment(_mainAlignment))

                Case DRAVOLIOApplicationFilterBarDirection.Vertical
                    Return DRAVOLIOLayoutBuilder.StackVertical(
                        children,
                        scaledGap,
                        scaledPadding,
                        crossAlignment,
                        _groupSizingMode,
                        ResolveMainAlignment(_mainAlignment))

                ' Wrap and any other value build a Flow, which receives no main alignment.
                Case Else
                    Return DRAVOLIOLayoutBuilder.Flow(
                        children,
                        scaledGap,
                        scaledPadding,
                        crossAlignment,
                        _groupSizingMode)
            End Select
        End Function

        ''' <summary>
        ''' A null target is ignored. Form rows add their own label and input controls through their
        ''' own CollectControls.
        ''' </summary>
        Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
            If target Is Nothing Then
                Return
            End If

            For Each entry As Object In _entries
                CollectEntryControls(entry, target)
            Next
        End Sub

        ''' <summary>
        ''' Used by Add. Without an explicit choice, vertical bars stretch entries across their
        ''' width and the other directions center them.
        ''' </summary>
        Private Function ResolveEntryAlignment() As DRAVOLIOLayoutCrossAlignment
            If _crossAlignmentExplicit Then
                Return _crossAlignment
            End If

            Return If(
                NormalizeDirection(_direction) = DRAVOLIOApplicationFilterBarDirection.Vertical,
                DRAVOLIOLayoutCrossAlignment.Stretch,
                DRAVOLIOLayoutCrossAlignment.Center)
        End Function

        ''' <summary>
        ''' Uses the same rule as ResolveEntryAlignment but is applied to the whole bar at build
        ''' time.
        ''' </summary>
        Private Function ResolveCrossAlignmentForBuild() As DRAVOLIOLayoutCrossAlignment
            If _crossAlignmentExplicit Then
                Return _crossAlignment
            End If

            Return If(
                NormalizeDirection(_direction) = DRAVOLIOApplicationFilterBarDirection.Vertical,
                DRAVOLIOLayoutCrossAlignment.Stretch,
                DRAVOLIOLayoutCrossAlignment.Center)
        End Function

        ''' <summary>
        ''' Generic so each creator can pass its concrete control type to the callback. Either
        ''' argument being null makes it do nothing.
        ''' </summary>
        Private Shared Sub ApplyFilterBarControlConfiguration(Of TControl As DRAVOLIOControlBase)(
            control As TControl,
            configure As Action(Of TControl))
            If control Is Nothing OrElse
               configure Is Nothing Then
                Return
            End If

            configure.Invoke(control)
        End Sub

        ''' <summary>
        ''' Text resolution tries the caller's text, then the fallback, then "Action". With "Clear"
        ''' or "Apply" as the fallback, "Action" is reached only if the fallback trims to empty.
        ''' </summary>
        Private Shared Function CreateFilterBarActionButton(
            text As String,
            fallbackText As String,
            intent As DRAVOLIOButtonIntent,
            action As Action(Of DRAVOLIOButton)) As DRAVOLIOButton
            Dim normalizedText As String = If(text, String.Empty).Trim()

            If normalizedText.Length = 0 Then
                normalizedText = If(fallbackText, String.Empty).Trim()
            End If

            If normalizedText.Length = 0 Then
                normalizedText = "Action"
            End If

            Dim button As DRAVOLIOButton = DRAVOLIOButton.Create(normalizedText)
            button.Intent = intent
            ' Every button created here gets the DRAVOLIO personality before the caller's
            ' configure callback runs, so configure can still change it.
            button.Personality = DRAVOLIOButtonPersonality.DRAVOLIO

            ' The command is wired only when an action is given; otherwise the button is created
            ' with no command.
            If action IsNot Nothing Then
                button.WithCommand(action)
            End If

            Return button
        End Function

        ''' <summary>
        ''' Dispatches on the runtime type because _entries is typed as Object. Only form rows need
        ''' the profile passed through.
        ''' </summary>
        Private Shared Function BuildEntryNode(
            entry As Object,
            profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutNode
            If TypeOf entry Is DRAVOLIOApplicationLayoutControlEntry Then
                Return DirectCast(entry, DRAVOLIOApplicationLayoutControlEntry).BuildNode()
            End If

            If TypeOf entry Is DRAVOLIOApplicationFormRowLayoutBuilder Then
                Return DirectCast(entry, DRAVOLIOApplicationFormRowLayoutBuilder).BuildNode(profile)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Mirrors BuildEntryNode's type dispatch, so any entry that builds a node also contributes
        ''' its controls.
        ''' </summary>
        Private Shared Sub CollectEntryControls(
            entry As Object,
            target As IList(Of DRAVOLIOControlBase))
            If TypeOf entry Is DRAVOLIOApplicationLayoutControlEntry Then
                DirectCast(entry, DRAVOLIOApplicationLayoutControlEntry).CollectControls(target)
                Return
            End If

            If TypeOf entry Is DRAVOLIOApplicationFormRowLayoutBuilder Then
                DirectCast(entry, DRAVOLIOApplicationFormRowLayoutBuilder).CollectControls(target)
            End If
        End Sub

        ''' <summary>
        ''' Any undefined direction maps to Wrap, matching the constructor default.
        ''' </summary>
        Private Shared Function NormalizeDirection(
            value As DRAVOLIOApplicationFilterBarDirection) As DRAVOLIOApplicationFilterBarDirection
            Return If(
                [Enum].IsDefined(GetType(DRAVOLIOApplicationFilterBarDirection), value),
                value,
                DRAVOLIOApplicationFilterBarDirection.Wrap)
        End Function

        Private Shared Function NormalizeAlignment(
            value As DRAVOLIOApplicationFilterBarAlignment) As DRAVOLIOApplicationFilterBarAlignment
            Return If(
                [Enum].IsDefined(GetType(DRAVOLIOApplicationFilterBarAlignment), value),
                value,
                DRAVOLIOApplicationFilterBarAlignment.Start)
        End Function

        ''' <summary>
        ''' Normalizes first, so an undefined value maps to Start; Center and End map one to one to
        ''' the layout's main alignment.
        ''' </summary>
        Private Shared Function ResolveMainAlignment(
            value As DRAVOLIOApplicationFilterBarAlignment) As DRAVOLIOLayoutMainAlignment
            Select Case NormalizeAlignment(value)
                Case DRAVOLIOApplicationFilterBarAlignment.Center
                    Return DRAVOLIOLayoutMainAlignment.Center

                Case DRAVOLIOApplicationFilterBarAlignment.[End]
                    Return DRAVOLIOLayoutMainAlignment.[End]

                Case Else
                    Return DRAVOLIOLayoutMainAlignment.Start
            End Select
        End Function
    End Class
End Namespace
