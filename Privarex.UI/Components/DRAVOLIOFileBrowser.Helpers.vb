Imports System
Imports System.Collections.Generic
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FileSystem
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Inputs
Imports SkiaSharp

Namespace Components

    Partial Friend NotInheritable Class DRAVOLIOFileBrowser

        ''' <summary>
        ''' Requests a redraw. Any exception from InvalidateVisual goes to the file-system-boundary
        ''' silencer instead of reaching the caller, such as OnBoundsChanged.
        ''' </summary>
        Private Sub SafeInvalidate()
            Try
                InvalidateVisual()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Empty or whitespace becomes "*.*". Anything else is trimmed.
        ''' </summary>
        Private Shared Function NormalizeFilter(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return "*.*"
            End If

            ' Trimming " *.txt " gives "*.txt", so surrounding spaces never stop ApplyFilter from
            ' recognising a match-all filter.
            Dim normalized As String = value.Trim()

            If String.IsNullOrWhiteSpace(normalized) Then
                Return "*.*"
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' Patterns are separated by ";". Folder-like entries are always kept. "*.ext" compares the
        ''' text after "*" (for example ".txt") with Extension, ignoring case. Any other pattern
        ''' must equal the whole name, with no wildcards.
        ''' </summary>
        Private Shared Function ApplyFilter(items As List(Of FileSystemEntry), filter As String) As List(Of FileSystemEntry)
            ' A null list gives a new empty list rather than Nothing, so callers can always
            ' enumerate the result.
            If items Is Nothing Then
                Return New List(Of FileSystemEntry)()
            End If

            Dim normalizedFilter As String = NormalizeFilter(filter)

            ' Match-all filters return the input list instance unchanged.
            If String.IsNullOrWhiteSpace(normalizedFilter) OrElse
          String.Equals(normalizedFilter, "*.*", StringComparison.Ordinal) OrElse
          String.Equals(normalizedFilter, "*", StringComparison.Ordinal) Then
                ' Because the same instance comes back, null entries in it are kept on this path.
                ' The filtering path below drops them.
                Return items
            End If

            ' RemoveEmptyEntries drops empty pieces, so "*.txt;;*.md" gives two entries. The
            ' pieces are not trimmed here, which is why each one is trimmed inside the loop.
            Dim filterEntries As String() =
        normalizedFilter.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)

            ' A filter made only of separators, such as ";;", has no entries after the split and
            ' acts as match-all.
            If filterEntries.Length = 0 Then
                Return items
            End If

            ' Every non-match-all result is a new list, so changing it never touches the caller's
            ' list.
            Dim filtered As New List(Of FileSystemEntry)()

            For Each item In items
                If item Is Nothing Then
                    Continue For
                End If

                ' Folder-like entries skip pattern matching, so folders, drives and similar
                ' entries stay listed under any filter.
                If item.IsFolderLike Then
                    filtered.Add(item)
                    Continue For
                End If

                Dim matched As Boolean = False

                For Each rawEntry In filterEntries
                    ' Trimming lets "*.txt; *.md" match ".md" files even with the space after the
                    ' separator.
                    Dim entry = If(rawEntry, String.Empty).Trim()

                    If String.IsNullOrWhiteSpace(entry) Then
                        Continue For
                    End If

                    ' A match-all piece inside a list, as in "*.txt;*.*", keeps every file.
                    If String.Equals(entry, "*.*", StringComparison.Ordinal) OrElse
                   String.Equals(entry, "*", StringComparison.Ordinal) Then
                        matched = True
                        Exit For
                    End If

                    ' "*.TXT" gives ".TXT" after Substring(1), which equals an Extension of ".txt"
                    ' when case is ignored. Extension must include its leading dot to match, and
                    ' "*." alone gives ".".
                    If entry.StartsWith("*.", StringComparison.Ordinal) Then
                        Dim extensionFilter = entry.Substring(1)

                        ' A failed extension test goes straight to the next pattern, so an "*.ext"
                        ' pattern is never compared with the whole name.
                        If Not String.Equals(item.Extension, extensionFilter, StringComparison.OrdinalIgnoreCase) Then
                            Continue For
                        End If

                        matched = True
                        Exit For
                    End If

                    ' Exact comparison, so "report?.csv" is not treated as a wildcard.
                    If String.Equals(item.Name, entry, StringComparison.OrdinalIgnoreCase) Then
                        matched = True
                        Exit For
                    End If
                Next

                ' A file is kept if any one pattern matches.
                If matched Then
                    filtered.Add(item)
                End If
            Next

            Return filtered
        End Function

        ''' <summary>
        ''' Produces the Type column text that PopulateListFromItems places after the size. A null
        ''' entry gives empty text.
        ''' </summary>
        Private Shared Function ResolveTypeText(entry As FileSystemEntry) As String
            If entry Is Nothing Then
                Return String.Empty
            End If

            Select Case entry.EntryType
                Case FileSystemEntryType.Drive
                    Return "Drive"

                Case FileSystemEntryType.Folder
                    Return "Folder"

                Case FileSystemEntryType.Special
                    Return "Special"

                Case FileSystemEntryType.FileItem
                    ' An empty or whitespace Extension falls through to the plain "File" label.
                    If Not String.IsNullOrWhiteSpace(entry.Extension) Then
                        ' For example, an extension of ".pdf" becomes "PDF File".
                        Return entry.Extension.TrimStart("."c).ToUpperInvariant() & " File"
                    End If
                    Return "File"

                ' Entry types not listed here get an empty Type column.
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Uses binary units with at most one decimal, in the current culture. For example, 1536
        ''' gives "1.5 KB" and 1048576 gives "1 MB". Negative sizes give empty text.
        ''' </summary>
        Private Shared Function FormatFileSize(sizeBytes As Long) As String
            ' PopulateListFromItems calls this only for files. Folder-like rows get an empty Size
            ' column without it.
            If sizeBytes < 0 Then
                Return String.Empty
            End If

            ' Below 1 KB the count is shown whole, so 512 gives "512 B".
            If sizeBytes < 1024 Then
                Return $"{sizeBytes} B"
            End If

            If sizeBytes < 1024L * 1024L Then
                ' The "0.#" format rounds to one decimal and drops a trailing zero, so 1100 bytes
                ' (about 1.074 KB) gives "1.1 KB".
                Return $"{sizeBytes / 1024.0R:0.#} KB"
            End If

            If sizeBytes < 1024L * 1024L * 1024L Then
                Return $"{sizeBytes / 1048576.0R:0.#} MB"
            End If

            ' GB is the largest unit, so 5 TB (5 × 1024⁴ bytes) shows as "5120 GB".
            Return $"{sizeBytes / 1073741824.0R:0.#} GB"
        End Function

        ''' <summary>
        ''' With no list there is nothing to lay out, so the call does nothing.
        ''' </summary>
        Private Sub ApplyListLayout(pixelBounds As SKRect, dpi As Single)
            If _list Is Nothing Then
                Return
            End If

            Dim scale = PixelSnap.SafeDpi(dpi)
            ' Converts pixels to DIPs. For example, a 300 px width at scale 1.5 becomes 200.
            _list.SetLocalLayoutBoundsInternal(New SKRect(
            pixelBounds.Left / scale,
            pixelBounds.Top / scale,
            pixelBounds.Right / scale,
            pixelBounds.Bottom / scale))
        End Sub

        ''' <summary>
        ''' Assumes _list already exists. Columns are cleared first, so the three added below make
        ''' up the whole column set.
        ''' </summary>
        Private Sub ConfigureList()
            _list.ClearColumns()

            ' Column order (Name, Size, Type) must match the sub-item order set in
            ' PopulateListFromItems.
            Dim nameColumn As DRAVOLIOListViewColumn = _list.AddColumn("Name", 260F)
            nameColumn.MinWidthDip = 160F
            nameColumn.FillWeight = 1F
            nameColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Left

            ' Right alignment keeps formatted sizes such as "96 B" and "1.5 KB" aligned on their
            ' unit.
            Dim sizeColumn As DRAVOLIOListViewColumn = _list.AddColumn("Size", 96F)
            sizeColumn.MinWidthDip = 70F
            sizeColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Right

            Dim typeColumn As DRAVOLIOListViewColumn = _list.AddColumn("Type", 120F)
            typeColumn.MinWidthDip = 80F
            typeColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Left

            _list.SetIconResolver(DRAVOLIOIconResolverFactory.CreateDefault(), True)

            ' Dispose removes these same five handlers. Adding or removing a subscription here
            ' needs the matching change there.
            AddHandler _list.SelectedIndexChanged, AddressOf OnListSelectionChanged
            AddHandler _list.ItemActivated, AddressOf OnListItemActivated
            AddHandler _list.ItemContextMenuRequested, AddressOf OnListItemContextMenuRequested
            AddHandler _list.EmptySpaceContextMenuRequested, AddressOf OnListEmptySpaceContextMenuRequested
            AddHandler _list.InlineRenameCommitted, AddressOf OnListInlineRenameCommitted
        End Sub

        ''' <summary>
        ''' Rebuilds every row from _items. The sync flag stays set for the whole rebuild, so
        ''' selection events raised while rows are cleared and added are ignored by
        ''' OnListSelectionChanged.
        ''' </summary>
        Private Sub PopulateListFromItems()
            If _list Is Nothing Then
                Return
            End If

            _syncingListSelection = True

            Try
                _list.ClearItems()

                ' While a load is pending, only a placeholder header row is shown and _items is
                ' not listed.
                If _isLoadingItems Then
                    _list.AddItem(DRAVOLIOListViewItem.CreateGroupHeader("Loading folder..."))
                    ' Finally still runs on this Return and clears the sync flag.
                    Return
                End If

                For Each item In _items
                    ' Skipped null entries mean a row's position can differ from its entry's index
                    ' in _items. Handlers therefore map rows back through Tag and IndexOf, not by
                    ' row number.
                    If item Is Nothing Then
                        Continue For
                    End If

                    ' Tag links the row to its entry. Every list event handler below recovers the
                    ' entry from it.
                    Dim listItem As New DRAVOLIOListViewItem(If(item.Name, String.Empty)) With {
                .Tag = item,
                        .IsFolder = item.IsFolderLike,
                        .Enabled = True
            }

                    ' The two sub-items fill the Size and Type columns in that order. Only files
                    ' show a size.
                    listItem.SetSubItems(New String() {
                If(item.IsFile, FormatFileSize(item.SizeBytes), String.Empty),
                ResolveTypeText(item)
            })

                    _list.AddItem(listItem)
                Next

                ' Restores the list selection inside the sync flag so the rebuild does not echo
                ' back into RebuildSelectionFromList.
                SyncListSelectionFromSelectionStateCore()
            Finally
                _syncingListSelection = False
            End Try
        End Sub

        ''' <summary>
        ''' The flag is set only during PopulateListFromItems, so only selection changes made by the
        ''' user or other code rebuild the browser's selection.
        ''' </summary>
        Private Sub OnListSelectionChanged(sender As Object, e As EventArgs)
            If _syncingListSelection Then
                Return
            End If

            RebuildSelectionFromList()
        End Sub

        Private Sub OnListItemActivated(sender As Object, e As EventArgs)
            If _list Is Nothing Then
                Return
            End If

            ' Uses the list's current row rather than the event arguments.
            Dim listItem = _list.SelectedItem
            If listItem Is Nothing Then
                Return
            End If

            Dim item = TryCast(listItem.Tag, FileSystemEntry)
            If item Is Nothing Then
                Return
            End If

            ' IndexOf gives -1 if the entry is no longer in _items. In that case _selectedIndex
            ' keeps its previous value and no selection is made.
            Dim selectedIndex = _items.IndexOf(item)
            If selectedIndex >= 0 Then
                _selectedIndex = selectedIndex
            End If

            ' Activation fires even for entries the policy will not select, such as opening a
            ' folder under a files-only policy.
            If CanSelect(item) AndAlso selectedIndex >= 0 Then
                SelectOnly(selectedIndex)
            End If

            ' ItemActivated is raised for every entry that has a row, whether or not it was
            ' selected above.
            InvokeItem(item)
        End Sub

        Private Sub OnListItemContextMenuRequested(sender As Object, e As DRAVOLIOListViewItemContextMenuRequestedEventArgs)
            If e Is Nothing OrElse e.Item Is Nothing Then
                Return
            End If

            ' Rows whose Tag is not a FileSystemEntry raise no context-menu event.
            Dim entry = TryCast(e.Item.Tag, FileSystemEntry)
            If entry Is Nothing Then
                Return
            End If
            ' The list's anchor rectangle and point are passed through unchanged, so subscribers
            ' get the same pixel coordinates the list reported.
            RaiseEvent ItemContextMenuRequested(Me, New DRAVOLIOFilePickerItemContextMenuRequestedEventArgs(entry, e.AnchorRectPx, e.PointPx))
        End Sub

        Private Sub OnListEmptySpaceContextMenuRequested(sender As Object, e As DRAVOLIOListViewEmptySpaceContextMenuRequestedEventArgs)
            If e Is Nothing Then
                Return
            End If

            ' The anchor rectangle and point are forwarded as they are. No entry is attached
            ' because no row was under the request.
            RaiseEvent EmptySpaceContextMenuRequested(Me, New DRAVOLIOFilePickerEmptySpaceContextMenuRequestedEventArgs(e.AnchorRectPx, e.PointPx))
        End Sub

        Private Sub OnListInlineRenameCommitted(sender As Object, e As DRAVOLIOListViewInlineRenameCommittedEventArgs)
            If e Is Nothing OrElse e.Item Is Nothing Then
                Return
            End If

            Dim entry = TryCast(e.Item.Tag, FileSystemEntry)
            If entry Is Nothing Then
                ' A row with no entry behind it cancels the rename. A handler that cancels without
                ' a message gets "Rename failed."
                e.Cancel = True
                e.ErrorMessage = "The selected item is no longer available."
                Return
            End If

            ' The browser raises its own args type. Subscribers cancel by setting Cancel and may
            ' add ErrorMessage. The result is copied back into the list's args below.
            Dim args = New DRAVOLIOFilePickerInlineRenameCommittedEventArgs(entry, e.OriginalText, e.NewText)
            RaiseEvent InlineRenameCommitted(Me, args)

            ' If no subscriber cancels, e is left as the list set it.
            If args.Cancel Then
                e.Cancel = True
                e.ErrorMessage = If(String.IsNullOrWhiteSpace(args.ErrorMessage), "Rename failed.", args.ErrorMessage)
            End If
        End Sub

        ''' <summary>
        ''' A null entry raises nothing.
        ''' </summary>
        Private Sub InvokeItem(item As FileSystemEntry)
            If item Is Nothing Then
                Return
            End If

            RaiseEvent ItemActivated(Me, New FileSystemEntryEventArgs(item))
        End Sub

        ''' <summary>
        ''' Without these services, load completions cannot be posted and are dropped, so a load
        ''' begun before they were bound begins again once they are.
        ''' </summary>
        Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            ' Passing Nothing only clears the services. Binding non-null services while a load is
            ' flagged restarts that load through RefreshItems.
            _runtimeServices = services
            If services IsNot Nothing AndAlso _isLoadingItems Then RefreshItems()
        End Sub
    End Class

End Namespace
