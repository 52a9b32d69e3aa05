' Builds the shell options for a check box selection panel and follows the user's choices until it
' closes. Build cloned items once and wires one state object into the content builder, the toolbar
' callbacks and the completion callback. BuildContent lays out an optional description, a count
' label and a scrollable list or grid of check boxes, and registers each box with the state. The
' state holds single-selection mode to at most one checked box and keeps the count label current.
' On completion it turns the panel result into selected keys and items, which are filled only for
' the apply command.
Imports System.Runtime.CompilerServices
Imports Privarex.UI.Controls
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Rendering
Imports SkiaSharp

Namespace Application

	''' <summary>
	''' Turns DRAVOLIOSelectionPanelOptions into panel shell options. One DRAVOLIOSelectionPanelState is
	''' shared by the content, the toolbar callbacks and the completion callback.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOSelectionPanelRequestBuilder
		Private Sub New()
		End Sub

		''' <summary>
		''' ToResult compares against this id case-insensitively; only this command yields selected
		''' keys and items, and every other command is reported as cancelled.
		''' </summary>
		Friend Const ApplyCommandId As String = "apply"
		Private Const RecommendedCommandId As String = "recommended"
		Private Const SelectAllCommandId As String = "select-all"
		Private Const UnselectCommandId As String = "unselect"
		Private Const CancelCommandId As String = "cancel"

		Friend Shared Function Build(options As DRAVOLIOSelectionPanelOptions, completed As Action(Of DRAVOLIOSelectionPanelResult)) As DRAVOLIOApplicationPanelShellOptions
			If options Is Nothing Then
				Throw New ArgumentNullException(NameOf(options))
			End If

			' This list, taken once, is what every content build lays out.
			Dim cloneItems As IReadOnlyList(Of DRAVOLIOSelectionPanelItem) = options.CloneItems()
			Dim state As New DRAVOLIOSelectionPanelState(options.SelectionMode)
			' SafeText treats null or whitespace-only text as missing, so a blank title shows as
			' "Selection".
			Dim shellOptions As DRAVOLIOPanelShellDialogOptions = DRAVOLIOPanelShellDialogOptions.SelectionDialog(SafeText(options.Title, "Selection"))

			shellOptions.Subtitle = SafeText(options.Subtitle, String.Empty)
			shellOptions.ShowCloseButton = options.ShowCloseButton
			shellOptions.AllowHeaderDrag = options.AllowHeaderDrag
			shellOptions.SurfaceVisualStyleKey = "platform.dialog-frame"
			shellOptions.SurfaceMaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(options.SurfaceMaterial)

			' The lambdas capture options, the item list and state; if completed is null, nothing
			' is reported when the panel closes.
			Dim panelOptions As New DRAVOLIOApplicationPanelShellOptions() With {
				.Name = SafeName(options.Name, "DRAVOLIOSelectionPanel"),
				.ShellOptions = shellOptions,
				.CloseOnEscape = options.CloseOnEscape,
				.CloseOnOutsidePointer = options.CloseOnOutsidePointer,
				.SwallowOutsidePointer = options.SwallowOutsidePointer,
				.UserState = options.UserState,
				.ContentBuilder = Sub(host, contentBounds) BuildContent(host, contentBounds, options, cloneItems, state),
				.Completed = Sub(result) completed?.Invoke(state.ToResult(result, options))
			}
			DRAVOLIOApplicationPanelShellLayoutPolicy.ApplySelectionPanelSizePreset(panelOptions, options.SizePreset)
			DRAVOLIOApplicationPanelShellLayoutPolicy.ConfigureSelectionPanelChrome(panelOptions)
			ConfigureToolbar(panelOptions, options, state)
			ConfigureFooter(panelOptions, options)

			Return panelOptions
		End Function

		Private Shared Sub ConfigureToolbar(panelOptions As DRAVOLIOApplicationPanelShellOptions, options As DRAVOLIOSelectionPanelOptions, state As DRAVOLIOSelectionPanelState)
			If panelOptions Is Nothing OrElse options Is Nothing OrElse state Is Nothing Then
				Return
			End If

			' The toolbar is requested when any one of the three flags is set.
			Dim showToolbar As Boolean = options.ShowRecommendedAction OrElse options.ShowSelectAllAction OrElse options.ShowUnselectAction
			DRAVOLIOApplicationPanelShellLayoutPolicy.ConfigureSelectionPanelToolbar(panelOptions, showToolbar)
			If Not showToolbar Then
				Return
			End If

			If options.ShowRecommendedAction Then
				' Each callback ignores its result argument and acts on the shared state, which
				' recounts after the change.
				panelOptions.Toolbar.AddSecondary(SafeText(options.RecommendedActionText, "Recommended"), RecommendedCommandId).Callback = Sub(result) state.SelectRecommended()
			End If

			' Select All is offered only in Multiple mode, because Single mode allows at most one
			' checked box.
			If options.ShowSelectAllAction AndAlso options.SelectionMode = DRAVOLIOSelectionPanelSelectionMode.Multiple Then
				panelOptions.Toolbar.AddSecondary(SafeText(options.SelectAllActionText, "Select All"), SelectAllCommandId).Callback = Sub(result) state.SelectAll()
			End If

			If options.ShowUnselectAction Then
				panelOptions.Toolbar.AddSecondary(SafeText(options.UnselectActionText, "Unselect"), UnselectCommandId).Callback = Sub(result) state.UnselectAll()
			End If
		End Sub

		Private Shared Sub ConfigureFooter(panelOptions As DRAVOLIOApplicationPanelShellOptions, options As DRAVOLIOSelectionPanelOptions)
			If panelOptions Is Nothing OrElse options Is Nothing Then
				Return
			End If

			DRAVOLIOApplicationPanelShellLayoutPolicy.ConfigureSelectionPanelFooter(panelOptions)
			' Cleared after the policy call, so the footer ends up with exactly the OK button and,
			' optionally, Cancel.
			panelOptions.Footer.Clear()
			' This button carries ApplyCommandId and is the default button; it is the only footer
			' button that can produce selected keys in ToResult.
			panelOptions.Footer.AddPrimary(SafeText(options.PrimaryButtonText, "OK"), ApplyCommandId).IsDefaultButton = True
			If options.ShowCancelAction Then
				panelOptions.Footer.AddSecondary(SafeText(options.CancelButtonText, "Cancel"), CancelCommandId)
			End If
		End Sub

		Private Shared Sub BuildContent(host As DRAVOLIOPanelShellContentHost, contentBounds As SKRect, options As DRAVOLIOSelectionPanelOptions, items As IReadOnlyList(Of DRAVOLIOSelectionPanelItem), state As DRAVOLIOSelectionPanelState)
			If host Is Nothing OrElse options Is Nothing OrElse items Is Nothing OrElse state Is Nothing Then
				Return
			End If

			' Both sizes are clamped to at least 1 so a collapsed content area still gives
			' rectangles of positive size.
			Dim previewWidth As Single = Math.Max(1.0F, contentBounds.Width)
			Dim previewHeight As Single = Math.Max(1.0F, contentBounds.Height)
			Dim horizontalPad As Single = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelContentLeftPad()
			Dim y As Single = 0.0F
			Dim description As String = SafeText(options.DescriptionText, String.Empty)
			' A whitespace-only description counts as none, and then neither its label nor its
			' bottom gap is added.
			Dim hasDescription As Boolean = description.Trim().Length > 0
			Dim descriptionHeight As Single = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelDescriptionHeight(previewWidth, hasDescription, description)
			Dim countHeight As Single = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelCountRowHeight()
			Dim scrollTopGap As Single = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelScrollTopGap()

			If hasDescription Then
				Dim descriptionLabel As New DRAVOLIOLabel(description) With {
					.Name = "DRAVOLIOSelectionPanelDescription",
					.LabelVariant = DRAVOLIOLabelVariant.Body,
					.TextRole = DRAVOLIOLabelTextRole.Secondary,
					.MultiLine = True,
					.WordWrap = True,
					.MaxLines = 2,
					.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
				}
				' The description and count rows are fixed outside the scroll area, and y moves
				' past each row and its gap.
				host.AddFixed(descriptionLabel, New SKRect(horizontalPad, y, previewWidth - horizontalPad, y + descriptionHeight))
				y += descriptionHeight + DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelDescriptionBottomGap()
			End If

			Dim countLabel As New DRAVOLIOLabel(String.Empty) With {
				.Name = "DRAVOLIOSelectionPanelSelectionCount",
				.LabelVariant = DRAVOLIOLabelVariant.Caption,
				.TextRole = DRAVOLIOLabelTextRole.Secondary,
				.VerticalAlignment = DRAVOLIOVerticalAlignment.Center
			}
			host.AddFixed(countLabel, New SKRect(horizontalPad, y, previewWidth - horizontalPad, y + countHeight))
			y += countHeight + scrollTopGap
			' Reset drops entries from any earlier build and points the state at this count label,
			' so rebuilding the content does not keep stale boxes.
			state.Reset(countLabel, options.SelectionSummaryFormat)

			' The bottom is kept at y + 1 or more, so the scroll rectangle has height even when
			' the fixed rows use up the content height.
			Dim scrollBounds As New SKRect(0.0F, y, previewWidth, Math.Max(y + 1.0F, previewHeight))
			Dim viewport As SKRect = host.SetScrollableArea(scrollBounds)
			Dim scrollableWidth As Single = Math.Max(1.0F, viewport.Width)
			Dim columnCount As Integer = ResolveColumnCount(options, items.Count)
			Dim columnGap As Single = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelColumnGap()
			Dim rowHeight As Single = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelRowHeight()
			Dim rowGap As Single = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelRowGap()
			Dim estimatedScrollRail As Single = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelEstimatedScrollRailWidth()
			Dim pad As Single = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelContentLeftPad()
			Dim availableWidth As Single = Math.Max(1.0F, scrollableWidth - estimatedScrollRail)
			' With, say, a viewport of 400, rail 12, pad 16, gap 8 and 2 columns, availableWidth
			' is 388 and itemWidth is (388 - 16 - 8) / 2 = 182, raised to the policy minimum if
			' that is larger.
			Dim itemWidth As Single = Math.Max(DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelMinimumColumnWidth(), (availableWidth - pad - columnGap * (columnCount - 1)) / columnCount)
			Dim visibleIndex As Integer = 0

			For index As Integer = 0 To items.Count - 1
				Dim item As DRAVOLIOSelectionPanelItem = items(index)
				' Null and hidden items are skipped without advancing visibleIndex, so the grid
				' has no holes and blank-key names use the visible position.
				If item Is Nothing OrElse Not item.Visible Then
					Continue For
				End If

				' Checked is set before state.Add attaches the CheckedChanged handler, so the
				' initial value runs no state logic.
				Dim checkBox As New DRAVOLIOCheckBox() With {
					.Name = BuildItemCheckName(item.Key, visibleIndex),
					.Text = SafeText(item.Text, "Selection item"),
					.Checked = item.Selected,
					.Visible = True,
					.Enabled = item.Enabled
				}
				state.Add(checkBox, item)

				' Cells fill row by row; with 2 columns, visible index 3 lands in column 1, row 1.
				' Top starts at 0 rather than y, since scrollBounds already begins at y.
				Dim column As Integer = visibleIndex Mod columnCount
				Dim row As Integer = visibleIndex \ columnCount
				Dim left As Single = pad + column * (itemWidth + columnGap)
				Dim top As Single = row * (rowHeight + rowGap)
				host.AddScrollable(checkBox, New SKRect(left, top, left + itemWidth, top + rowHeight))
				visibleIndex += 1
			Next

			' In Single mode several initially selected items are reduced to the first checked
			' one; RefreshCount then sets the count text in every mode, since normalization
			' recounts only in Single mode.
			EnforceInitialSingleSelection(state, options.SelectionMode)
			state.RefreshCount()
		End Sub

		Private Shared Sub EnforceInitialSingleSelection(state As DRAVOLIOSelectionPanelState, selectionMode As DRAVOLIOSelectionPanelSelectionMode)
			If state Is Nothing OrElse selectionMode <> DRAVOLIOSelectionPanelSelectionMode.Single Then
				Return
			End If

			state.NormalizeSingleSelection()
		End Sub

		Private Shared Function ResolveColumnCount(options As DRAVOLIOSelectionPanelOptions, itemCount As Integer) As Integer
			If options Is Nothing Then
				Return 1
			End If

			Select Case options.LayoutKind
				Case DRAVOLIOSelectionPanelLayoutKind.List
					Return 1
				Case DRAVOLIOSelectionPanelLayoutKind.Grid
					' Grid and any other layout use one column up to the threshold and the policy
					' column count above it; itemCount includes null and hidden items.
					Return If(itemCount <= DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelGridThresholdItemCount(), 1, DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelGridColumnCount())
				Case Else
					Return If(itemCount <= DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelGridThresholdItemCount(), 1, DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelGridColumnCount())
			End Select
		End Function

		''' <summary>
		''' Blank keys become "Item" plus the index. Other characters that are not letters or digits
		''' become underscores, so key "a.b" gives "DRAVOLIOSelectionPanelItem_a_b".
		''' </summary>
		Private Shared Function BuildItemCheckName(key As String, index As Integer) As String
			Dim safeKey As String = (If(key, String.Empty)).Trim()
			If safeKey.Length = 0 Then
				safeKey = "Item" & index.ToString()
			End If

			Dim chars As Char() = safeKey.ToCharArray()
			For charIndex As Integer = 0 To chars.Length - 1
				' Char.IsLetterOrDigit accepts Unicode letters and digits, so non-Latin letters
				' are kept; different keys such as "a.b" and "a-b" map to the same name.
				If Not Char.IsLetterOrDigit(chars(charIndex)) Then
					chars(charIndex) = "_"c
				End If
			Next

			Return "DRAVOLIOSelectionPanelItem_" & New String(chars)
		End Function

		Private Shared Function SafeName(value As String, fallback As String) As String
			Dim trimmed As String = (If(value, String.Empty)).Trim()
			' Unlike SafeText, the result is the trimmed value.
			Return If(trimmed.Length = 0, fallback, trimmed)
		End Function

		Private Shared Function SafeText(value As String, fallback As String) As String
			Dim textValue As String = If(value, String.Empty)
			' Non-blank text comes back untrimmed, keeping its spacing; a null fallback gives an
			' empty string.
			Return If(textValue.Trim().Length = 0, If(fallback, String.Empty), textValue)
		End Function
	End Class

	''' <summary>
	''' Pairs each laid-out check box with its item and tracks the recommended boxes and the count
	''' label. While _updating is set, the CheckedChanged handler does nothing, so the state's own
	''' bulk changes do not re-enter it; each bulk operation recounts once at the end.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOSelectionPanelState
		Private ReadOnly _entries As New List(Of Entry)()
		Private ReadOnly _recommendedBoxes As New HashSet(Of DRAVOLIOCheckBox)()
		Private ReadOnly _selectionMode As DRAVOLIOSelectionPanelSelectionMode
		Private _countLabel As DRAVOLIOLabel
		Private _summaryFormat As String = String.Empty
		Private _updating As Boolean

		Friend Sub New(selectionMode As DRAVOLIOSelectionPanelSelectionMode)
			_selectionMode = selectionMode
		End Sub

		Friend Sub Reset(countLabel As DRAVOLIOLabel, summaryFormat As String)
			_entries.Clear()
			_recommendedBoxes.Clear()
			_countLabel = countLabel
			_summaryFormat = If(summaryFormat, String.Empty)
			_updating = False
		End Sub

		Friend Sub Add(box As DRAVOLIOCheckBox, item As DRAVOLIOSelectionPanelItem)
			If box Is Nothing OrElse item Is Nothing Then
				Return
			End If

			_entries.Add(New Entry() With {
				.Box = box,
				.Item = item.Clone()
			})
			If item.Recommended Then
				_recommendedBoxes.Add(box)
			End If

			AddHandler box.CheckedChanged, AddressOf Box_CheckedChanged
		End Sub

		Friend Sub SelectRecommended()
			BeginUpdate()
			Try
				' Single mode checks the first recommended box that is enabled and visible;
				' Multiple mode checks exactly the recommended boxes, whatever their enabled or
				' visible state, and unchecks the rest.
				If _selectionMode = DRAVOLIOSelectionPanelSelectionMode.Single Then
					SelectFirstRecommendedForSingleMode()
				Else
					For Each panelEntry As Entry In _entries
						If panelEntry IsNot Nothing AndAlso panelEntry.Box IsNot Nothing Then
							panelEntry.Box.Checked = _recommendedBoxes.Contains(panelEntry.Box)
						End If
					Next
				End If
			Finally
				' EndUpdate sits in Finally so a throwing setter cannot leave the handler switched
				' off.
				EndUpdate()
			End Try

			RefreshCount()
		End Sub

		Friend Sub SelectAll()
			BeginUpdate()
			Try
				If _selectionMode = DRAVOLIOSelectionPanelSelectionMode.Single Then
					' Single mode checks only the first enabled visible box; Multiple mode checks
					' every enabled visible box and leaves disabled or hidden ones as they were.
					SelectFirstEnabledVisibleBox()
				Else
					For Each panelEntry As Entry In _entries
						If panelEntry IsNot Nothing AndAlso panelEntry.Box IsNot Nothing AndAlso panelEntry.Box.Enabled AndAlso panelEntry.Box.Visible Then
							panelEntry.Box.Checked = True
						End If
					Next
				End If
			Finally
				EndUpdate()
			End Try

			RefreshCount()
		End Sub

		Friend Sub UnselectAll()
			BeginUpdate()
			Try
				' Every box is unchecked, disabled ones included.
				For Each panelEntry As Entry In _entries
					If panelEntry IsNot Nothing AndAlso panelEntry.Box IsNot Nothing Then
						panelEntry.Box.Checked = False
					End If
				Next
			Finally
				EndUpdate()
			End Try

			RefreshCount()
		End Sub

		''' <summary>
		''' Keeps the first checked box in list order and unchecks later checked ones; with none
		''' checked nothing changes.
		''' </summary>
		Friend Sub NormalizeSingleSelection()
			If _selectionMode <> DRAVOLIOSelectionPanelSelectionMode.Single Then
				Return
			End If

			BeginUpdate()
			Try
				Dim hasSelected As Boolean = False
				For Each panelEntry As Entry In _entries
					If panelEntry Is Nothing OrElse panelEntry.Box Is Nothing Then
						Continue For
					End If

					If panelEntry.Box.Checked AndAlso Not hasSelected Then
						hasSelected = True
					ElseIf panelEntry.Box.Checked Then
						panelEntry.Box.Checked = False
					End If
				Next
			Finally
				EndUpdate()
			End Try

			RefreshCount()
		End Sub

		Friend Sub RefreshCount()
			If _countLabel Is Nothing Then
				Return
			End If

			Dim selectedCount As Integer = 0
			Dim totalCount As Integer = 0
			For Each panelEntry As Entry In _entries
				' Only visible boxes count toward either number; 3 visible boxes with 2 checked
				' give "2 of 3 items selected" under the default format.
				If panelEntry Is Nothing OrElse panelEntry.Box Is Nothing OrElse Not panelEntry.Box.Visible Then
					Continue For
				End If

				totalCount += 1
				If panelEntry.Box.Checked Then
					selectedCount += 1
				End If
			Next

			_countLabel.Text = BuildSummaryText(selectedCount, totalCount)
		End Sub

		Friend Function ToResult(panelResult As DRAVOLIOApplicationPanelResult, options As DRAVOLIOSelectionPanelOptions) As DRAVOLIOSelectionPanelResult
			Dim commandId As String = String.Empty
			Dim cancelled As Boolean = True
			' With no panel result the outcome is cancelled and carries the options' user state; a
			' panel result's UserState replaces it, even when that is Nothing.
			Dim userState As Object = If(options Is Nothing, Nothing, options.UserState)
			If panelResult IsNot Nothing Then
				commandId = If(panelResult.CommandId, String.Empty)
				cancelled = panelResult.Cancelled
				userState = panelResult.UserState
			End If

			' Any command other than apply forces cancelled, while apply keeps the panel result's
			' Cancelled flag as given.
			Dim apply As Boolean = String.Equals(commandId, DRAVOLIOSelectionPanelRequestBuilder.ApplyCommandId, StringComparison.OrdinalIgnoreCase)
			If Not apply Then
				cancelled = True
			End If

			Dim selectedKeys As New List(Of String)()
			Dim selectedItems As New List(Of DRAVOLIOSelectionPanelItem)()
			If apply Then
				For Each panelEntry As Entry In _entries
					If panelEntry IsNot Nothing AndAlso panelEntry.Box IsNot Nothing AndAlso panelEntry.Item IsNot Nothing AndAlso panelEntry.Box.Checked Then
						Dim key As String = (If(panelEntry.Item.Key, String.Empty)).Trim()
						' Checked items with a blank key are left out of both lists, which keeps
						' keys and items aligned index for index.
						If key.Length = 0 Then
							Continue For
						End If

						selectedKeys.Add(key)
						' Selected is set on what Clone returns, and that object goes into the
						' result instead of the stored entry item.
						Dim selectedItem As DRAVOLIOSelectionPanelItem = panelEntry.Item.Clone()
						selectedItem.Selected = True
						selectedItems.Add(selectedItem)
					End If
				Next
			End If

			Return New DRAVOLIOSelectionPanelResult(commandId, cancelled, selectedKeys, selectedItems, userState)
		End Function

		Private Sub Box_CheckedChanged(sender As Object, e As EventArgs)
			' Changes made by the state's own bulk methods are ignored here, because those methods
			' recount on their own.
			If _updating Then
				Return
			End If

			Dim changedBox As DRAVOLIOCheckBox = TryCast(sender, DRAVOLIOCheckBox)
			' In Single mode, checking a box unchecks all the others; unchecking a box may leave
			' none selected, and every change is recounted.
			If _selectionMode = DRAVOLIOSelectionPanelSelectionMode.Single AndAlso changedBox IsNot Nothing AndAlso changedBox.Checked Then
				BeginUpdate()
				Try
					For Each panelEntry As Entry In _entries
						If panelEntry IsNot Nothing AndAlso panelEntry.Box IsNot Nothing AndAlso Not ReferenceEquals(panelEntry.Box, changedBox) Then
							panelEntry.Box.Checked = False
						End If
					Next
				Finally
					EndUpdate()
				End Try
			End If

			RefreshCount()
		End Sub

		Private Sub SelectFirstRecommendedForSingleMode()
			Dim selectedOne As Boolean = False
			For Each panelEntry As Entry In _entries
				If panelEntry Is Nothing OrElse panelEntry.Box Is Nothing Then
					Continue For
				End If

				' After the first match, every later box is unchecked, recommended or not; if no
				' recommended box is enabled and visible, all boxes end up unchecked.
				If Not selectedOne AndAlso _recommendedBoxes.Contains(panelEntry.Box) AndAlso panelEntry.Box.Enabled AndAlso panelEntry.Box.Visible Then
					panelEntry.Box.Checked = True
					selectedOne = True
				Else
					panelEntry.Box.Checked = False
				End If
			Next
		End Sub

		Private Sub SelectFirstEnabledVisibleBox()
			Dim selectedOne As Boolean = False
			For Each panelEntry As Entry In _entries
				If panelEntry Is Nothing OrElse panelEntry.Box Is Nothing Then
					Continue For
				End If

				If Not selectedOne AndAlso panelEntry.Box.Enabled AndAlso panelEntry.Box.Visible Then
					panelEntry.Box.Checked = True
					selectedOne = True
				Else
					panelEntry.Box.Checked = False
				End If
			Next
		End Sub

		Private Function BuildSummaryText(selectedCount As Integer, totalCount As Integer) As String
			Dim formatText As String = If(_summaryFormat, String.Empty)
			' {0} receives the selected count and {1} the total; for example, the format "{0}/{1}"
			' with 2 and 5 gives "2/5".
			If formatText.Trim().Length = 0 Then
				formatText = "{0} of {1} items selected"
			End If

			Try
				Return String.Format(formatText, selectedCount, totalCount)
			Catch ex As FormatException
				DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(BuildSummaryText))
				Return selectedCount.ToString() & " of " & totalCount.ToString() & " items selected"
			End Try
		End Function

		Private Sub BeginUpdate()
			_updating = True
		End Sub

		Private Sub EndUpdate()
			_updating = False
		End Sub

		Private NotInheritable Class Entry
			Friend Property Box As DRAVOLIOCheckBox
			Friend Property Item As DRAVOLIOSelectionPanelItem
		End Class
	End Class
End Namespace
