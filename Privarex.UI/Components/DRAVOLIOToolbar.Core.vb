' Builds a horizontal toolbar whose items are text command buttons, split buttons, icon buttons,
' search boxes, separators, spacers and arbitrary child controls, all kept in one
' insertion-ordered entry list. The Add methods build or accept a control, wrap it in a
' ToolbarEntry with width, sizing, alignment and min/max limits, register it as a child and
' request a size refresh. Measurement sums the visible entries for the intrinsic size contract.
' Layout happens during Render: a plan is built from the theme context, the surface is painted,
' then fixed left items, fixed right items and fill items are placed in that order, and items that
' do not fit get empty bounds. Clicks from the buttons the toolbar creates come back through one
' handler that raises ButtonClicked with the entry id.
Imports SkiaSharp

Imports Privarex.UI.Controls
Imports Privarex.UI.Composition
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Layout
Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Icons
Imports System.ComponentModel

Namespace Components
    ''' <summary>
    ''' A toolbar that owns its items: entries added here are disposed by ClearItems and by Dispose,
    ''' and their bounds are rewritten on every paint.
    ''' </summary>
    Public Class DRAVOLIOToolbar
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Factory equivalent to the constructor, for fluent set-up chains.
        ''' </summary>
        Public Shared Function Create() As DRAVOLIOToolbar
            Return New DRAVOLIOToolbar()
        End Function

        ''' <summary>
        ''' Resolved once for the type. If the call throws, the type initializer fails and no
        ''' DRAVOLIOToolbar can be created.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToolbar))

        ''' <summary>
        ''' Every item in insertion order; this order is the left-to-right order within each
        ''' alignment group and the search order for FindEntry and FindIdByControl.
        ''' </summary>
        Private ReadOnly _items As New List(Of ToolbarEntry)()
        ''' <summary>
        ''' Working buckets filled by ApplySmartLayout on each pass; their contents are only
        ''' meaningful during that pass.
        ''' </summary>
        Private ReadOnly _layoutLeftItems As New List(Of ToolbarEntry)()
        Private ReadOnly _layoutRightItems As New List(Of ToolbarEntry)()
        Private ReadOnly _layoutFillItems As New List(Of ToolbarEntry)()

        ''' <summary>
        ''' Receives the bar rectangle in pixels and an empty slot array on each Render.
        ''' </summary>
        Private _layout As DRAVOLIOToolbarLayout
        ''' <summary>
        ''' Most recent plan built by Render.
        ''' </summary>
        Private _lastLayoutPlan As DRAVOLIOToolbarLayoutPlan

        ''' <summary>
        ''' Defaults in dip; ApplyCommandBarDefaultsInternal overwrites all six metrics and the
        ''' material key from a profile.
        ''' </summary>
        Private _horizontalPaddingDip As Single = 10.0F
        Private _verticalInsetDip As Single = 3.0F
        Private _gapDip As Single = 8.0F
        Private _itemHeightDip As Single = 28.0F
        ''' <summary>
        ''' Width given to icon buttons when no positive width is passed.
        ''' </summary>
        Private _defaultButtonWidthDip As Single = 28.0F
        Private _defaultSeparatorWidthDip As Single = 10.0F
        ''' <summary>
        ''' Stored form of SurfaceMaterial, passed unchanged to the surface drawing gateway on each
        ''' paint.
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"


        ''' <summary>
        ''' Gets or sets the toolbar surface material.
        ''' </summary>
        Public Property SurfaceMaterial As String
            Get
                Return _surfaceMaterialKey
            End Get
            Set(value As String)
                ' The compare is made against the normalized key, so setting a value that
                ' normalizes to the current key does nothing and causes no repaint.
                Dim normalized As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
                If String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then Return
                _surfaceMaterialKey = normalized
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Raised for clicks on buttons built by AddCommand, AddSplitCommand and the icon-button
        ''' helpers; controls passed in through AddControl are not hooked.
        ''' </summary>
        Public Event ButtonClicked As EventHandler(Of DRAVOLIOToolbarButtonClickedEventArgs)

        ''' <summary>
        ''' Fluent form of the SurfaceMaterial setter, with the same normalization and change check.
        ''' </summary>
        Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOToolbar
            SurfaceMaterial = materialKey
            Return Me
        End Function

        ''' <summary>
        ''' Hides the base method so chained calls keep returning DRAVOLIOToolbar.
        ''' </summary>
        Public Shadows Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOToolbar
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Adds a text button, with an optional icon, as a fixed-width item. Ids are not checked
        ''' for uniqueness; a second command with the same id adds a second entry, and FindEntry
        ''' then only ever finds the first one.
        ''' </summary>
        Public Function AddCommand(ByVal commandId As String,
                                   ByVal text As String,
                                   Optional ByVal description As String = "",
                                   Optional ByVal iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.None,
                                   Optional ByVal action As Action(Of DRAVOLIOButton) = Nothing,
                                   Optional ByVal intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default,
                                   Optional ByVal widthDip As Single = 0,
                                   Optional ByVal alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left) As DRAVOLIOButton
            ' Ids are trimmed before use, so " save " and "save" are the same id; comparison is
            ' ordinal and case-sensitive.
            Dim id As String = NormalizeCommandBarId(commandId)
            If id.Length = 0 Then
                Throw New ArgumentException("A command id is required.", NameOf(commandId))
            End If

            ' Builds and configures the button first, then works out the item width separately
            ' from the same text and icon.
            Dim button As DRAVOLIOButton = CreateCommandButton(id, text, description, iconKind, action, intent)
            AddCommandButtonToToolbar(id, button, text, iconKind, widthDip, alignment)
            Return button
        End Function

        ''' <summary>
        ''' Adds a split button whose menu is filled by configureMenu and whose main part runs
        ''' primaryAction; it has no icon parameter and is sized in the 108 to 216 dip range.
        ''' </summary>
        Public Function AddSplitCommand(ByVal commandId As String,
                                        ByVal text As String,
                                        ByVal configureMenu As Action(Of DRAVOLIODropDownMenuBuilder),
                                        Optional ByVal description As String = "",
                                        Optional ByVal primaryAction As Action(Of DRAVOLIOSplitButton) = Nothing,
                                        Optional ByVal intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default,
                                        Optional ByVal widthDip As Single = 0,
                                        Optional ByVal alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left) As DRAVOLIOSplitButton
            Dim id As String = NormalizeCommandBarId(commandId)
            If id.Length = 0 Then
                Throw New ArgumentException("A command id is required.", NameOf(commandId))
            End If

            Dim splitButton As DRAVOLIOSplitButton = CreateCommandSplitButton(id, text, description, configureMenu, primaryAction, intent)
            AddSplitCommandButtonToToolbar(id, splitButton, text, widthDip, alignment)
            Return splitButton
        End Function

        ''' <summary>
        ''' Applies the default command-bar profile by writing the fields directly, so the property
        ''' clamps, the item-height resolver and the material normalizer are not run on the profile
        ''' values. Refresh and repaint happen on every call, even when nothing changed.
        ''' </summary>
        Friend Function ApplyCommandBarDefaultsInternal() As DRAVOLIOToolbar
            Dim profile As DRAVOLIOCommandBarPremiumProfile = DRAVOLIOCommandBarPremiumProfile.CreateDefault()
            _horizontalPaddingDip = profile.HorizontalPaddingDip
            _verticalInsetDip = profile.VerticalInsetDip
            _gapDip = profile.GapDip
            _itemHeightDip = profile.ItemHeightDip
            _defaultButtonWidthDip = profile.IconButtonWidthDip
            _defaultSeparatorWidthDip = profile.SeparatorWidthDip
            _surfaceMaterialKey = profile.SurfaceMaterialKey
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.ApplyCommandBarDefaultsInternal")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Unlike AddCommand, a blank id returns Nothing instead of throwing. An existing entry
        ''' whose control is not a DRAVOLIOButton also returns Nothing and is left unchanged. For an
        ''' existing entry the alignment is kept, and the width changes only when widthDip is
        ''' positive.
        ''' </summary>
        Friend Function EnsureCommandButtonInternal(ByVal commandId As String,
                                                    ByVal text As String,
                                                    Optional ByVal description As String = "",
                                                    Optional ByVal iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.None,
                                                    Optional ByVal action As Action(Of DRAVOLIOButton) = Nothing,
                                                    Optional ByVal intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default,
                                                    Optional ByVal widthDip As Single = 0,
                                                    Optional ByVal alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left) As DRAVOLIOButton
            Dim id As String = NormalizeCommandBarId(commandId)
            If id.Length = 0 Then Return Nothing

            ' Only the first entry with this id is looked at; if it holds a split button, search
            ' box or spacer, the method returns Nothing without touching it.
            Dim existingEntry As ToolbarEntry = FindEntry(id)
            If existingEntry IsNot Nothing Then
                Dim existingButton As DRAVOLIOButton = TryCast(existingEntry.Control, DRAVOLIOButton)
                If existingButton Is Nothing Then Return Nothing
                ' Reconfiguring resets text, tooltip, intent, preferred size and icon, but an
                ' action of Nothing keeps the button's earlier command.
                ConfigureCommandButton(existingButton, id, text, description, iconKind, action, intent)
                ' The entry width is left as it was unless a positive width is given; for example
                ' widthDip 50 becomes 72 and widthDip 120 stays 120.
                If widthDip > 0 Then
                    existingEntry.WidthDip = Math.Max(widthDip, 72.0F)
                End If
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.EnsureCommandButtonInternal")
                InvalidateVisual()
                Return existingButton
            End If

            ' No entry yet, so this goes through the public path, which for a non-blank id cannot
            ' throw on the id check.
            Return AddCommand(id, text, description, iconKind, action, intent, widthDip, alignment)
        End Function

        ''' <summary>
        ''' Blank input trims to the empty id, which separators and spacers added without an id also
        ''' carry, so a blank lookup can match one of those.
        ''' </summary>
        Friend Function HasCommandItemInternal(ByVal commandId As String) As Boolean
            Return FindEntry(NormalizeCommandBarId(commandId)) IsNot Nothing
        End Function

        Private Function CreateCommandButton(ByVal commandId As String,
                                             ByVal text As String,
                                             ByVal description As String,
                                             ByVal iconKind As DRAVOLIOIconKind,
                                             ByVal action As Action(Of DRAVOLIOButton),
                                             ByVal intent As DRAVOLIOButtonIntent) As DRAVOLIOButton
            ' The label passed to the constructor falls back to the trimmed id when text is blank;
            ' Name becomes "Toolbar_" plus the id.
            Dim button As New DRAVOLIOButton(ResolveCommandText(commandId, text)) With {
                .Name = SafeName(commandId)
            }
            ConfigureCommandButton(button, commandId, text, description, iconKind, action, intent)
            ' Routes the click to the shared handler that turns it into ButtonClicked; ClearItems
            ' removes this handler.
            AddHandler button.Click, AddressOf OnInternalButtonClick
            Return button
        End Function

        Private Function CreateCommandSplitButton(ByVal commandId As String,
                                                  ByVal text As String,
                                                  ByVal description As String,
                                                  ByVal configureMenu As Action(Of DRAVOLIODropDownMenuBuilder),
                                                  ByVal action As Action(Of DRAVOLIOSplitButton),
                                                  ByVal intent As DRAVOLIOButtonIntent) As DRAVOLIOSplitButton
            Dim button As New DRAVOLIOSplitButton(ResolveCommandText(commandId, text)) With {
                .Name = SafeName(commandId)
            }
            ConfigureCommandSplitButton(button, commandId, text, description, configureMenu, action, intent)
            AddHandler button.Click, AddressOf OnInternalButtonClick
            Return button
        End Function

        ''' <summary>
        ''' Shared by creation and by EnsureCommandButtonInternal, so all text-button settings made
        ''' here are reapplied on each ensure call.
        ''' </summary>
        Private Sub ConfigureCommandButton(ByVal button As DRAVOLIOButton,
                                           ByVal commandId As String,
                                           ByVal text As String,
                                           ByVal description As String,
                                           ByVal iconKind As DRAVOLIOIconKind,
                                           ByVal action As Action(Of DRAVOLIOButton),
                                           ByVal intent As DRAVOLIOButtonIntent)
            If button Is Nothing Then Return
            ' Text is resolved first because the tooltip and the preferred width are both computed
            ' from the final button text.
            button.Text = ResolveCommandText(commandId, text)
            button.Tooltip = ResolveCommandTooltip(description, button.Text)
            button.Intent = intent
            button.Personality = DRAVOLIOButtonPersonality.DRAVOLIO
            ' The 72 dip minimum matches the lower bound used by ResolveCommandButtonWidthDip and
            ' by the entry limits in AddCommandButtonToToolbar.
            button.WithMinSize(72.0F, 30.0F)
            button.WithPreferredSize(ResolveCommandButtonWidthDip(button.Text, iconKind), 34.0F)
            If action IsNot Nothing Then
                button.Command = action
            End If
            ' Runs last and also clears an earlier icon when iconKind is None.
            ApplyCommandIcon(button, iconKind)
        End Sub

        Private Sub AddCommandButtonToToolbar(ByVal commandId As String,
                                              ByVal button As DRAVOLIOButton,
                                              ByVal text As String,
                                              ByVal iconKind As DRAVOLIOIconKind,
                                              ByVal widthDip As Single,
                                              ByVal alignment As DRAVOLIOToolbarItemAlignment)
            ' A caller width is raised to at least 72 dip but not capped; otherwise the estimate
            ' from label and icon is used, which already lies between 72 and 180.
            Dim itemWidth As Single =
                If(
                    widthDip > 0,
                    Math.Max(widthDip, 72.0F),
                    ResolveCommandButtonWidthDip(ResolveCommandText(commandId, text), iconKind))
            ' The 72 to 180 limits are stored on the entry, but a Fixed entry is placed with its
            ' WidthDip, so the limits matter only if the item is later switched to Fill sizing.
            AddControlInternal(commandId, button, itemWidth, DRAVOLIOToolbarItemKind.Control, DRAVOLIOToolbarItemSizing.Fixed, alignment, 72.0F, 180.0F)
        End Sub

        Private Sub ConfigureCommandSplitButton(ByVal button As DRAVOLIOSplitButton,
                                                ByVal commandId As String,
                                                ByVal text As String,
                                                ByVal description As String,
                                                ByVal configureMenu As Action(Of DRAVOLIODropDownMenuBuilder),
                                                ByVal action As Action(Of DRAVOLIOSplitButton),
                                                ByVal intent As DRAVOLIOButtonIntent)
            If button Is Nothing Then
                Return
            End If

            button.Text = ResolveCommandText(commandId, text)
            button.Tooltip = ResolveCommandTooltip(description, button.Text)
            button.Intent = intent
            ' The menu is set through the split button's own builder on every configure call.
            button.WithMenu(configureMenu)
            If action IsNot Nothing Then
                button.MainCommand = action
            End If
        End Sub

        Private Sub AddSplitCommandButtonToToolbar(ByVal commandId As String,
                                                   ByVal button As DRAVOLIOSplitButton,
                                                   ByVal text As String,
                                                   ByVal widthDip As Single,
                                                   ByVal alignment As DRAVOLIOToolbarItemAlignment)
            ' Without a caller width the estimate adds 36 dip for the drop-down part and clamps to
            ' 108..216. For example "Export" gives 28 + 6 × 7.2 = 71.2, raised to 72, plus 36 is
            ' 108; "Export selected" gives 28 + 108 = 136, plus 36 is 172.
            Dim itemWidth As Single =
                If(
                    widthDip > 0,
                    Math.Max(widthDip, 108.0F),
                    Math.Min(216.0F, Math.Max(108.0F, ResolveCommandButtonWidthDip(ResolveCommandText(commandId, text), DRAVOLIOIconKind.None) + 36.0F)))
            AddControlInternal(commandId, button, itemWidth, DRAVOLIOToolbarItemKind.Control, DRAVOLIOToolbarItemSizing.Fixed, alignment, 108.0F, 216.0F)
        End Sub

        ''' <summary>
        ''' Shared because it only touches the passed button; Nothing is ignored.
        ''' </summary>
        Private Shared Sub ApplyCommandIcon(ByVal button As DRAVOLIOButton, ByVal iconKind As DRAVOLIOIconKind)
            If button Is Nothing Then
                Return
            End If
            If iconKind = DRAVOLIOIconKind.None Then
                button.ClearIcon()
                Return
            End If

            button.WithIconPlacement(DRAVOLIOButtonIconPlacement.Left)
            ' The lambda captures iconKind, so the icon is painted at draw time in outline style
            ' with whatever color, bounds and dpi the button supplies.
            button.WithIcon(
                Sub(canvas As SKCanvas, bounds As SKRect, dpi As Single, color As SKColor)
                    Privarex.UI.Icons.DRAVOLIOIconPainter.Draw(canvas, bounds, dpi, iconKind, color, DRAVOLIOIconStyle.Outline, Nothing)
                End Sub,
                Nothing
            )
        End Sub

        ''' <summary>
        ''' Estimates width from character count rather than measured text: 7.2 dip per character,
        ''' 28 dip of padding and 22 dip for an icon, clamped to 72..180. "Save" with an icon gives
        ''' 28 + 28.8 + 22 = 78.8; "Open" without one gives 56.8, raised to 72; a 30-character label
        ''' gives 244, capped at 180.
        ''' </summary>
        Private Shared Function ResolveCommandButtonWidthDip(ByVal text As String, ByVal iconKind As DRAVOLIOIconKind) As Single
            Dim label As String = If(text, String.Empty).Trim()
            ' Math.Max cannot change a non-negative length; the trimmed label length is used
            ' directly.
            Dim labelWidth As Single = Math.Max(0, label.Length) * 7.2F
            Dim iconWidth As Single = If(iconKind = DRAVOLIOIconKind.None, 0.0F, 22.0F)
            Dim minimumWidth As Single = 28.0F + labelWidth + iconWidth
            Return Math.Min(180.0F, Math.Max(72.0F, minimumWidth))
        End Function

        ''' <summary>
        ''' Blank or Nothing text falls back to the trimmed id, so a command always has a visible
        ''' label when its id is non-blank.
        ''' </summary>
        Private Shared Function ResolveCommandText(ByVal commandId As String, ByVal text As String) As String
            Dim normalizedText As String = If(text, String.Empty).Trim()
            Return If(normalizedText.Length > 0, normalizedText, NormalizeCommandBarId(commandId))
        End Function

        ''' <summary>
        ''' The tooltip repeats the button text when no description is given.
        ''' </summary>
        Private Shared Function ResolveCommandTooltip(ByVal description As String, ByVal fallbackText As String) As String
            Dim normalizedDescription As String = If(description, String.Empty).Trim()
            Return If(normalizedDescription.Length > 0, normalizedDescription, If(fallbackText, String.Empty).Trim())
        End Function

        Private Shared Function NormalizeCommandBarId(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Built from a fresh default profile, not from the toolbar's current metrics, so later
        ''' changes to padding, gap or height are not reflected in the manifest.
        ''' </summary>
        Friend Function CreateCommandBarPremiumReadinessManifestInternal() As DRAVOLIOCommandBarPremiumReadinessManifest
            Return DRAVOLIOCommandBarPremiumReadinessManifest.CreateDefault(DRAVOLIOCommandBarPremiumProfile.CreateDefault())
        End Function

        ''' <summary>
        ''' A sender that is not a DRAVOLIOControlBase produces an event with a Nothing control and an
        ''' empty id.
        ''' </summary>
        Private Sub OnInternalButtonClick(sender As Object, e As EventArgs)
            ' The id comes from a reference lookup in _items, so a control that is no longer in
            ' the list yields an empty id.
            Dim clickedControl As DRAVOLIOControlBase = TryCast(sender, DRAVOLIOControlBase)
            Dim itemId As String = FindIdByControl(clickedControl)
            RaiseEvent ButtonClicked(Me, New DRAVOLIOToolbarButtonClickedEventArgs(itemId, clickedControl))
        End Sub

        ''' <summary>
        ''' Linear search in insertion order; Nothing is treated as the empty id and the first
        ''' ordinal match wins.
        ''' </summary>
        Private Function FindEntry(id As String) As ToolbarEntry
            Dim safeId As String = If(id, String.Empty)
            For Each entry As ToolbarEntry In _items
                If entry IsNot Nothing AndAlso String.Equals(entry.Id, safeId, StringComparison.Ordinal) Then
                    Return entry
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' One-to-one mapping; any tool kind not listed yields None, which gives a GlyphButton with
        ''' no icon kind.
        ''' </summary>
        Private Shared Function MapToolKindToIconKind(ByVal toolKind As DRAVOLIOToolbarToolKind) As DRAVOLIOIconKind
            Select Case toolKind
                Case DRAVOLIOToolbarToolKind.Back : Return DRAVOLIOIconKind.Back
                Case DRAVOLIOToolbarToolKind.Forward : Return DRAVOLIOIconKind.Forward
                Case DRAVOLIOToolbarToolKind.Up : Return DRAVOLIOIconKind.Up
                Case DRAVOLIOToolbarToolKind.Home : Return DRAVOLIOIconKind.Home
                Case DRAVOLIOToolbarToolKind.Refresh : Return DRAVOLIOIconKind.Refresh
                Case DRAVOLIOToolbarToolKind.StopAction : Return DRAVOLIOIconKind.Stopaction
                Case DRAVOLIOToolbarToolKind.Search : Return DRAVOLIOIconKind.Search
                Case DRAVOLIOToolbarToolKind.Filter : Return DRAVOLIOIconKind.Filter
                Case DRAVOLIOToolbarToolKind.Sort : Return DRAVOLIOIconKind.Sort
                Case DRAVOLIOToolbarToolKind.More : Return DRAVOLIOIconKind.More
                Case DRAVOLIOToolbarToolKind.Settings : Return DRAVOLIOIconKind.Settings
                Case DRAVOLIOToolbarToolKind.NewFolder : Return DRAVOLIOIconKind.NewFolder
                Case DRAVOLIOToolbarToolKind.OpenFolder : Return DRAVOLIOIconKind.OpenFolder
                Case DRAVOLIOToolbarToolKind.Save : Return DRAVOLIOIconKind.Save
                Case DRAVOLIOToolbarToolKind.SaveAs : Return DRAVOLIOIconKind.SaveAs
                Case DRAVOLIOToolbarToolKind.Upload : Return DRAVOLIOIconKind.Upload
                Case DRAVOLIOToolbarToolKind.Export : Return DRAVOLIOIconKind.Export
                Case DRAVOLIOToolbarToolKind.Edit : Return DRAVOLIOIconKind.Edit
                Case DRAVOLIOToolbarToolKind.Rename : Return DRAVOLIOIconKind.Rename
                Case DRAVOLIOToolbarToolKind.Delete : Return DRAVOLIOIconKind.Delete
                Case DRAVOLIOToolbarToolKind.Copy : Return DRAVOLIOIconKind.Copy
                Case DRAVOLIOToolbarToolKind.Cut : Return DRAVOLIOIconKind.Cut
                Case DRAVOLIOToolbarToolKind.Paste : Return DRAVOLIOIconKind.Paste
                Case DRAVOLIOToolbarToolKind.Check : Return DRAVOLIOIconKind.Check
                Case DRAVOLIOToolbarToolKind.Clear : Return DRAVOLIOIconKind.Clear
                Case DRAVOLIOToolbarToolKind.GridView : Return DRAVOLIOIconKind.GridView
                Case DRAVOLIOToolbarToolKind.ListView : Return DRAVOLIOIconKind.ListView
                Case DRAVOLIOToolbarToolKind.DetailsView : Return DRAVOLIOIconKind.DetailsView
                Case Else : Return DRAVOLIOIconKind.None
            End Select
        End Function

        ''' <summary>
        ''' Central insertion point for every item. Negative widths and limits become 0, and a
        ''' maximum of 0 means no upper bound. When both limits are set and the minimum exceeds the
        ''' maximum, the minimum is lowered to the maximum.
        ''' </summary>
        Private Sub AddControlInternal(ByVal id As String, ByVal control As DRAVOLIOControlBase, ByVal widthDip As Single, Optional ByVal kind As DRAVOLIOToolbarItemKind = DRAVOLIOToolbarItemKind.Control, Optional ByVal sizing As DRAVOLIOToolbarItemSizing = DRAVOLIOToolbarItemSizing.Fixed, Optional ByVal alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left, Optional ByVal minWidthDip As Single = 0, Optional ByVal maxWidthDip As Single = 0)
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            minWidthDip = Math.Max(0, minWidthDip)
            maxWidthDip = Math.Max(0, maxWidthDip)
            If maxWidthDip > 0 AndAlso minWidthDip > maxWidthDip Then
                minWidthDip = maxWidthDip
            End If

            Dim entry As New ToolbarEntry With {
                .Id = If(id, String.Empty),
                .Kind = kind,
                .Control = control,
                .WidthDip = Math.Max(0, widthDip),
                .Sizing = sizing,
                .Alignment = alignment,
                .MinWidthDip = minWidthDip,
                .MaxWidthDip = maxWidthDip
            }
            ' Appending fixes the item's position: layout walks _items in this order.
            _items.Add(entry)
            ' The control becomes a child before layout is requested, so the next measure and
            ' paint include it.
            RegisterChild(control)
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.AddControlInternal")
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Reference comparison, so two entries holding the same control resolve to the first one's
        ''' id; no match returns an empty string.
        ''' </summary>
        Private Function FindIdByControl(ByVal control As DRAVOLIOControlBase) As String
            For Each entry As ToolbarEntry In _items
                If entry IsNot Nothing AndAlso ReferenceEquals(entry.Control, control) Then
                    Return entry.Id
                End If
            Next
            Return String.Empty
        End Function

        ''' <summary>
        ''' Builds control names only; it does not make ids unique, so two items with the same id
        ''' share a Name.
        ''' </summary>
        Private Shared Function SafeName(ByVal id As String) As String
            If String.IsNullOrWhiteSpace(id) Then Return "ToolbarItem"
            Return "Toolbar_" & id.Trim()
        End Function

        ''' <summary>
        ''' Same as AddIconButtonInternal with the tool kind mapped to an icon and the style fixed
        ''' to outline.
        ''' </summary>
        Friend Function AddToolButton(ByVal id As String, ByVal toolKind As DRAVOLIOToolbarToolKind, Optional ByVal widthDip As Single = 0, Optional ByVal alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left) As Privarex.UI.Controls.GlyphButton
            Return AddIconButtonInternal(id, MapToolKindToIconKind(toolKind), widthDip, alignment, DRAVOLIOIconStyle.Outline)
        End Function

        ''' <summary>
        ''' Icon buttons get no min or max limits and, without a positive width, take
        ''' _defaultButtonWidthDip (28 dip unless the profile changed it).
        ''' </summary>
        Friend Function AddIconButtonInternal(ByVal id As String, ByVal iconKind As DRAVOLIOIconKind, Optional ByVal widthDip As Single = 0, Optional ByVal alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left, Optional ByVal iconStyle As DRAVOLIOIconStyle = DRAVOLIOIconStyle.Outline) As Privarex.UI.Controls.GlyphButton
            Dim button As New Privarex.UI.Controls.GlyphButton() With {
                .Name = SafeName(id),
                .IconKind = iconKind,
                .IconStyle = iconStyle,
                .Intent = Privarex.UI.Controls.GlyphButtonIntent.Toolbar
            }
            AddHandler button.Click, AddressOf OnInternalButtonClick
            AddControlInternal(id, button, If(widthDip > 0, widthDip, _defaultButtonWidthDip), DRAVOLIOToolbarItemKind.Control, DRAVOLIOToolbarItemSizing.Fixed, alignment, 0, 0)
            Return button
        End Function

        ''' <summary>
        ''' For Fixed sizing the width is raised to the minimum: the defaults give max(90, 180) =
        ''' 180, and widthDip 60 becomes 90. Any other sizing zeroes the width so the search box
        ''' takes a share of the fill pool, still clamped by its min and max.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public Function AddSearchBox(ByVal id As String, Optional ByVal placeholder As String = "Search...", Optional ByVal widthDip As Single = 180.0F, Optional ByVal sizing As DRAVOLIOToolbarItemSizing = DRAVOLIOToolbarItemSizing.Fixed, Optional ByVal alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left, Optional ByVal minWidthDip As Single = 90.0F, Optional ByVal maxWidthDip As Single = 0) As DRAVOLIOSearchTextBox
            Dim textBox As New DRAVOLIOSearchTextBox() With {
                .Name = SafeName(id),
                .Placeholder = If(placeholder, String.Empty)
            }
            If sizing = DRAVOLIOToolbarItemSizing.Fixed Then
                widthDip = Math.Max(minWidthDip, widthDip)
            Else
                widthDip = 0
            End If
            AddControlInternal(id, textBox, widthDip, DRAVOLIOToolbarItemKind.Control, sizing, alignment, minWidthDip, maxWidthDip)
            Return textBox
        End Function

        ''' <summary>
        ''' The entry keeps the id exactly as passed, so separators added without an id all carry
        ''' the empty id, while their Names use "Separator" in place of it.
        ''' </summary>
        Public Function AddSeparator(Optional ByVal id As String = "", Optional ByVal alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left) As DRAVOLIOToolbarSeparator
            Dim separator As New DRAVOLIOToolbarSeparator() With {
                .Name = SafeName(If(String.IsNullOrWhiteSpace(id), "Separator", id))
            }
            ' The width comes from _defaultSeparatorWidthDip at the moment of adding; later
            ' profile changes do not resize existing separators.
            AddControlInternal(id, separator, _defaultSeparatorWidthDip, DRAVOLIOToolbarItemKind.Separator, DRAVOLIOToolbarItemSizing.Fixed, alignment, 0, 0)
            Return separator
        End Function

        ''' <summary>
        ''' A fixed gap item; a width that scales to 1 pixel or less gets empty bounds during layout
        ''' instead of taking space.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public Function AddSpacer(Optional ByVal id As String = "", Optional ByVal widthDip As Single = 8.0F, Optional ByVal alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left) As DRAVOLIOToolbarSpacer
            Dim spacer As New DRAVOLIOToolbarSpacer() With {
                .Name = SafeName(If(String.IsNullOrWhiteSpace(id), "Spacer", id))
            }
            AddControlInternal(id, spacer, Math.Max(0, widthDip), DRAVOLIOToolbarItemKind.Control, DRAVOLIOToolbarItemSizing.Fixed, alignment, 0, 0)
            Return spacer
        End Function

        ''' <summary>
        ''' A Fill item that shares the leftover width equally with every other Fill item, within
        ''' its own min and max.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public Function AddFlexibleSpacer(Optional ByVal id As String = "", Optional ByVal alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left, Optional ByVal minWidthDip As Single = 0, Optional ByVal maxWidthDip As Single = 0) As DRAVOLIOToolbarSpacer
            Dim spacer As New DRAVOLIOToolbarSpacer() With {
                .Name = SafeName(If(String.IsNullOrWhiteSpace(id), "FlexibleSpacer", id))
            }
            AddControlInternal(id, spacer, 0, DRAVOLIOToolbarItemKind.FlexibleSpace, DRAVOLIOToolbarItemSizing.Fill, alignment, minWidthDip, maxWidthDip)
            Return spacer
        End Function

        ''' <summary>
        ''' Fixed items must have a positive width; Fill items have their width zeroed because fill
        ''' width comes from the pool at layout time.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public Sub AddControl(ByVal id As String, ByVal control As DRAVOLIOControlBase, ByVal widthDip As Single, Optional ByVal sizing As DRAVOLIOToolbarItemSizing = DRAVOLIOToolbarItemSizing.Fixed, Optional ByVal alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left, Optional ByVal minWidthDip As Single = 0, Optional ByVal maxWidthDip As Single = 0)
            If sizing = DRAVOLIOToolbarItemSizing.Fixed AndAlso widthDip <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(widthDip))
            If sizing = DRAVOLIOToolbarItemSizing.Fill Then widthDip = 0
            AddControlInternal(id, control, widthDip, DRAVOLIOToolbarItemKind.Control, sizing, alignment, minWidthDip, maxWidthDip)
        End Sub

        ''' <summary>
        ''' Alignment is passed as Left but has no effect, because layout ignores alignment for Fill
        ''' items.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public Sub AddFillControl(ByVal id As String, ByVal control As DRAVOLIOControlBase, Optional ByVal minWidthDip As Single = 0, Optional ByVal maxWidthDip As Single = 0)
            AddControlInternal(id, control, 0, DRAVOLIOToolbarItemKind.Control, DRAVOLIOToolbarItemSizing.Fill, DRAVOLIOToolbarItemAlignment.Left, minWidthDip, maxWidthDip)
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetItemWidth(ByVal id As String, ByVal widthDip As Single)
            Dim entry As ToolbarEntry = FindEntry(id)
            If entry IsNot Nothing Then
                entry.WidthDip = Math.Max(0, widthDip)
                entry.Sizing = DRAVOLIOToolbarItemSizing.Fixed
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.SetItemWidth")
                InvalidateVisual()
            End If
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetItemMinWidth(ByVal id As String, ByVal minWidthDip As Single)
            Dim entry As ToolbarEntry = FindEntry(id)
            If entry IsNot Nothing Then
                entry.MinWidthDip = Math.Max(0, minWidthDip)
                If entry.MaxWidthDip > 0 AndAlso entry.MinWidthDip > entry.MaxWidthDip Then
                    entry.MaxWidthDip = entry.MinWidthDip
                End If
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.SetItemMinWidth")
                InvalidateVisual()
            End If
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetItemMaxWidth(ByVal id As String, ByVal maxWidthDip As Single)
            Dim entry As ToolbarEntry = FindEntry(id)
            If entry IsNot Nothing Then
                entry.MaxWidthDip = Math.Max(0, maxWidthDip)
                If entry.MaxWidthDip > 0 AndAlso entry.MinWidthDip > entry.MaxWidthDip Then
                    entry.MinWidthDip = entry.MaxWidthDip
                End If
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.SetItemMaxWidth")
                InvalidateVisual()
            End If
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetItemSizing(ByVal id As String, ByVal sizing As DRAVOLIOToolbarItemSizing, Optional ByVal widthDip As Single = 0)
            Dim entry As ToolbarEntry = FindEntry(id)
            If entry IsNot Nothing Then
                entry.Sizing = sizing
                entry.WidthDip = If(sizing = DRAVOLIOToolbarItemSizing.Fixed, Math.Max(0, widthDip), 0)
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.SetItemSizing")
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Detaches the click handler for each of the three button types the toolbar creates,
        ''' unregisters and disposes every control, then empties the list. Controls passed in
        ''' through AddControl are disposed too.
        ''' </summary>
        Public Sub ClearItems()
            For Each entry As ToolbarEntry In _items
                If entry IsNot Nothing AndAlso entry.Control IsNot Nothing Then
                    Dim clickableButton As GlyphButton = TryCast(entry.Control, GlyphButton)
                    If clickableButton IsNot Nothing Then
                        RemoveHandler clickableButton.Click, AddressOf OnInternalButtonClick
                    End If
                    Dim commandButton As DRAVOLIOButton = TryCast(entry.Control, DRAVOLIOButton)
                    If commandButton IsNot Nothing Then
                        RemoveHandler commandButton.Click, AddressOf OnInternalButtonClick
                    End If
                    Dim commandSplitButton As DRAVOLIOSplitButton = TryCast(entry.Control, DRAVOLIOSplitButton)
                    If commandSplitButton IsNot Nothing Then
                        RemoveHandler commandSplitButton.Click, AddressOf OnInternalButtonClick
                    End If
                    UnregisterChild(entry.Control)
                    ' A failure while disposing one control is swallowed as recoverable so the
                    ' remaining items are still detached and disposed.
                    Try
                        entry.Control.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowRecoverable(
                            ex,
                            Nothing,
                            NameOf(ClearItems),
                            "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Reusable\Toolbar\DRAVOLIOToolbar.Items.vb",
                            290)
                    End Try
                End If
            Next
            ' The list is cleared only after the loop, since it is being enumerated above.
            _items.Clear()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.ClearItems")
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Converts SkiaSharp's edge form (left, top, right, bottom) to the origin-and-size
        ''' overload.
        ''' </summary>
        Friend Sub SetBounds(ByVal bounds As SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        Friend Sub SetBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
            ' Negative sizes collapse to a zero-width or zero-height rectangle at (x, y) instead
            ' of flipping the edges.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0, width), y + Math.Max(0, height)))
        End Sub

        Friend Function WithBounds(ByVal bounds As SKRect) As DRAVOLIOToolbar
            SetBounds(bounds)
            Return Me
        End Function

        Friend Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOToolbar
            SetBounds(x, y, width, height)
            Return Me
        End Function

        ''' <summary>
        ''' The With helpers assign through the properties, so the same clamps, change checks and
        ''' refresh requests apply.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithHorizontalPadding(ByVal value As Single) As DRAVOLIOToolbar
            HorizontalPaddingDip = value
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithVerticalInset(ByVal value As Single) As DRAVOLIOToolbar
            VerticalInsetDip = value
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithGap(ByVal value As Single) As DRAVOLIOToolbar
            GapDip = value
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithItemHeight(ByVal value As Single) As DRAVOLIOToolbar
            ItemHeightDip = value
            Return Me
        End Function

        ''' <summary>
        ''' Space between the bar edge and the first or last item; negatives become 0 and an
        ''' unchanged value causes no refresh.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property HorizontalPaddingDip As Single
            Get
                Return _horizontalPaddingDip
            End Get
            Set(value As Single)
                value = Math.Max(0.0F, value)
                If _horizontalPaddingDip <> value Then
                    _horizontalPaddingDip = value
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.HorizontalPaddingDip")
                    InvalidateVisual()
                End If
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property VerticalInsetDip As Single
            Get
                Return _verticalInsetDip
            End Get
            Set(value As Single)
                value = Math.Max(0.0F, value)
                If _verticalInsetDip <> value Then
                    _verticalInsetDip = value
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.VerticalInsetDip")
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Space between neighbouring visible items; layout uses the plan's pixel value of the gap.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property GapDip As Single
            Get
                Return _gapDip
            End Get
            Set(value As Single)
                value = Math.Max(0.0F, value)
                If _gapDip <> value Then
                    _gapDip = value
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.GapDip")
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other metrics, values pass through ResolveToolbarItemHeight rather than a
        ''' plain clamp at 0.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property ItemHeightDip As Single
            Get
                Return _itemHeightDip
            End Get
            Set(value As Single)
                value = DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarItemHeight(value)
                If _itemHeightDip <> value Then
                    _itemHeightDip = value
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.ItemHeightDip")
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each call runs a full measure over the items using the toolbar's own SizeIntent.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Preferred size counts every visible item, fixed items by WidthDip and fill items by
        ''' MinWidthDip; the minimum size uses only fill minimums, padding, inset and height. Fixed
        ''' items are therefore not part of the minimum, and the bar can be laid out narrower than
        ''' them, in which case layout drops the items that do not fit.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            context = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)

            Dim itemCount As Integer = 0
            Dim fixedWidth As Single = 0
            Dim minimumFillWidth As Single = 0
            Dim hasFillItems As Boolean = False

            For Each entry As ToolbarEntry In _items
                ' Hidden items and entries without a control are excluded here and in layout
                ' alike.
                If Not IsEntryVisible(entry) Then Continue For
                itemCount += 1
                If entry.Sizing = DRAVOLIOToolbarItemSizing.Fill Then
                    hasFillItems = True
                    minimumFillWidth += Math.Max(0.0F, entry.MinWidthDip)
                Else
                    fixedWidth += Math.Max(0.0F, entry.WidthDip)
                End If
            Next

            Dim preferred As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarDesiredSize(
                itemCount,
                fixedWidth,
                minimumFillWidth,
                _horizontalPaddingDip,
                _verticalInsetDip,
                _gapDip,
                _itemHeightDip,
                _defaultButtonWidthDip)
            Dim minimumSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarMinimumSize(
                minimumFillWidth,
                _horizontalPaddingDip,
                _verticalInsetDip,
                _itemHeightDip)
            ' There is no maximum: the upper bound is positive infinity in both directions.
            Return DRAVOLIOSizeResolver.FromMeasured(
                preferred,
                minimumSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                context,
                hasFillItems,
                False,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateToolbarContentInset(_horizontalPaddingDip, _verticalInsetDip),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' A missing measure context falls back to the default size context.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Children are disposed only on explicit disposal, before the base class releases its own
        ''' state.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ClearItems()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Layout happens here, inside the paint: each render builds a fresh plan, paints the
        ''' surface and then rewrites every item's bounds. When canvas or context is missing, or the
        ''' bounds are 1 pixel or less, nothing is drawn and the items keep their previous bounds.
        ''' </summary>
        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim plan As DRAVOLIOToolbarLayoutPlan = DRAVOLIOToolbarLayoutPlan.Create(ctx, pixelBounds, SizeIntent, _horizontalPaddingDip, _verticalInsetDip, _gapDip, _itemHeightDip)
            _lastLayoutPlan = plan
            Dim dpi As Single = plan.Dpi
            Dim usesSlotContentRect As Boolean = False

            ' The surface is drawn before any child bounds change, using the stored material key
            ' and the plan's corner radius.
            DRAVOLIOSurfaceMaterialComponentGateway.TryDrawToolbarSurface(canvas, ctx, pixelBounds, _surfaceMaterialKey, dpi, plan.CornerRadiusPx, 1.0F, 3, 2, DRAVOLIOSurfaceFrameStrength.Level3, True)

            ' usesSlotContentRect is set by the call and then tells ApplySmartLayout whether
            ' padding and inset still need subtracting.
            _layout.BarRectPx = PixelSnap.SnapRectHalf(ResolveToolbarLayoutRectPx(pixelBounds, dpi, usesSlotContentRect))
            _layout.Slots = System.Array.Empty(Of DRAVOLIOToolbarLayoutSlot)()
            ApplySmartLayout(plan, usesSlotContentRect)
        End Sub

        ''' <summary>
        ''' Prefers the content bounds from the layout slot, converted from logical units to pixels;
        ''' for example (4, 2, 204, 38) at dpi 1.5 becomes (6, 3, 306, 57). A non-positive dpi or
        ''' content bounds of 1 unit or less fall back to the full pixel bounds.
        ''' </summary>
        Private Function ResolveToolbarLayoutRectPx(ByVal pixelBounds As SKRect, ByVal dpi As Single, ByRef usesSlotContentRect As Boolean) As SKRect
            usesSlotContentRect = False
            If dpi <= 0 Then Return pixelBounds

            Dim slotContentBounds As SKRect = GetLayoutContentBoundsLogicalInternal()
            If slotContentBounds.IsEmpty OrElse slotContentBounds.Width <= 1.0F OrElse slotContentBounds.Height <= 1.0F Then
                Return pixelBounds
            End If

            usesSlotContentRect = True
            Return New SKRect(
                slotContentBounds.Left * dpi,
                slotContentBounds.Top * dpi,
                slotContentBounds.Right * dpi,
                slotContentBounds.Bottom * dpi)
        End Function

        Private Sub ClearLayoutItemBuckets()
            _layoutLeftItems.Clear()
            _layoutRightItems.Clear()
            _layoutFillItems.Clear()
        End Sub

        ''' <summary>
        ''' Places items in three passes over the bar: fixed left items from the left edge, fixed
        ''' right items from the right edge, then fill items in the space after the left items. An
        ''' item that would cross the current opposite limit gets empty bounds, and placement
        ''' continues with later items, so a narrower item after a dropped one can still appear.
        ''' </summary>
        Private Sub ApplySmartLayout(ByVal plan As DRAVOLIOToolbarLayoutPlan, ByVal layoutRectIsSlotContent As Boolean)
            If plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            If dpi <= 0 Then Return
            Dim metricDpi As Single = plan.MetricDpi
            ClearLayoutItemBuckets()
            ' Every control starts with empty bounds, so items skipped below for visibility, width
            ' or overflow never keep bounds from an earlier paint.
            For Each entry As ToolbarEntry In _items
                If entry IsNot Nothing AndAlso entry.Control IsNot Nothing Then
                    entry.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                End If
            Next

            If _items.Count = 0 OrElse _layout.BarRectPx.Width <= 1.0F OrElse _layout.BarRectPx.Height <= 1.0F Then Return

            ' Padding and inset are not applied again when the rect came from the slot content
            ' bounds.
            Dim horizontalPadding As Single = If(layoutRectIsSlotContent, 0.0F, plan.HorizontalPaddingPx)
            Dim verticalInset As Single = If(layoutRectIsSlotContent, 0.0F, plan.VerticalInsetPx)
            Dim contentWidth As Single = _layout.BarRectPx.Width - horizontalPadding * 2.0F
            If contentWidth <= 1.0F Then Return

            Dim leftItems As List(Of ToolbarEntry) = _layoutLeftItems
            Dim rightItems As List(Of ToolbarEntry) = _layoutRightItems
            Dim fillItems As List(Of ToolbarEntry) = _layoutFillItems
            ' Fill items go to their own bucket whatever their alignment; only fixed items are
            ' split into left and right by Alignment.
            For Each entry As ToolbarEntry In _items
                If Not IsEntryVisible(entry) Then Continue For
                If entry.Sizing = DRAVOLIOToolbarItemSizing.Fill Then
                    fillItems.Add(entry)
                Else
                    If entry.Alignment = DRAVOLIOToolbarItemAlignment.Right Then
                        rightItems.Add(entry)
                    Else
                        leftItems.Add(entry)
                    End If
                End If
            Next

            ' Fixed widths are scaled from dip by metricDpi, not by dpi.
            Dim fixedLeftWidth As Single = SumFixedWidthPx(leftItems, metricDpi)
            Dim fixedRightWidth As Single = SumFixedWidthPx(rightItems, metricDpi)
            Dim visibleSlotCount As Integer = leftItems.Count + rightItems.Count + fillItems.Count
            If visibleSlotCount = 0 Then Return
            ' One gap between each pair of visible slots. Example: content width 370 px, fixed
            ' left 100, fixed right 60 and four slots with a 12 px gap give a pool of 370 − 100 −
            ' 60 − 36 = 174, split into 87 px for each of two fill items; a negative pool becomes
            ' 0.
            Dim totalGap As Single = Math.Max(0, visibleSlotCount - 1) * plan.GapPx
            Dim fillWidthPool As Single = contentWidth - fixedLeftWidth - fixedRightWidth - totalGap
            If fillWidthPool < 0 Then fillWidthPool = 0
            Dim fillWidth As Single = If(fillItems.Count > 0, fillWidthPool / fillItems.Count, 0)
            ' Centers the item vertically; with a bar 48 px high, an inset of 4.5 px and an item
            ' height of 42 px, the height becomes min(42, 39) = 39 and the item starts 4.5 px
            ' below the bar top.
            Dim itemY As Single = _layout.BarRectPx.Top + (_layout.BarRectPx.Height - Math.Min(plan.ItemHeightPx, _layout.BarRectPx.Height - verticalInset * 2.0F)) * 0.5F

            Dim itemHeight As Single = Math.Min(plan.ItemHeightPx, _layout.BarRectPx.Height - verticalInset * 2.0F)
            If itemHeight <= 1.0F Then Return

            ' At this point right items are not yet placed, so left items are only limited by the
            ' right content edge.
            Dim leftX As Single = _layout.BarRectPx.Left + horizontalPadding
            Dim rightX As Single = _layout.BarRectPx.Right - horizontalPadding

            For Each entry As ToolbarEntry In leftItems
                leftX = PlaceLeftItem(entry, leftX, itemY, itemHeight, dpi, metricDpi, plan.GapPx, rightX)
            Next

            ' Walking backwards from the right edge puts the last right item at the far right,
            ' keeping insertion order from left to right.
            For i As Integer = rightItems.Count - 1 To 0 Step -1
                ' leftX is now the end of the placed left items, so right items may not overlap
                ' them.
                rightX = PlaceRightItem(rightItems(i), rightX, itemY, itemHeight, dpi, metricDpi, plan.GapPx, leftX)
            Next

            ' Fill items start where the left items ended and are bounded by where the right items
            ' began; each gets the equal share, adjusted by its own limits.
            For Each entry As ToolbarEntry In fillItems
                ' Clamping by the item's own limits can make it wider than its share, so a later
                ' fill item may then not fit and be dropped.
                Dim w As Single = ClampWidthPx(fillWidth, entry.MinWidthDip, entry.MaxWidthDip, metricDpi)
                If w <= 1.0F Then
                    entry.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                    Continue For
                End If
                If leftX + w > rightX + 0.5F Then
                    entry.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                    Continue For
                End If
                Dim rectPx As SKRect = PixelSnap.SnapRectHalf(New SKRect(leftX, itemY, leftX + w, itemY + itemHeight))
                SetControlBoundsFromPixelRect(entry.Control, rectPx, dpi)
                leftX = rectPx.Right + plan.GapPx
            Next
        End Sub

        ''' <summary>
        ''' Layout and measurement share this test: an entry counts only if it exists, has a control
        ''' and that control is visible.
        ''' </summary>
        Private Shared Function IsEntryVisible(ByVal item As ToolbarEntry) As Boolean
            Return item IsNot Nothing AndAlso item.Control IsNot Nothing AndAlso item.Control.Visible
        End Function

        ''' <summary>
        ''' A non-positive metricDpi falls back to a scale of 1; hidden entries add nothing.
        ''' </summary>
        Private Function SumFixedWidthPx(ByVal items As List(Of ToolbarEntry), ByVal metricDpi As Single) As Single
            Dim total As Single = 0.0F
            Dim scale As Single = If(metricDpi > 0.0F, metricDpi, 1.0F)
            For Each entry As ToolbarEntry In items
                If Not IsEntryVisible(entry) Then Continue For
                total += Math.Max(0, entry.WidthDip) * scale
            Next
            Return total
        End Function

        ''' <summary>
        ''' Returns the next x position: the snapped right edge plus the gap when placed, or the
        ''' unchanged x when the item is skipped. A 0.5 px tolerance lets an item that overshoots by
        ''' rounding still fit.
        ''' </summary>
        Private Function PlaceLeftItem(ByVal item As ToolbarEntry, ByVal xPx As Single, ByVal yPx As Single, ByVal heightPx As Single, ByVal dpi As Single, ByVal metricDpi As Single, ByVal gapPx As Single, ByVal maxRightPx As Single) As Single
            If Not IsEntryVisible(item) Then
                Return xPx
            End If
            ' metricDpi is floored at 0.01 so the dip width keeps its sign and a zero dpi does not
            ' zero every width.
            Dim w As Single = Math.Max(0, item.WidthDip) * Math.Max(0.01F, metricDpi)
            If w <= 1.0F Then
                item.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return xPx
            End If
            If xPx + w > maxRightPx + 0.5F Then
                item.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return xPx
            End If
            Dim rectPx As SKRect = PixelSnap.SnapRectHalf(New SKRect(xPx, yPx, xPx + w, yPx + heightPx))
            SetControlBoundsFromPixelRect(item.Control, rectPx, dpi)
            Return rectPx.Right + gapPx
        End Function

        ''' <summary>
        ''' Mirror of PlaceLeftItem working leftwards: returns the snapped left edge minus the gap,
        ''' or the unchanged edge when the item is skipped or would pass minLeftPx by more than 0.5
        ''' px.
        ''' </summary>
        Private Function PlaceRightItem(ByVal item As ToolbarEntry, ByVal rightPx As Single, ByVal yPx As Single, ByVal heightPx As Single, ByVal dpi As Single, ByVal metricDpi As Single, ByVal gapPx As Single, ByVal minLeftPx As Single) As Single
            If Not IsEntryVisible(item) Then
                Return rightPx
            End If
            Dim w As Single = Math.Max(0, item.WidthDip) * Math.Max(0.01F, metricDpi)
            If w <= 1.0F Then
                item.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return rightPx
            End If
            Dim leftPx As Single = rightPx - w
            If leftPx < minLeftPx - 0.5F Then
                item.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return rightPx
            End If
            Dim rectPx As SKRect = PixelSnap.SnapRectHalf(New SKRect(leftPx, yPx, rightPx, yPx + heightPx))
            SetControlBoundsFromPixelRect(item.Control, rectPx, dpi)
            Return rectPx.Left - gapPx
        End Function

        ''' <summary>
        ''' Converts a pixel rect to logical units by dividing by dpi; for example (30, 6, 120, 45)
        ''' at dpi 1.5 becomes (20, 4, 80, 30). Rects of 1 pixel or less give empty bounds.
        ''' </summary>
        Private Shared Sub SetControlBoundsFromPixelRect(ByVal control As DRAVOLIOControlBase, ByVal rectPx As SKRect, ByVal dpi As Single)
            If control Is Nothing OrElse dpi <= 0 Then Return
            If rectPx.Width <= 1.0F OrElse rectPx.Height <= 1.0F Then
                control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return
            End If
            control.SetLocalLayoutBoundsInternal(New SKRect(rectPx.Left / dpi, rectPx.Top / dpi, rectPx.Right / dpi, rectPx.Bottom / dpi))
        End Sub

        ''' <summary>
        ''' Applies dip limits to a pixel width, with 0 meaning no limit: an 87 px share with a 60
        ''' dip minimum at metricDpi 1.5 becomes 90 px, and a 50 dip maximum would then cap it at 75
        ''' px.
        ''' </summary>
        Private Shared Function ClampWidthPx(ByVal valuePx As Single, ByVal minWidthDip As Single, ByVal maxWidthDip As Single, ByVal metricDpi As Single) As Single
            Dim metricScale As Single = If(metricDpi > 0.0F, metricDpi, 1.0F)
            Dim result As Single = Math.Max(0, valuePx)
            If minWidthDip > 0 Then
                result = Math.Max(minWidthDip * metricScale, result)
            End If
            If maxWidthDip > 0 Then
                result = Math.Min(maxWidthDip * metricScale, result)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Per-item record. WidthDip is used for Fixed items and is 0 for Fill items, whose width
        ''' comes from the pool. MaxWidthDip 0 means no upper bound, and Id may be empty for
        ''' separators and spacers added without one.
        ''' </summary>
        Private NotInheritable Class ToolbarEntry
            Friend Id As String = ""
            Friend Kind As DRAVOLIOToolbarItemKind = DRAVOLIOToolbarItemKind.Control
            Friend Control As DRAVOLIOControlBase
            Friend WidthDip As Single
            Friend Sizing As DRAVOLIOToolbarItemSizing = DRAVOLIOToolbarItemSizing.Fixed
            Friend Alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left
            Friend MinWidthDip As Single = 0.0F
            Friend MaxWidthDip As Single = 0.0F
        End Class
    End Class
End Namespace
