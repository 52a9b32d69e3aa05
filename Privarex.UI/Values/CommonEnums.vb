Namespace Values

    ''' <summary>
    ''' Shared enumerations for control kinds and the surface families that theme, radius, shadow and
    ''' interaction contracts are keyed by, plus the official kind-to-family mapping.
    ''' </summary>
    Friend NotInheritable Class CommonEnums

        ''' <summary>
        ''' Private so the class cannot be instantiated; it only groups the two enums and the shared
        ''' kind-to-family mapping.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The visual family a surface belongs to. Input and ComboBox keep the numeric values 10 and
        ''' 11: the shadow hierarchy profiles match those two by number.
        ''' </summary>
        Friend Enum SurfaceFamily
            ''' <summary>
            ''' Zero is the value of any uninitialised SurfaceFamily; MapKindToFamily never returns
            ''' None, so it comes only from a default or from direct assignment.
            ''' </summary>
            None = 0
            Generic = 1
            ButtonDravolio = 2
            ''' <summary>
            ''' MapKindToFamily never returns ButtonTal, TabItem, GroupBoxTitlePlate, Fenster,
            ''' ContextMenu, MenuSurface, Popup, Flyout, Toast or ColorPickerPreview through
            ''' ColorPickerMarker; no control kind resolves to them.
            ''' </summary>
            ButtonTal = 3
            Chip = 4
            SegmentedControl = 5
            TabStrip = 6
            TabItem = 7
            SelectorItem = 8
            TextBox = 9
            ''' <summary>
            ''' Because these values are explicit, a member inserted above without its own value
            ''' would collide with them; for example, one placed after TextBox would also get 10.
            ''' </summary>
            Input = 10
            ComboBox = 11
            ''' <summary>
            ''' From here on each value is one more than the previous: CheckBox 12, RadioButton 13,
            ''' up to Unknown at 48, so inserting or removing a member changes the number of every
            ''' member below it.
            ''' </summary>
            CheckBox
            RadioButton
            ToggleSwitch
            ScrollBar
            ProgressBar
            Row
            ListSurface
            ListBox
            DataGrid
            PropertyGrid
            Tile
            TileBox
            Card
            GroupBox
            GroupBoxTitlePlate
            Chart
            Media
            TopBar
            Fenster
            PanelShell
            DropDown
            Menu
            ContextMenu
            DropDownMenu
            MenuSurface
            Popup
            Flyout
            Tooltip
            Toast
            ColorPicker
            ColorPickerPreview
            ColorPickerSVBox
            ColorPickerHueBar
            ColorPickerSlot
            ColorPickerSwatch
            ColorPickerMarker
            Unknown
        End Enum

        ''' <summary>
        ''' The kind of control (or control part) a component descriptor declares.
        ''' </summary>
        Friend Enum ControlKind
            ''' <summary>
            ''' No member has an explicit value, so ButtonDravolio is 0; an uninitialised
            ''' ControlKind therefore maps to the ButtonDravolio family rather than to Unknown.
            ''' </summary>
            ButtonDravolio
            SplitButton
            GlyphButton
            Title
            Label
            ValidationMessage
            FormValidationSummary
            AppliedFiltersBar
            Badge
            StatusBanner
            NotificationPanel
            CommandPalette
            Avatar
            AvatarGroup
            TagInput
            DataForm
            Timeline
            MenuBar
            Menu
            Callout
            EmptyState
            LoadingSkeleton
            ProgressBar
            OperationProgressBox
            GroupBox
            Expander
            Accordion
            Stepper
            Wizard
            SidePanel
            Tooltip
            SegmentedControl
            SelectorItem
            TabControl
            ColorPicker
            CheckBox
            ComboBox
            DatePicker
            TimePicker
            DateRangePicker
            RadioButton
            ToggleSwitch
            TextBox
            NumericInput
            PasswordBox
            PathTextBox
            SearchBox
            MultilineTextBox
            PathDisplayBox
            Slider
            ListBox
            ListView
            ListViewRow
            ListViewHeader
            ListRow
            TreeView
            TreeRow
            TreeGrid
            DataGrid
            PivotTable
            PropertyGrid
            Chart
            ChartLegend
            Toolbar
            ToolbarSpacer
            ToolbarSeparator
            FileExplorerNavigationBar
            FileExplorerSplitter
            Breadcrumb
            Pagination
            FileDropZone
            CalendarView
            TransferList
            Rating
            MetricCard
            FilterBuilder
            KanbanBoard
            AgendaView
            ContentCarousel
            NavigationRail
            DashboardGrid
            MasterDetailView
            SplitView
            AppLayout
            Card
            Tile
            TileBox
            ImageViewer
            PanelShell
            TopBar
            DropDownMenu
            DropDownListOverlay
            ''' <summary>
            ''' ScrollBar is the last of 93 members, with value 92; a kind appended after it needs
            ''' its own Case in MapKindToFamily or it resolves to Unknown.
            ''' </summary>
            ScrollBar
        End Enum

        ''' <summary>
        ''' The official surface family of a control kind; it matches the family each component
        ''' descriptor declares for that kind. TextBox maps to the TextBox family (input fields take
        ''' TextBox geometry through it); the other text-input kinds map to Input. A value outside
        ''' the enum gives Unknown.
        ''' </summary>
        Friend Shared Function MapKindToFamily(kind As ControlKind) As SurfaceFamily
            ' Each of the 93 kinds is listed in exactly one Case, so the order of the cases does
            ' not affect the result; Select Case stops at the first match, so a kind listed twice
            ' would take only the earlier family.
            Select Case kind
                Case ControlKind.ButtonDravolio, ControlKind.SplitButton, ControlKind.GlyphButton
                    Return SurfaceFamily.ButtonDravolio
                ' Ten kinds, from plain text to toolbar spacers and pagination, take the Generic
                ' family and so share its contracts.
                Case ControlKind.Title, ControlKind.Label, ControlKind.ValidationMessage,
                     ControlKind.Toolbar, ControlKind.ToolbarSpacer, ControlKind.ToolbarSeparator,
                     ControlKind.FileExplorerNavigationBar, ControlKind.FileExplorerSplitter,
                     ControlKind.Breadcrumb, ControlKind.Pagination
                    Return SurfaceFamily.Generic
                ' The largest group: 24 kinds, from status banners to whole layouts, resolve to
                ' Card, so a change to a Card-keyed theme, radius or shadow contract reaches all
                ' of them.
                Case ControlKind.FormValidationSummary, ControlKind.AppliedFiltersBar, ControlKind.StatusBanner,
                     ControlKind.NotificationPanel, ControlKind.CommandPalette, ControlKind.Timeline,
                     ControlKind.EmptyState, ControlKind.LoadingSkeleton, ControlKind.FileDropZone,
                     ControlKind.CalendarView, ControlKind.TransferList, ControlKind.Rating,
                     ControlKind.MetricCard, ControlKind.FilterBuilder, ControlKind.KanbanBoard,
                     ControlKind.AgendaView, ControlKind.ContentCarousel, ControlKind.NavigationRail,
                     ControlKind.DashboardGrid, ControlKind.MasterDetailView, ControlKind.SplitView,
                     ControlKind.AppLayout, ControlKind.Card, ControlKind.Callout
                    Return SurfaceFamily.Card
                Case ControlKind.Badge, ControlKind.Avatar, ControlKind.AvatarGroup
                    Return SurfaceFamily.Chip
                ' Besides the text fields, TagInput, DataForm and Slider resolve to Input, value
                ' 10, so they receive the Input contracts, including the shadow profile matched by
                ' that number.
                Case ControlKind.TagInput, ControlKind.DataForm, ControlKind.NumericInput,
                     ControlKind.PasswordBox, ControlKind.PathTextBox, ControlKind.SearchBox,
                     ControlKind.MultilineTextBox, ControlKind.PathDisplayBox, ControlKind.Slider
                    Return SurfaceFamily.Input
                ' This is the only kind that yields family 9; every other text-entry kind above
                ' yields 10.
                Case ControlKind.TextBox
                    Return SurfaceFamily.TextBox
                Case ControlKind.MenuBar, ControlKind.Menu
                    Return SurfaceFamily.Menu
                Case ControlKind.Tooltip
                    Return SurfaceFamily.Tooltip
                Case ControlKind.ProgressBar, ControlKind.OperationProgressBox
                    Return SurfaceFamily.ProgressBar
                Case ControlKind.GroupBox, ControlKind.Expander, ControlKind.Accordion,
                     ControlKind.Stepper, ControlKind.Wizard
                    Return SurfaceFamily.GroupBox
                ' SidePanel shares PanelShell's family, so it takes the same contracts.
                Case ControlKind.SidePanel, ControlKind.PanelShell
                    Return SurfaceFamily.PanelShell
                Case ControlKind.SegmentedControl
                    Return SurfaceFamily.SegmentedControl
                Case ControlKind.SelectorItem
                    Return SurfaceFamily.SelectorItem
                ' TabControl yields TabStrip; this mapping never produces TabItem.
                Case ControlKind.TabControl
                    Return SurfaceFamily.TabStrip
                Case ControlKind.ColorPicker
                    Return SurfaceFamily.ColorPicker
                Case ControlKind.CheckBox
                    Return SurfaceFamily.CheckBox
                ' Example: DatePicker resolves to ComboBox, value 11, and so takes the ComboBox
                ' shadow profile that is matched by number, like the other three kinds here.
                Case ControlKind.ComboBox, ControlKind.DatePicker, ControlKind.TimePicker, ControlKind.DateRangePicker
                    Return SurfaceFamily.ComboBox
                Case ControlKind.RadioButton
                    Return SurfaceFamily.RadioButton
                Case ControlKind.ToggleSwitch
                    Return SurfaceFamily.ToggleSwitch
                Case ControlKind.ListBox
                    Return SurfaceFamily.ListBox
                ' ListView and TreeView share ListSurface, while ListBox keeps the separate
                ' ListBox family above.
                Case ControlKind.ListView, ControlKind.TreeView
                    Return SurfaceFamily.ListSurface
                ' Row and header parts of lists and trees share Row, a family apart from their
                ' containers' ListSurface.
                Case ControlKind.ListViewRow, ControlKind.ListViewHeader, ControlKind.ListRow, ControlKind.TreeRow
                    Return SurfaceFamily.Row
                Case ControlKind.DataGrid, ControlKind.TreeGrid, ControlKind.PivotTable
                    Return SurfaceFamily.DataGrid
                Case ControlKind.PropertyGrid
                    Return SurfaceFamily.PropertyGrid
                Case ControlKind.Chart, ControlKind.ChartLegend
                    Return SurfaceFamily.Chart
                Case ControlKind.Tile
                    Return SurfaceFamily.Tile
                Case ControlKind.TileBox
                    Return SurfaceFamily.TileBox
                ' ImageViewer is the only kind that yields Media.
                Case ControlKind.ImageViewer
                    Return SurfaceFamily.Media
                Case ControlKind.TopBar
                    Return SurfaceFamily.TopBar
                ' DropDownMenu and DropDownListOverlay resolve to different families, DropDownMenu
                ' (35) and DropDown (32), so their contracts are looked up separately.
                Case ControlKind.DropDownMenu
                    Return SurfaceFamily.DropDownMenu
                Case ControlKind.DropDownListOverlay
                    Return SurfaceFamily.DropDown
                Case ControlKind.ScrollBar
                    Return SurfaceFamily.ScrollBar
                ' Every declared kind has a Case above, so this branch is reached only by a number
                ' outside 0 to 92, such as CType(93, ControlKind).
                Case Else
                    Return SurfaceFamily.Unknown
            End Select
        End Function

    End Class

End Namespace
