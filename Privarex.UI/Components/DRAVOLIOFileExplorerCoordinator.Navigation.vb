' Runs a file explorer made of a folder tree and a details list, keeping both in step with one
' current folder held as a model of explorer items. Navigation, back and forward, refresh, search
' and sort change that current folder or its view, and each change repopulates the list and
' resyncs the tree selection. Computer-root and shell namespace folders load their children
' synchronously. Ordinary folders load on a background task whose result is posted back to the UI
' thread through the bound runtime services. A generation counter and a cancellation source under
' a shared lock make sure only the newest load is applied.
Imports System.Threading
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FileSystem
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Platform

Namespace Components
Friend NotInheritable Class DRAVOLIOFileExplorerCoordinator
    Implements IDisposable

    ''' <summary>
    ''' Tree control that shows only folders; its nodes are built from the model and linked to items
    ''' through the two maps below.
    ''' </summary>
    Private ReadOnly _tree As DRAVOLIOTreeView
    ''' <summary>
    ''' Details list for the current folder's children; each row's Tag holds its item, which is how
    ''' the selection maps back to the model.
    ''' </summary>
    Private ReadOnly _list As DRAVOLIOListView
    ''' <summary>
    ''' Top-level items in insertion order; RebuildTree walks these, and EnsureCurrentFolderValid
    ''' uses the first folder among them as a fallback current folder.
    ''' </summary>
    Private ReadOnly _roots As New List(Of DRAVOLIOFileExplorerItem)()

    ''' <summary>
    ''' Reverse lookup from tree node to item, filled alongside _itemToTreeNode; both are cleared
    ''' and refilled whenever the tree is rebuilt.
    ''' </summary>
    Private ReadOnly _treeNodeMap As New Dictionary(Of DRAVOLIOTreeNode, DRAVOLIOFileExplorerItem)()
    ''' <summary>
    ''' Lookup from item to its tree node, used to select the current folder's node and to refresh
    ''' one branch in place.
    ''' </summary>
    Private ReadOnly _itemToTreeNode As New Dictionary(Of DRAVOLIOFileExplorerItem, DRAVOLIOTreeNode)()
    ''' <summary>
    ''' Back and forward stacks of folders; the predicate passed in is true for Nothing items.
    ''' </summary>
    Private ReadOnly _history As New DRAVOLIONavigationHistory(Of DRAVOLIOFileExplorerItem)(Function(item As DRAVOLIOFileExplorerItem) item Is Nothing)
    Private ReadOnly _shellChildrenProvider As WindowsShellNamespaceChildrenProvider
    Private ReadOnly _fileSystemProvider As IFileSystemProvider
    Private ReadOnly _computerRootBuilder As FileSystemComputerRootBuilder
    Private ReadOnly _childrenLoader As FileSystemEntryChildrenLoader
    ''' <summary>
    ''' Lock object; the async-load fields below are replaced under it, because a completion may
    ''' arrive while a new load is starting.
    ''' </summary>
    Private ReadOnly _loadGate As New Object()
    Private _runtimeServices As DRAVOLIOControlRuntimeServices
    Private _loadCancellation As CancellationTokenSource = Nothing
    ''' <summary>
    ''' Incremented each time a load starts or is canceled; a completion whose captured generation
    ''' differs from this value is stale and is ignored.
    ''' </summary>
    Private _loadGeneration As Integer = 0
    ''' <summary>
    ''' Folder whose background load has not been applied yet; while it is the current folder, the
    ''' list shows only a loading header.
    ''' </summary>
    Private _loadingFolder As DRAVOLIOFileExplorerItem = Nothing
    Private _disposed As Boolean = False

    ''' <summary>
    ''' Set only by LoadDefaultComputerRoot, so that refreshing the virtual root rebuilds the whole
    ''' Computer root rather than just the model.
    ''' </summary>
    Private _usesDefaultComputerRoot As Boolean = False
    Private _currentFolder As DRAVOLIOFileExplorerItem = Nothing
    Private _searchQuery As String = String.Empty
    Private _sortColumnIndex As Integer = 0
    Private _sortDirection As DRAVOLIOListViewSortDirection = DRAVOLIOListViewSortDirection.Ascending


    ''' <summary>
    ''' Raised on the UI thread after a background load's children have been applied, whether or not
    ''' that folder is still current.
    ''' </summary>
    Friend Event FolderAsyncLoadCompleted As EventHandler

    ''' <summary>
    ''' Uses a local file system provider when the caller gives none.
    ''' </summary>
    Friend Sub New(tree As DRAVOLIOTreeView, list As DRAVOLIOListView)
        Me.New(tree, list, New LocalFileSystemProvider())
    End Sub

    ''' <summary>
    ''' Throws for a null tree or list; a null provider falls back to the local one, and the root
    ''' builder and children loader share whichever provider is used.
    ''' </summary>
    Friend Sub New(tree As DRAVOLIOTreeView, list As DRAVOLIOListView, provider As IFileSystemProvider)
        If tree Is Nothing Then Throw New ArgumentNullException(NameOf(tree))
        If list Is Nothing Then Throw New ArgumentNullException(NameOf(list))

        _tree = tree
        _list = list
        _fileSystemProvider = If(provider, New LocalFileSystemProvider())
        _computerRootBuilder = New FileSystemComputerRootBuilder(_fileSystemProvider)
        _childrenLoader = New FileSystemEntryChildrenLoader(_fileSystemProvider)
        _shellChildrenProvider = New WindowsShellNamespaceChildrenProvider()

        ' The columns are set up once here, and their order (Name, Type, Size, Date modified)
        ' matches the indexes 0 to 3 that CompareItems sorts by.
        EnsureExplorerColumns()
    End Sub

    ''' <summary>
    ''' Stores the runtime services that PostToUi needs to marshal async completions onto the UI
    ''' thread.
    ''' </summary>
    Friend Sub BindRuntimeServices(services As DRAVOLIOControlRuntimeServices)
        _runtimeServices = services
        ' A load begun before the services were bound had its completion dropped, so it begins again.
        If services IsNot Nothing AndAlso _loadingFolder IsNot Nothing Then BeginAsyncFolderLoad(_loadingFolder)
    End Sub

    Friend ReadOnly Property SortColumnIndex As Integer
        Get
            Return _sortColumnIndex
        End Get
    End Property

    Friend ReadOnly Property SortDirection As DRAVOLIOListViewSortDirection
        Get
            Return _sortDirection
        End Get
    End Property

    Friend ReadOnly Property CurrentFolder As DRAVOLIOFileExplorerItem
        Get
            Return _currentFolder
        End Get
    End Property

    ''' <summary>
    ''' Canonical path of the current folder, or an empty string when no folder is current.
    ''' </summary>
    Friend ReadOnly Property CurrentPath As String
        Get
            If _currentFolder Is Nothing Then
                Return String.Empty
            End If

            Return _currentFolder.BuildCanonicalPath()
        End Get
    End Property

    ''' <summary>
    ''' Picks the first non-blank value among FullPath, ParsingPath and DisplayName; for the
    ''' Computer root, FullPath is empty, so its ParsingPath "Computer" is shown.
    ''' </summary>
    Friend ReadOnly Property CurrentDisplayPath As String
        Get
            If _currentFolder Is Nothing Then
                Return String.Empty
            End If

            If Not String.IsNullOrWhiteSpace(_currentFolder.FullPath) Then
                Return _currentFolder.FullPath
            End If

            If Not String.IsNullOrWhiteSpace(_currentFolder.ParsingPath) Then
                Return _currentFolder.ParsingPath
            End If

            Return _currentFolder.DisplayName
        End Get
    End Property

    ''' <summary>
    ''' True only when a current folder exists and has a parent, so roots cannot go up.
    ''' </summary>
    Friend ReadOnly Property CanNavigateUp As Boolean
        Get
            Return _currentFolder IsNot Nothing AndAlso _currentFolder.Parent IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property CanGoBack As Boolean
        Get
            Return _history.CanGoBack
        End Get
    End Property

    Friend ReadOnly Property CanGoForward As Boolean
        Get
            Return _history.CanGoForward
        End Get
    End Property

    Friend ReadOnly Property SearchQuery As String
        Get
            Return _searchQuery
        End Get
    End Property

    Friend ReadOnly Property SelectedItem As DRAVOLIOFileExplorerItem
        Get
            Return GetSelectedListModel()
        End Get
    End Property


    ''' <summary>
    ''' Returns a new list holding at most one item, the single selected row's model, or an empty
    ''' list when nothing is selected.
    ''' </summary>
    Friend ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem)
        Get
            Dim values As New List(Of DRAVOLIOFileExplorerItem)()
            Dim selected As DRAVOLIOFileExplorerItem = GetSelectedListModel()
            If selected IsNot Nothing Then
                values.Add(selected)
            End If

            Return values
        End Get
    End Property

    ''' <summary>
    ''' Returns False without repopulating for a negative column, the None direction, or an
    ''' unchanged column and direction. Column indexes above 3 are accepted and sort by name in
    ''' CompareItems.
    ''' </summary>
    Friend Function SetSort(columnIndex As Integer, direction As DRAVOLIOListViewSortDirection) As Boolean
        If columnIndex < 0 Then Return False
        If direction = DRAVOLIOListViewSortDirection.None Then Return False

        If _sortColumnIndex = columnIndex AndAlso _sortDirection = direction Then
            Return False
        End If

        _sortColumnIndex = columnIndex
        _sortDirection = direction
        PopulateListFromCurrentFolder()
        Return True
    End Function


    ''' <summary>
    ''' Rows whose Tag is not an explorer item, such as group headers, give Nothing.
    ''' </summary>
    Friend Function GetSelectedListModel() As DRAVOLIOFileExplorerItem
        Dim selected As DRAVOLIOListViewItem = _list.SelectedItem
        If selected Is Nothing Then Return Nothing
        Return TryCast(selected.Tag, DRAVOLIOFileExplorerItem)
    End Function

    ''' <summary>
    ''' Walks the Parent links up from the current folder and then reverses the list, so the root
    ''' comes first; for example Computer, then a drive, then a folder.
    ''' </summary>
    Friend Function BuildCurrentPathChain() As List(Of DRAVOLIOFileExplorerItem)
        Dim chain As New List(Of DRAVOLIOFileExplorerItem)()
        Dim current As DRAVOLIOFileExplorerItem = _currentFolder

        Do While current IsNot Nothing
            chain.Add(current)
            current = current.Parent
        Loop

        chain.Reverse()
        Return chain
    End Function

    Friend Function BuildPathString(item As DRAVOLIOFileExplorerItem) As String
        If item Is Nothing Then Return String.Empty
        Return item.BuildCanonicalPath()
    End Function

    ''' <summary>
    ''' True for the Network, Control Panel and Recycle Bin icon kinds, the same set
    ''' IsSystemShellItem uses for grouping.
    ''' </summary>
    Friend Function IsExternalShellFolder(item As DRAVOLIOFileExplorerItem) As Boolean
        If item Is Nothing Then Return False

        Select Case item.IconKind
            Case DRAVOLIOIconObjectKind.Network,
                 DRAVOLIOIconObjectKind.ControlPanel,
                 DRAVOLIOIconObjectKind.RecycleBin
                Return True

            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Loads a shell namespace folder's children synchronously on the calling thread and replaces
    ''' any existing children.
    ''' </summary>
    Private Sub LoadShellNamespaceChildren(folder As DRAVOLIOFileExplorerItem)
        If folder Is Nothing Then Return

        folder.ClearChildren()

        Dim effectivePath As String = folder.EffectivePath
        ' With no path of its own, a folder of one of these three icon kinds gets a fixed shell
        ' namespace path.
        If String.IsNullOrWhiteSpace(effectivePath) Then
            Select Case folder.IconKind
                Case DRAVOLIOIconObjectKind.ControlPanel
                    effectivePath = "shell:::{26EE0668-A00A-44D7-9371-BEB064C98683}"
                Case DRAVOLIOIconObjectKind.RecycleBin
                    effectivePath = "shell:::{645FF040-5081-101B-9F08-00AA002F954E}"
                Case DRAVOLIOIconObjectKind.Network
                    effectivePath = "shell:::{F02C1A0D-BE21-4350-88B0-7367FC96EF3C}"
                Case Else
                    effectivePath = String.Empty
            End Select
        End If

        ' With no usable path, the folder is still marked loaded, so it shows as empty and is not
        ' retried on each navigation.
        If String.IsNullOrWhiteSpace(effectivePath) Then
            folder.ChildrenLoaded = True
            Return
        End If

        Dim entries As List(Of FileSystemEntry) = _shellChildrenProvider.GetChildren(effectivePath)

        ' Each child counts as a special folder; folder children can be expanded later, and file
        ' children are marked loaded since they have nothing to load.
        For Each entry In entries
            Dim child As DRAVOLIOFileExplorerItem = DRAVOLIOFileExplorerItemMapper.FromFileSystemEntry(entry)
            If child Is Nothing Then Continue For

            child.LocationKind = DRAVOLIOFileExplorerLocationKind.SpecialFolder
            child.CanHaveChildren = child.IsFolder
            child.ChildrenLoaded = Not child.IsFolder

            folder.AddChild(child)
        Next

        folder.ChildrenLoaded = True
        ' Updates the tree branch for this folder, or rebuilds the whole tree if the folder has no
        ' node yet.
        RefreshTreeNodeChildren(folder)
    End Sub

    ''' <summary>
    ''' Resets the model, the tree and node maps, history, the current folder and the search text.
    ''' Control errors while clearing are swallowed so that a failing control cannot stop the reset.
    ''' </summary>
    Friend Sub ClearExplorerItems()
        _roots.Clear()
        _treeNodeMap.Clear()
        _itemToTreeNode.Clear()
        _history.Clear()
        _currentFolder = Nothing
        _searchQuery = String.Empty
        _usesDefaultComputerRoot = False

        Try
            _tree.ClearNodes()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
        End Try

        Try
            _list.ClearItems()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates an empty folder root that is marked loaded, so no load is ever attempted for it; a
    ''' null name gives an empty display name. It becomes current only if nothing is current yet.
    ''' </summary>
    Friend Function AddRootFolder(name As String) As DRAVOLIOFileExplorerItem
        Dim folder As New DRAVOLIOFileExplorerItem(name, DRAVOLIOFileExplorerItemKind.Folder) With {
            .DisplayName = If(name, String.Empty),
            .LocationKind = DRAVOLIOFileExplorerLocationKind.Folder,
            .CanHaveChildren = True,
            .ChildrenLoaded = True
        }

        _roots.Add(folder)

        If _currentFolder Is Nothing Then _currentFolder = folder
        Return folder
    End Function

    ''' <summary>
    ''' A Nothing root is ignored. An Unknown location kind is derived from IsFolder, and only a
    ''' folder root can become the current folder.
    ''' </summary>
    Friend Sub AddRoot(root As DRAVOLIOFileExplorerItem)
        If root Is Nothing Then Return

        If root.LocationKind = DRAVOLIOFileExplorerLocationKind.Unknown Then
            root.LocationKind = If(root.IsFolder, DRAVOLIOFileExplorerLocationKind.Folder, DRAVOLIOFileExplorerLocationKind.FileItem)
        End If

        _roots.Add(root)

        If _currentFolder Is Nothing AndAlso root.IsFolder Then
            _currentFolder = root
        End If
    End Sub

    ''' <summary>
    ''' Replaces every root with a freshly built Computer item that holds special folders and
    ''' drives, and then builds the views from it.
    ''' </summary>
    Friend Sub LoadDefaultComputerRoot()
        ClearExplorerItems()

        _usesDefaultComputerRoot = True
        Dim computer As DRAVOLIOFileExplorerItem = BuildComputerRootItem(includeSpecialFolders:=True, includeDrives:=True)
        AddRoot(computer)
        RebuildFromModel()
    End Sub

    ''' <summary>
    ''' The order matters: a valid current folder must exist before its children are loaded, and the
    ''' tree must exist before its selection can be synced.
    ''' </summary>
    Friend Sub RebuildFromModel()
        EnsureCurrentFolderValid()
        EnsureFolderChildrenLoaded(_currentFolder)

        RebuildTree()
        PopulateListFromCurrentFolder()
        SyncTreeSelectionToCurrentFolder()
    End Sub

    ''' <summary>
    ''' Builds the virtual Computer root with its children already attached, which is why it starts
    ''' out marked loaded.
    ''' </summary>
    Private Function BuildComputerRootItem(includeSpecialFolders As Boolean, includeDrives As Boolean) As DRAVOLIOFileExplorerItem
        Dim computer As New DRAVOLIOFileExplorerItem("Computer", DRAVOLIOFileExplorerItemKind.Folder) With {
            .DisplayName = "Computer",
            .LocationKind = DRAVOLIOFileExplorerLocationKind.VirtualRoot,
            .IsVirtual = True,
            .CanHaveChildren = True,
            .FullPath = String.Empty,
            .ParsingPath = "Computer",
            .ChildrenLoaded = True
        }

        For Each entry In _computerRootBuilder.BuildChildren(includeSpecialFolders, includeDrives)
            Dim child As DRAVOLIOFileExplorerItem = DRAVOLIOFileExplorerItemMapper.FromFileSystemEntry(entry)
            If child Is Nothing Then Continue For

            ' Special folders and drive roots are marked unloaded so their contents are read on
            ' first navigation instead of up front.
            If child.LocationKind = DRAVOLIOFileExplorerLocationKind.SpecialFolder OrElse
               child.LocationKind = DRAVOLIOFileExplorerLocationKind.DriveRoot Then
                child.CanHaveChildren = True
                child.ChildrenLoaded = False
            End If

            computer.AddChild(child)
        Next

        Return computer
    End Function


    ''' <summary>
    ''' Reloads a Computer-type folder's children from the root builder, with special folders and
    ''' drives always included.
    ''' </summary>
    Private Sub LoadComputerChildren(folder As DRAVOLIOFileExplorerItem)
        If folder Is Nothing Then Return

        folder.ClearChildren()


        Dim entries As List(Of FileSystemEntry) = _computerRootBuilder.BuildChildren(True, True)
        For Each entry In entries
            If entry Is Nothing Then Continue For
            ' Computer entries are skipped so that the Computer folder does not list itself as a
            ' child.
            If entry.EntryType = FileSystemEntryType.Computer Then Continue For

            Dim child As DRAVOLIOFileExplorerItem = DRAVOLIOFileExplorerItemMapper.FromFileSystemEntry(entry)
            If child Is Nothing Then Continue For

            ' Every folder child is marked unloaded, so each one loads on first navigation.
            If child.IsFolder Then
                child.CanHaveChildren = True
                child.ChildrenLoaded = False
            End If

            folder.AddChild(child)
        Next

        folder.ChildrenLoaded = True
        RefreshTreeNodeChildren(folder)
    End Sub

    ''' <summary>
    ''' Records the current folder in history before moving; returns False for Nothing, a
    ''' non-folder, or the folder that is already current.
    ''' </summary>
    Friend Function NavigateToFolder(folder As DRAVOLIOFileExplorerItem) As Boolean
        Return NavigateToFolderInternal(folder, recordHistory:=True)
    End Function

    ''' <summary>
    ''' Moves to the parent and records history, so Back returns to the child folder.
    ''' </summary>
    Friend Function NavigateUp() As Boolean
        If Not CanNavigateUp Then Return False
        Return NavigateToFolderInternal(_currentFolder.Parent, recordHistory:=True)
    End Function

    ''' <summary>
    ''' Passes the current folder to the history when stepping back, and then navigates without
    ''' recording, so the step is not added to history a second time.
    ''' </summary>
    Friend Function GoBack() As Boolean
        Dim target As DRAVOLIOFileExplorerItem = Nothing
        If Not _history.TryMoveBack(_currentFolder, target) Then Return False
        Return NavigateToFolderInternal(target, recordHistory:=False)
    End Function

    Friend Function GoForward() As Boolean
        Dim target As DRAVOLIOFileExplorerItem = Nothing
        If Not _history.TryMoveForward(_currentFolder, target) Then Return False
        Return NavigateToFolderInternal(target, recordHistory:=False)
    End Function
    ''' <summary>
    ''' Virtual folders are rebuilt from the root: from the Computer builder when the default root
    ''' is in use, otherwise from the existing model. A real folder has its children dropped and
    ''' marked unloaded, which starts a new background load.
    ''' </summary>
    Friend Function RefreshCurrentFolder() As Boolean
        If _currentFolder Is Nothing Then Return False

        If _currentFolder.IsVirtual Then
            If _usesDefaultComputerRoot Then
                LoadDefaultComputerRoot()
            Else
                RebuildFromModel()
            End If
            Return True
        End If

        _currentFolder.ClearChildren()
        _currentFolder.ChildrenLoaded = False

        EnsureFolderChildrenLoaded(_currentFolder)

        RebuildTree()
        PopulateListFromCurrentFolder()
        SyncTreeSelectionToCurrentFolder()
        Return True
    End Function


    ''' <summary>
    ''' Trims the query, treating null as empty, and repopulates only when the trimmed value differs
    ''' by ordinal comparison; for example " a " after "a" returns False.
    ''' </summary>
    Friend Function SetSearchQuery(query As String) As Boolean
        Dim newValue As String = If(query, String.Empty).Trim()
        If String.Equals(_searchQuery, newValue, StringComparison.Ordinal) Then Return False

        _searchQuery = newValue
        PopulateListFromCurrentFolder()
        Return True
    End Function

    ''' <summary>
    ''' Navigates and records history only when the selected node maps to a folder item; file nodes
    ''' and unmapped nodes return False.
    ''' </summary>
    Friend Function TryHandleTreeSelectionChanged() As Boolean
        Dim selectedNode As DRAVOLIOTreeNode = _tree.SelectedNode
        If selectedNode Is Nothing Then Return False

        Dim target As DRAVOLIOFileExplorerItem = Nothing
        If Not _treeNodeMap.TryGetValue(selectedNode, target) Then Return False
        If target Is Nothing Then Return False
        If Not target.IsFolder Then Return False

        Return NavigateToFolderInternal(target, recordHistory:=True)
    End Function

    ''' <summary>
    ''' Keeps the current folder if it is a folder; otherwise picks the first folder root, or leaves
    ''' the value unchanged when no root is a folder.
    ''' </summary>
    Private Sub EnsureCurrentFolderValid()
        If _currentFolder IsNot Nothing AndAlso _currentFolder.IsFolder Then Return

        For Each item In _roots
            If item IsNot Nothing AndAlso item.IsFolder Then
                _currentFolder = item
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does nothing for Nothing, non-folders or folders that are already loaded, so it is cheap to
    ''' call on every navigation.
    ''' </summary>
    Private Sub EnsureFolderChildrenLoaded(folder As DRAVOLIOFileExplorerItem)
        If folder Is Nothing Then Return
        If Not folder.IsFolder Then Return
        If folder.ChildrenLoaded Then Return

        ' Computer and virtual-root folders load synchronously. The inner branch catches a virtual
        ' root with a shell icon kind, which loads from the shell namespace rather than from the
        ' Computer builder.
        If folder.IconKind = DRAVOLIOIconObjectKind.Computer OrElse
           folder.LocationKind = DRAVOLIOFileExplorerLocationKind.VirtualRoot Then
            If folder.IconKind = DRAVOLIOIconObjectKind.ControlPanel OrElse
               folder.IconKind = DRAVOLIOIconObjectKind.RecycleBin OrElse
               folder.IconKind = DRAVOLIOIconObjectKind.Network Then
                LoadShellNamespaceChildren(folder)
                Return
            End If

            LoadComputerChildren(folder)
            Return
        End If

        ' Real folders load in the background; any other virtual folder is left as it is.
        If Not folder.IsVirtual Then
            BeginAsyncFolderLoad(folder)
            Return
        End If

    End Sub

    ''' <summary>
    ''' Starts a background child load for one folder and replaces any load that is still running;
    ''' returns at once after a dispose.
    ''' </summary>
    Private Sub BeginAsyncFolderLoad(folder As DRAVOLIOFileExplorerItem)
        If folder Is Nothing OrElse _disposed Then Return

        Dim cancellation As CancellationTokenSource
        Dim generation As Integer

        ' Under the lock, the previous load is canceled and the generation is bumped before the
        ' new source is stored, so the old load's completion compares unequal and is dropped.
        SyncLock _loadGate
            CancelPendingFolderLoadNoLock()
            _loadGeneration += 1
            generation = _loadGeneration

            cancellation = New CancellationTokenSource()
            _loadCancellation = cancellation
            _loadingFolder = folder
        End SyncLock

        ' Clearing the children and repopulating makes the list show the loading header at once
        ' when this folder is current.
        folder.ClearChildren()
        PopulateListFromCurrentFolder()
        ' The entry is built on the calling thread before the task starts, so the worker never
        ' reads the live item.
        Dim source As FileSystemEntry = DRAVOLIOFileExplorerItemMapper.ToFileSystemEntry(folder)
        Dim token As CancellationToken = cancellation.Token
        Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordAsyncLoadStarted()

        ' Passing the token to Task.Run means a load canceled before it starts never runs its
        ' body, so no completion is posted for it.
        Task.Run(Sub()
                     Dim loadedChildren As List(Of FileSystemEntry) = Nothing
                     Dim canceled As Boolean = False

                     Try
                         loadedChildren = _childrenLoader.GetChildren(source, False, token)
                         ' Turns a cancellation the loader did not throw into the canceled path,
                         ' so a late result is not applied.
                         token.ThrowIfCancellationRequested()
                         Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordAsyncLoadCompleted()
                     Catch ex As OperationCanceledException
                         canceled = True
                         Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordAsyncLoadCancelled()
                     Catch ex As Exception
                         Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordAsyncLoadFailed()
                         DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex,, NameOf(BeginAsyncFolderLoad))
                         loadedChildren = New List(Of FileSystemEntry)()
                     End Try

                     ' Every load that runs posts its outcome, including a cancellation;
                     ' CompleteAsyncFolderLoad decides on the UI thread whether to apply it.
                     PostToUi(Sub() CompleteAsyncFolderLoad(generation, folder, loadedChildren, canceled))
                 End Sub, token)
    End Sub


    ''' <summary>
    ''' Applies a finished load on the UI thread only if it is still the newest load and was not
    ''' canceled; otherwise it leaves all state as it is.
    ''' </summary>
    Private Sub CompleteAsyncFolderLoad(generation As Integer,
                                        folder As DRAVOLIOFileExplorerItem,
                                        children As List(Of FileSystemEntry),
                                        canceled As Boolean)
        If _disposed Then Return

        SyncLock _loadGate
            ' For example, if folder A starts as generation 1 and the user moves to B, which
            ' becomes generation 2, A's late completion carrying 1 returns here.
            If generation <> _loadGeneration Then Return
            If canceled Then Return

            ' Clearing the loading marker before repopulating ends the loading header, and
            ' disposing the source ends this load's ownership of it.
            _loadingFolder = Nothing

            If _loadCancellation IsNot Nothing Then
                _loadCancellation.Dispose()
                _loadCancellation = Nothing
            End If
        End SyncLock

        If folder Is Nothing Then Return

        ' Children are replaced rather than merged, so anything added while loading is discarded;
        ' Nothing entries that fail to map are skipped.
        folder.ClearChildren()

        If children IsNot Nothing Then
            For Each entry In children
                Dim child As DRAVOLIOFileExplorerItem = DRAVOLIOFileExplorerItemMapper.FromFileSystemEntry(entry)
                If child IsNot Nothing Then
                    folder.AddChild(child)
                End If
            Next
        End If

        folder.ChildrenLoaded = True
        RefreshTreeNodeChildren(folder)

        ' The list and tree selection refresh only if the user is still in this folder; otherwise
        ' only the tree branch is updated.
        If ReferenceEquals(_currentFolder, folder) Then
            PopulateListFromCurrentFolder()
            SyncTreeSelectionToCurrentFolder()
        End If

        RaiseEvent FolderAsyncLoadCompleted(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Cancels any running load and invalidates its completion even if that completion is already
    ''' queued, because the generation moves on.
    ''' </summary>
    Private Sub CancelPendingFolderLoad()
        SyncLock _loadGate
            CancelPendingFolderLoadNoLock()
            _loadGeneration += 1
            _loadingFolder = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' The caller must hold _loadGate. The field is cleared before the old source is canceled and
    ''' disposed, so no other path can reach a disposed source through it.
    ''' </summary>
    Private Sub CancelPendingFolderLoadNoLock()
        Dim cancellation As CancellationTokenSource = _loadCancellation
        _loadCancellation = Nothing

        If cancellation IsNot Nothing Then
            Try
                cancellation.Cancel()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            Finally
                cancellation.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Without bound services, or when the post fails, the completion is reported as dropped and
    ''' not run. _loadingFolder then stays set, so the list keeps showing the loading header.
    ''' </summary>
    Private Sub PostToUi(action As Action)
        If action Is Nothing Then Return
        If _runtimeServices IsNot Nothing AndAlso
           _runtimeServices.PostToUiThread(action, "DRAVOLIOFileExplorerCoordinator.AsyncCompletion") Then
            Return
        End If

        DRAVOLIOControlRuntimeServices.ReportDroppedUiPostWithoutFallback(
            "DRAVOLIOFileExplorerCoordinator.AsyncCompletion",
            "File explorer async completion was dropped because the owning host UI dispatcher was unavailable; stale SynchronizationContext fallback is not permitted.")
    End Sub

    ''' <summary>
    ''' Central navigation step used by every public navigation method; returns False for Nothing, a
    ''' non-folder or the folder that is already current, so no history is recorded for a no-op.
    ''' </summary>
    Private Function NavigateToFolderInternal(folder As DRAVOLIOFileExplorerItem, recordHistory As Boolean, Optional syncTreeAfter As Boolean = True) As Boolean
        If folder Is Nothing Then Return False
        If Not folder.IsFolder Then Return False
        If ReferenceEquals(_currentFolder, folder) Then Return False

        Dim previous As DRAVOLIOFileExplorerItem = _currentFolder
        If recordHistory AndAlso previous IsNot Nothing Then
            _history.RecordNavigation(previous)
        End If

        _currentFolder = folder
        ' A pending load for another folder is canceled, but moving back to the folder still
        ' loading keeps that load running.
        If Not ReferenceEquals(_loadingFolder, folder) Then
            CancelPendingFolderLoad()
        End If
        EnsureFolderChildrenLoaded(_currentFolder)
        PopulateListFromCurrentFolder()

        If syncTreeAfter Then SyncTreeSelectionToCurrentFolder()

        Return True
    End Function


    ''' <summary>
    ''' Discards every node and both maps and builds the tree again from the roots; file roots are
    ''' skipped because the tree holds folders only.
    ''' </summary>
    Private Sub RebuildTree()
        _treeNodeMap.Clear()
        _itemToTreeNode.Clear()

        Try
            _tree.ClearNodes()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
        End Try

        For Each root In _roots
            If root Is Nothing OrElse Not root.IsFolder Then Continue For

            Dim node As DRAVOLIOTreeNode = BuildTreeNodeRecursive(root)
            If node IsNot Nothing Then
                _tree.AddRoot(node)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a node for a folder and, recursively, for its folder children that are already
    ''' loaded, and registers each node in both maps. The title falls back from DisplayName to the
    ''' canonical path and then to "(Unnamed)".
    ''' </summary>
    Private Function BuildTreeNodeRecursive(item As DRAVOLIOFileExplorerItem) As DRAVOLIOTreeNode
        If item Is Nothing Then Return Nothing
        If Not item.IsFolder Then Return Nothing

        Dim title As String = item.DisplayName
        If String.IsNullOrWhiteSpace(title) Then
            title = item.BuildCanonicalPath()
        End If

        If String.IsNullOrWhiteSpace(title) Then title = "(Unnamed)"

        Dim node As New DRAVOLIOTreeNode(title) With {
            .Tag = item
        }

        _treeNodeMap(node) = item
        _itemToTreeNode(item) = node

        If item.Children IsNot Nothing AndAlso item.Children.Count > 0 Then
            For Each child In item.Children
                If child Is Nothing Then Continue For
                If Not child.IsFolder Then Continue For

                Dim childNode As DRAVOLIOTreeNode = BuildTreeNodeRecursive(child)
                If childNode IsNot Nothing Then node.AddChild(childNode)
            Next
        End If

        Return node
    End Function

    ''' <summary>
    ''' Selects the current folder's node when one exists; a folder without a node, such as one
    ''' whose parent was never expanded, leaves the selection unchanged.
    ''' </summary>
    Private Sub SyncTreeSelectionToCurrentFolder()
        If _currentFolder Is Nothing Then Return
        If _itemToTreeNode.Count = 0 Then Return

        Dim node As DRAVOLIOTreeNode = Nothing
        If _itemToTreeNode.TryGetValue(_currentFolder, node) Then
            _tree.SelectedNode = node
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds only this item's child nodes when it has a node, or falls back to a full tree
    ''' rebuild when it does not.
    ''' </summary>
    Private Sub RefreshTreeNodeChildren(item As DRAVOLIOFileExplorerItem)
        If item Is Nothing Then Return

        Dim node As DRAVOLIOTreeNode = Nothing
        If Not _itemToTreeNode.TryGetValue(item, node) Then
            RebuildTree()
            Return
        End If

        node.ClearChildren()

        If item.Children IsNot Nothing Then
            For Each child In item.Children
                If child Is Nothing Then Continue For
                If Not child.IsFolder Then Continue For

                Dim childNode As DRAVOLIOTreeNode = BuildTreeNodeRecursive(child)
                If childNode IsNot Nothing Then
                    node.AddChild(childNode)
                End If
            Next
        End If

        ' The refreshed node is expanded and selected; CompleteAsyncFolderLoad syncs the selection
        ' back to the current folder afterwards when that folder is the one loaded.
        node.IsExpanded = True
        _tree.SelectedNode = node
    End Sub

    ''' <summary>
    ''' Clears the list's columns and adds four in Details view; only Name has a fill weight, so it
    ''' is the column that takes any extra width.
    ''' </summary>
    Private Sub EnsureExplorerColumns()
        _list.ClearColumns()
        _list.ViewMode = DRAVOLIOListViewMode.Details

        Dim colName As DRAVOLIOListViewColumn = _list.AddColumn("Name", 220.0F)
        colName.MinWidthDip = 140.0F
        colName.FillWeight = 1.0F
        colName.TextAlign = DRAVOLIOListViewColumnTextAlign.Left

        Dim colType As DRAVOLIOListViewColumn = _list.AddColumn("Type", 130.0F)
        colType.MinWidthDip = 90.0F
        colType.TextAlign = DRAVOLIOListViewColumnTextAlign.Left

        Dim colSize As DRAVOLIOListViewColumn = _list.AddColumn("Size", 90.0F)
        colSize.MinWidthDip = 70.0F
        colSize.TextAlign = DRAVOLIOListViewColumnTextAlign.Right

        Dim colModified As DRAVOLIOListViewColumn = _list.AddColumn("Date modified", 150.0F)
        colModified.MinWidthDip = 110.0F
        colModified.TextAlign = DRAVOLIOListViewColumnTextAlign.Left
    End Sub

    ''' <summary>
    ''' Rebuilds the list rows from the current folder: search filter, then sort, then either
    ''' grouped Computer-root output or a flat list.
    ''' </summary>
    Private Sub PopulateListFromCurrentFolder()
        _list.ClearItems()

        ' While the current folder is still loading, a single header row is shown instead of its
        ' children.
        If _loadingFolder IsNot Nothing AndAlso ReferenceEquals(_loadingFolder, _currentFolder) Then
            _list.AddItem(DRAVOLIOListViewItem.CreateGroupHeader("Loading folder..."))
            Return
        End If

        If _currentFolder Is Nothing Then Return
        If Not _currentFolder.IsFolder Then Return
        If _currentFolder.Children Is Nothing Then Return

        Dim filteredChildren As New List(Of DRAVOLIOFileExplorerItem)()

        For Each item In _currentFolder.Children
            If item Is Nothing Then Continue For
            If Not MatchesSearch(item) Then Continue For

            filteredChildren.Add(item)
        Next

        SortItems(filteredChildren)

        ' Computer-root views are split into headed groups; grouping keeps the sorted order within
        ' each group.
        If _currentFolder.LocationKind = DRAVOLIOFileExplorerLocationKind.VirtualRoot OrElse
           _currentFolder.IconKind = DRAVOLIOIconObjectKind.Computer Then
            PopulateComputerRootGroups(filteredChildren)
        Else
            For Each item In filteredChildren
                _list.AddItem(CreateListViewItem(item))
            Next
        End If

        ' Passes the active sort column and direction to the list after the rows are added.
        _list.SetSortState(_sortColumnIndex, _sortDirection)
    End Sub

    ''' <summary>
    ''' Puts each item into the first matching bucket in this order: Computer icon, quick access,
    ''' drive root, system shell item, and other.
    ''' </summary>
    Private Sub PopulateComputerRootGroups(items As List(Of DRAVOLIOFileExplorerItem))
        If items Is Nothing Then Return

        Dim computerItems As New List(Of DRAVOLIOFileExplorerItem)()
        Dim quickAccessItems As New List(Of DRAVOLIOFileExplorerItem)()
        Dim driveItems As New List(Of DRAVOLIOFileExplorerItem)()
        Dim systemItems As New List(Of DRAVOLIOFileExplorerItem)()
        Dim otherItems As New List(Of DRAVOLIOFileExplorerItem)()

        For Each item In items
            If item Is Nothing Then Continue For

            If item.IconKind = DRAVOLIOIconObjectKind.Computer Then
                computerItems.Add(item)
            ElseIf IsQuickAccessItem(item) Then
                quickAccessItems.Add(item)
            ElseIf item.LocationKind = DRAVOLIOFileExplorerLocationKind.DriveRoot Then
                driveItems.Add(item)
            ElseIf IsSystemShellItem(item) Then
                systemItems.Add(item)
            Else
                otherItems.Add(item)
            End If
        Next

        ' Groups always appear in this fixed order, and AddListGroup omits empty groups along with
        ' their headers.
        AddListGroup("This PC", computerItems)
        AddListGroup("Quick access", quickAccessItems)
        AddListGroup("Drives", driveItems)
        AddListGroup("System locations", systemItems)
        AddListGroup("Other", otherItems)
    End Sub


    Private Sub AddListGroup(title As String, items As List(Of DRAVOLIOFileExplorerItem))
        If items Is Nothing OrElse items.Count = 0 Then Return

        _list.AddItem(DRAVOLIOListViewItem.CreateGroupHeader(title))

        For Each item In items
            If item Is Nothing Then Continue For
            _list.AddItem(CreateListViewItem(item))
        Next
    End Sub

    ''' <summary>
    ''' Sub-item order matches the Type, Size and Date modified columns; the Tag lets
    ''' GetSelectedListModel map a row back to its item.
    ''' </summary>
    Private Shared Function CreateListViewItem(c As DRAVOLIOFileExplorerItem) As DRAVOLIOListViewItem
        Dim listItem As New DRAVOLIOListViewItem(GetListPrimaryText(c)) With {
            .Tag = c,
            .IsFolder = c.IsFolder,
            .Enabled = True
        }

        listItem.SetSubItems(New String() {
            GetTypeText(c),
            GetSizeText(c),
            GetDateModifiedText(c)
        })

        Return listItem
    End Function

    Private Sub SortItems(items As List(Of DRAVOLIOFileExplorerItem))
        If items Is Nothing OrElse items.Count <= 1 Then Return

        items.Sort(AddressOf CompareItems)
    End Sub

    ''' <summary>
    ''' Nothing sorts first, and folders come before files in both directions, because the direction
    ''' flip is applied only after the folder check.
    ''' </summary>
    Private Function CompareItems(a As DRAVOLIOFileExplorerItem, b As DRAVOLIOFileExplorerItem) As Integer
        If a Is Nothing AndAlso b Is Nothing Then Return 0
        If a Is Nothing Then Return -1
        If b Is Nothing Then Return 1

        ' Folders first.
        If a.IsFolder AndAlso Not b.IsFolder Then Return -1
        If Not a.IsFolder AndAlso b.IsFolder Then Return 1

        Dim result As Integer

        Select Case _sortColumnIndex
            Case 0
                result = StringComparer.OrdinalIgnoreCase.Compare(GetListPrimaryText(a), GetListPrimaryText(b))

            Case 1
                result = StringComparer.OrdinalIgnoreCase.Compare(GetTypeText(a), GetTypeText(b))

            Case 2
                result = CompareNullableLong(a.SizeBytes, b.SizeBytes)

            Case 3
                result = CompareNullableDate(a.LastWriteTime, b.LastWriteTime)

            Case Else
                result = StringComparer.OrdinalIgnoreCase.Compare(GetListPrimaryText(a), GetListPrimaryText(b))
        End Select

        ' Negating the result reverses the order of items within the folders group and within the
        ' files group.
        If _sortDirection = DRAVOLIOListViewSortDirection.Descending Then
            result = -result
        End If

        Return result
    End Function

    ''' <summary>
    ''' In ascending order a missing value sorts before any present value; descending puts it last.
    ''' </summary>
    Private Shared Function CompareNullableLong(a As Long?, b As Long?) As Integer
        If a.HasValue AndAlso b.HasValue Then Return a.Value.CompareTo(b.Value)
        If a.HasValue Then Return 1
        If b.HasValue Then Return -1
        Return 0
    End Function

    Private Shared Function CompareNullableDate(a As Date?, b As Date?) As Integer
        If a.HasValue AndAlso b.HasValue Then Return Date.Compare(a.Value, b.Value)
        If a.HasValue Then Return 1
        If b.HasValue Then Return -1
        Return 0
    End Function

    ''' <summary>
    ''' Folders, unknown sizes and negative sizes give an empty string.
    ''' </summary>
    Private Shared Function GetSizeText(item As DRAVOLIOFileExplorerItem) As String
        If item Is Nothing Then Return String.Empty
        If item.IsFolder Then Return String.Empty
        If Not item.SizeBytes.HasValue Then Return String.Empty

        Return FormatFileSize(item.SizeBytes.Value)
    End Function

    Private Shared Function GetDateModifiedText(item As DRAVOLIOFileExplorerItem) As String
        If item Is Nothing Then Return String.Empty
        If Not item.LastWriteTime.HasValue Then Return String.Empty

        ' Uses 24-hour time; for example, a time of 3:05 PM is shown as 15:05.
        Return item.LastWriteTime.Value.ToString("yyyy-MM-dd HH:mm")
    End Function

    ''' <summary>
    ''' Divides by 1024 until the value drops below 1024 or the unit reaches TB. For example, 1536
    ''' becomes 1.5 with unitIndex 1, giving "1.5 KB", and 500 stays "500 B".
    ''' </summary>
    Private Shared Function FormatFileSize(sizeBytes As Long) As String
        If sizeBytes < 0L Then Return String.Empty

        Dim units As String() = {"B", "KB", "MB", "GB", "TB"}
        Dim value As Double = sizeBytes
        Dim unitIndex As Integer = 0

        Do While value >= 1024.0R AndAlso unitIndex < units.Length - 1
            value /= 1024.0R
            unitIndex += 1
        Loop

        If unitIndex = 0 Then
            Return CLng(value).ToString() & " " & units(unitIndex)
        End If

        ' Up to two decimals, with trailing zeros dropped, in the current culture's number format.
        Return value.ToString("0.##") & " " & units(unitIndex)
    End Function

    ''' <summary>
    ''' An item matches when the query appears, ignoring case, in its display name, its canonical
    ''' path or its type text; for example "pdf" matches any "PDF File".
    ''' </summary>
    Private Function MatchesSearch(item As DRAVOLIOFileExplorerItem) As Boolean
        If item Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(_searchQuery) Then Return True

        Dim query As String = _searchQuery.Trim()
        If query.Length <= 0 Then Return True

        If ContainsText(item.DisplayName, query) Then Return True
        If ContainsText(item.BuildCanonicalPath(), query) Then Return True
        If ContainsText(GetTypeText(item), query) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' A blank source never matches, and a blank value matches any non-blank source.
    ''' </summary>
    Private Shared Function ContainsText(source As String, value As String) As Boolean
        If String.IsNullOrWhiteSpace(source) Then Return False
        If String.IsNullOrWhiteSpace(value) Then Return True

        Return source.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Shared Function GetListPrimaryText(item As DRAVOLIOFileExplorerItem) As String
        If item Is Nothing Then Return String.Empty

        ' The display name should already be the user-facing resolved name
        ' (Windows shell display name for shell namespace items). Paths are only
        ' a fallback source for a segment, not the column text for shell items.
        If Not String.IsNullOrWhiteSpace(item.DisplayName) Then
            Return item.DisplayName
        End If

        ' Trailing backslashes are removed so that, for example, "C:\Users\" yields "Users"
        ' instead of an empty name; if the path is rejected, the full path is shown.
        Dim path As String = item.BuildCanonicalPath()
        If String.IsNullOrWhiteSpace(path) Then Return "(Unnamed)"

        Try
            Return System.IO.Path.GetFileName(path.TrimEnd("\"c))
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            Return path
        End Try
    End Function

    ''' <summary>
    ''' The text comes from the location kind; a file with extension ".txt" gives "TXT File", and an
    ''' unrecognized kind falls back on IsFolder.
    ''' </summary>
    Private Shared Function GetTypeText(item As DRAVOLIOFileExplorerItem) As String
        If item Is Nothing Then Return String.Empty

        Select Case item.LocationKind
            Case DRAVOLIOFileExplorerLocationKind.VirtualRoot
                Return "Virtual Root"

            Case DRAVOLIOFileExplorerLocationKind.DriveRoot
                Return "Drive"

            Case DRAVOLIOFileExplorerLocationKind.SpecialFolder
                Return "Special Folder"

            Case DRAVOLIOFileExplorerLocationKind.Folder
                Return "Folder"

            Case DRAVOLIOFileExplorerLocationKind.FileItem
                If Not String.IsNullOrWhiteSpace(item.FileExtension) Then
                    Return item.FileExtension.ToUpperInvariant().TrimStart("."c) & " File"
                End If
                Return "File"

            Case Else
                Return If(item.IsFolder, "Folder", "File")
        End Select
    End Function

    ''' <summary>
    ''' True for drive roots and for items with the Computer icon kind.
    ''' </summary>
    Private Shared Function IsDriveOrComputer(item As DRAVOLIOFileExplorerItem) As Boolean
        If item Is Nothing Then Return False
        If item.LocationKind = DRAVOLIOFileExplorerLocationKind.DriveRoot Then Return True
        If item.IconKind = DRAVOLIOIconObjectKind.Computer Then Return True

        Return False
    End Function

    Private Shared Function IsSystemShellItem(item As DRAVOLIOFileExplorerItem) As Boolean
        If item Is Nothing Then Return False

        Select Case item.IconKind
            Case DRAVOLIOIconObjectKind.Network,
                 DRAVOLIOIconObjectKind.ControlPanel,
                 DRAVOLIOIconObjectKind.RecycleBin
                Return True

            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Desktop, Documents and Downloads icon kinds are grouped under Quick access in the
    ''' Computer-root view.
    ''' </summary>
    Private Shared Function IsQuickAccessItem(item As DRAVOLIOFileExplorerItem) As Boolean
        If item Is Nothing Then Return False

        Select Case item.IconKind
            Case DRAVOLIOIconObjectKind.Desktop,
                 DRAVOLIOIconObjectKind.Documents,
                 DRAVOLIOIconObjectKind.Downloads
                Return True

            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Setting the flag first makes any later load start or queued completion return early, and the
    ''' cancel call invalidates a completion already in flight.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _disposed = True
        CancelPendingFolderLoad()
    End Sub

End Class
End Namespace
