' Keeps the registered pages for one application window and lays out the current page in that
' window's application surface. A navigation tree sits in the sidebar, and a breadcrumb, title and
' description sit above the page body. Pages are held both in registration order and in a
' case-insensitive id lookup. The tree, any bound navigation rails and the breadcrumb are rebuilt
' or re-selected from that state, and a click on any of them comes back through NavigateTo. Guard
' flags stop a selection made from code from re-entering NavigateTo. Layout settings reach the
' screen only once Show has run, and every public member except Dispose throws after the host or
' its window is disposed.
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout

Namespace Application
   ''' <summary>
   ''' Owns the page navigation surface hosted inside one framework <see cref="DRAVOLIOApplicationWindow"/>.
   ''' </summary>
   Public NotInheritable Class DRAVOLIOApplicationPageHost
      Implements System.IDisposable

      ''' <summary>
      ''' Supplies the controls collection that receives the layout, the shell chrome, and the
      ''' disposed state that ThrowIfDisposed checks.
      ''' </summary>
      Private ReadOnly _window As DRAVOLIOApplicationWindow
      ''' <summary>
      ''' Registration order. It drives the tree order, the rail item order, and which page counts
      ''' as "first" for Show and for the breadcrumb.
      ''' </summary>
      Private ReadOnly _pages As List(Of DRAVOLIOApplicationPageRegistration) = New List(Of DRAVOLIOApplicationPageRegistration)()
      ''' <summary>
      ''' Keyed by the trimmed page id and compared without case, so "Home" and "home" are the same
      ''' page. RegisterPage and ClearPages keep it in step with _pages.
      ''' </summary>
      Private ReadOnly _pageById As Dictionary(Of String, DRAVOLIOApplicationPageRegistration) = New Dictionary(Of String, DRAVOLIOApplicationPageRegistration)(StringComparer.OrdinalIgnoreCase)
      Private ReadOnly _navigationTree As DRAVOLIOTreeView
      ''' <summary>
      ''' Holds only page nodes. Group root nodes are absent, so selecting a group node navigates
      ''' nowhere.
      ''' </summary>
      Private ReadOnly _nodePageIds As Dictionary(Of DRAVOLIOTreeNode, String) = New Dictionary(Of DRAVOLIOTreeNode, String)()
      ''' <summary>
      ''' Each entry keeps the rail together with the exact delegate added to it, so that delegate
      ''' can be removed later.
      ''' </summary>
      Private ReadOnly _navigationRailBindings As List(Of NavigationRailBinding) = New List(Of NavigationRailBinding)()
      Private ReadOnly _pageBreadcrumb As DRAVOLIOBreadcrumb
      Private ReadOnly _pageTitle As DRAVOLIOTitle
      Private ReadOnly _pageDescription As DRAVOLIOLabel

      ''' <summary>
      ''' Empty means there is no current page. Otherwise it holds the id with the casing it was
      ''' registered under.
      ''' </summary>
      Private _currentPageId As String = String.Empty
      ''' <summary>
      ''' Set by Show. Until then, setting changes and navigation only update fields and never touch
      ''' the window layout.
      ''' </summary>
      Private _isShown As Boolean
      Private _navigationVisible As Boolean = True
      Private _breadcrumbVisible As Boolean
      Private _breadcrumbRootText As String = "Pages"
      Private _regionBackgroundsVisible As Boolean = True
      Private _rhythm As DRAVOLIOApplicationSurfaceRhythm = DRAVOLIOApplicationSurfaceRhythm.Comfortable
      Private _navigationSize As DRAVOLIOApplicationSurfaceSideSize = DRAVOLIOApplicationSurfaceSideSize.Default
      ''' <summary>
      ''' Each of these three flags is set while code itself changes a selection, so the matching
      ''' change event does not call NavigateTo again.
      ''' </summary>
      Private _updatingNavigationSelection As Boolean
      Private _updatingNavigationRailSelection As Boolean
      Private _updatingBreadcrumbSelection As Boolean
      Private _disposed As Boolean

      Public Event CurrentPageChanged As System.EventHandler

      ''' <summary>
      ''' A null window is rejected at once, because every later member dereferences it.
      ''' </summary>
      Friend Sub New(ByVal window As DRAVOLIOApplicationWindow)
         If window Is Nothing Then
            Throw New ArgumentNullException(NameOf(window))
         End If

         _window = window
         _navigationTree = DRAVOLIOTreeView.Create().WithoutNodeIcons().WithSize(DRAVOLIOSize.FillWidth)
         _pageBreadcrumb = DRAVOLIOBreadcrumb.Create(Nothing).WithSize(DRAVOLIOSize.FillWidth)
         _pageTitle = DRAVOLIOTitle.Create(String.Empty).WithDivider(True).WithSize(DRAVOLIOSize.FillWidth)
         _pageDescription = DRAVOLIOLabel.Create(String.Empty).WithSize(DRAVOLIOSize.FillWidth)
         ' The description renders as secondary body text, top-aligned and wrapping to at most
         ' three lines.
         _pageDescription.LabelVariant = DRAVOLIOLabelVariant.Body
         _pageDescription.TextRole = DRAVOLIOLabelTextRole.Secondary
         _pageDescription.MultiLine = True
         _pageDescription.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
         _pageDescription.MaxLines = 3
         ' Tree and breadcrumb clicks are routed back into navigation. Dispose unhooks the tree
         ' handler.
         AddHandler _navigationTree.SelectedNodeChanged, AddressOf NavigationTree_SelectedNodeChanged
         AddHandler _pageBreadcrumb.SelectedIndexChanged, AddressOf PageBreadcrumb_SelectedIndexChanged
      End Sub


      Public ReadOnly Property PageCount() As Integer
         Get
            ThrowIfDisposed()
            Return _pages.Count
         End Get
      End Property

      Public ReadOnly Property CurrentPageId() As String
         Get
            ThrowIfDisposed()
            Return _currentPageId
         End Get
      End Property

      Public ReadOnly Property CurrentPageTitle() As String
         Get
            ThrowIfDisposed()
            ' Returns an empty string when there is no current page, not the placeholder heading
            ' that ApplyPageHostSurface shows.
            Dim page As DRAVOLIOApplicationPageRegistration = ResolveCurrentPage()
            If page IsNot Nothing Then
               Return page.Title
            Else
               Return String.Empty
            End If
         End Get
      End Property

      Public ReadOnly Property CurrentPageDescription() As String
         Get
            ThrowIfDisposed()
            Dim page As DRAVOLIOApplicationPageRegistration = ResolveCurrentPage()
            If page IsNot Nothing Then
               Return page.Description
            Else
               Return String.Empty
            End If
         End Get
      End Property

      Public ReadOnly Property IsShown() As Boolean
         Get
            ThrowIfDisposed()
            Return _isShown
         End Get
      End Property

      ''' <summary>
      ''' Adds a page and returns this host for chaining. When the host is already shown, the new
      ''' page appears in the tree and rails straight away.
      ''' </summary>
      Public Function RegisterPage(ByVal pageId As String,
                                   ByVal title As String,
                                   ByVal buildPage As System.Action(Of DRAVOLIOApplicationLayoutPageBuilder),
                                   Optional ByVal groupName As String = Nothing,
                                   Optional ByVal description As String = Nothing) As DRAVOLIOApplicationPageHost
         ThrowIfDisposed()

         ' The registration trims its inputs, so a blank or whitespace-only id or title, or a
         ' missing build action, fails IsValid here.
         Dim registration As DRAVOLIOApplicationPageRegistration = New DRAVOLIOApplicationPageRegistration(pageId, title, groupName, description, buildPage)
         If Not registration.IsValid Then
            Throw New ArgumentException("A DRAVOLIOApplicationWindow page requires page id, title, and build action.", NameOf(pageId))
         End If
         ' The duplicate check runs before anything is stored, so a rejected call leaves the host
         ' unchanged. " Home" and "home" count as duplicates.
         If _pageById.ContainsKey(registration.PageId) Then
            Throw New InvalidOperationException("A DRAVOLIOApplicationWindow page is already registered: " & registration.PageId)
         End If

         _pageById.Add(registration.PageId, registration)
         _pages.Add(registration)
         ' The first page registered becomes current, so Show has something to display without an
         ' explicit NavigateTo.
         If _currentPageId.Length = 0 Then
            _currentPageId = registration.PageId
         End If
         ' Both navigation surfaces are rebuilt on every registration so they always list every
         ' page in order.
         RebuildNavigationTree()
         RebuildNavigationRailBindings()
         If _isShown Then ApplyPageHostSurface()
         Return Me
      End Function

      Public Function ClearPages() As DRAVOLIOApplicationPageHost
         ThrowIfDisposed()

         ' Cached page builds are dropped before the lists are emptied, so a later registration
         ' under the same id builds afresh.
         For Each page As DRAVOLIOApplicationPageRegistration In _pages
            page.InvalidateCachedPage()
         Next
         _pages.Clear()
         _pageById.Clear()
         _nodePageIds.Clear()
         _navigationTree.ClearNodes()
         _currentPageId = String.Empty
         ' Rails are cleared through the rebuild. With no pages, each rail ends up with no items
         ' and no selection.
         RebuildNavigationRailBindings()
         If _isShown Then ApplyPageHostSurface()
         Return Me
      End Function

      Public Function ContainsPage(ByVal pageId As String) As Boolean
         ThrowIfDisposed()

         ' Null or blank ids return False, because no registration can have an empty id.
         Return _pageById.ContainsKey(DRAVOLIOApplicationPageRegistration.NormalizePageId(pageId))
      End Function

      ''' <summary>
      ''' Returns False for an unknown or blank id without changing anything. Otherwise it returns
      ''' the layout result, or True when not yet shown.
      ''' </summary>
      Public Function NavigateTo(ByVal pageId As String) As Boolean
         ThrowIfDisposed()

         Dim normalizedPageId As String = DRAVOLIOApplicationPageRegistration.NormalizePageId(pageId)
         If normalizedPageId.Length = 0 OrElse Not _pageById.ContainsKey(normalizedPageId) Then
            Return False
         End If

         Dim previousPage As DRAVOLIOApplicationPageRegistration = ResolveCurrentPage()
         ' Compared without case. For example, with "Home" current, NavigateTo("HOME") is not a
         ' change, so the cache is kept and no event fires.
         Dim changed As Boolean = Not String.Equals(_currentPageId, normalizedPageId, StringComparison.OrdinalIgnoreCase)
         If changed AndAlso previousPage IsNot Nothing Then
            ' The page being left loses its cached build, so returning to it runs its build action
            ' again.
            previousPage.InvalidateCachedPage()
         End If

         ' Stores the registered casing, not the caller's. NavigateTo(" home ") stores "Home" when
         ' "Home" is the registered id.
         _currentPageId = _pageById(normalizedPageId).PageId
         ' Tree and rails are re-selected before the layout and before the event, so handlers of
         ' CurrentPageChanged see a consistent selection.
         SyncNavigationSelection()
         SyncNavigationRailBindings()

         Dim applied As Boolean = If(_isShown, ApplyPageHostSurface(), True)
         If changed Then
            RaiseEvent CurrentPageChanged(Me, EventArgs.Empty)
         End If
         Return applied
      End Function

      Public Function Show() As Boolean
         ThrowIfDisposed()

         ' Falls back to the first page in registration order if none is current.
         If _currentPageId.Length = 0 AndAlso _pages.Count > 0 Then
            _currentPageId = _pages(0).PageId
         End If
         _isShown = True
         ' Both navigation surfaces are rebuilt here as well, so rails bound before Show also get
         ' current items.
         RebuildNavigationTree()
         RebuildNavigationRailBindings()
         Return ApplyPageHostSurface()
      End Function

      Public Function Refresh() As Boolean
         ThrowIfDisposed()

         ' Returns False without touching the layout when the host has not been shown.
         If Not _isShown Then Return False
         Return ApplyPageHostSurface()
      End Function

      Public Function WithNavigationVisible(ByVal visible As Boolean) As DRAVOLIOApplicationPageHost
         ThrowIfDisposed()

         _navigationVisible = visible
         If _isShown Then ApplyPageHostSurface()
         Return Me
      End Function

      Public Function WithBreadcrumbVisible(ByVal visible As Boolean) As DRAVOLIOApplicationPageHost
         ThrowIfDisposed()

         _breadcrumbVisible = visible
         If _isShown Then ApplyPageHostSurface()
         Return Me
      End Function

      Public Function WithBreadcrumbRootText(ByVal rootText As String) As DRAVOLIOApplicationPageHost
         ThrowIfDisposed()

         Dim normalizedRootText As String = NormalizeBreadcrumbText(rootText)
         ' A blank root text falls back to "Pages" instead of leaving the breadcrumb's first item
         ' empty.
         If normalizedRootText.Length = 0 Then normalizedRootText = "Pages"
         _breadcrumbRootText = normalizedRootText
         If _isShown Then ApplyPageHostSurface()
         Return Me
      End Function

      Public Function WithRegionBackgrounds(ByVal visible As Boolean) As DRAVOLIOApplicationPageHost
         ThrowIfDisposed()

         _regionBackgroundsVisible = visible
         If _isShown Then ApplyPageHostSurface()
         Return Me
      End Function

      Public Function WithRhythm(ByVal rhythm As DRAVOLIOApplicationSurfaceRhythm) As DRAVOLIOApplicationPageHost
         ThrowIfDisposed()

         _rhythm = rhythm
         If _isShown Then ApplyPageHostSurface()
         Return Me
      End Function

      Public Function WithNavigationSize(ByVal size As DRAVOLIOApplicationSurfaceSideSize) As DRAVOLIOApplicationPageHost
         ThrowIfDisposed()

         _navigationSize = size
         If _isShown Then ApplyPageHostSurface()
         Return Me
      End Function

      ''' <summary>
      ''' Links a host-owned navigation rail to the selected page in this page host.
      ''' </summary>
      ''' <remarks>
      ''' Rail item keys are page ids. Clicking a rail item calls <see cref="NavigateTo(System.String)"/>.
      ''' </remarks>
      Public Function BindNavigationRail(ByVal rail As DRAVOLIONavigationRail) As DRAVOLIOApplicationPageHost
         ThrowIfDisposed()

         ' A null rail is ignored. Releasing first means binding the same rail twice leaves only
         ' one handler on it.
         If rail Is Nothing Then Return Me
         ReleaseNavigationRailBinding(rail)
         ' The lambda captures the rail, so the shared handler knows which rail raised the change.
         Dim handler As System.EventHandler = Sub(sender As Object, e As EventArgs)
                                                 NavigationRail_SelectedItemChanged(rail)
                                              End Sub
         AddHandler rail.SelectedItemChanged, handler
         _navigationRailBindings.Add(New NavigationRailBinding(rail, handler))
         ' Fills the new rail with the current pages and selects the current one immediately.
         RebuildNavigationRailBinding(rail)
         Return Me
      End Function

      ''' <summary>
      ''' Rebuilds the whole window surface from the current fields and returns the layout call's
      ''' result. Every setter calls it once the host is shown.
      ''' </summary>
      Private Function ApplyPageHostSurface() As Boolean
         Dim currentPage As DRAVOLIOApplicationPageRegistration = ResolveCurrentPage()
         SyncPageBreadcrumb(currentPage)
         ' With no current page, a fixed heading and a hint text replace the page title and
         ' description.
         _pageTitle.Text = If(currentPage Is Nothing, "DRAVOLIOApplication Pages", currentPage.Title)
         _pageDescription.Text = If(currentPage Is Nothing, "Register pages, then navigate inside this window through the Application workspace host.", currentPage.Description)

         ' The chrome fixes the command bar to the top of the main area and the footer to its
         ' bottom, and applies the chosen rhythm, background and sidebar size.
         Return _window.Controls.LayoutApplicationSurface(Sub(surface As DRAVOLIOApplicationSurfaceLayoutBuilder)
                                                             surface.ApplicationChrome(_window.Shell).
                                                                  Rhythm(_rhythm).
                                                                  ShowRegionBackgrounds(_regionBackgroundsVisible).
                                                                  SidebarSize(_navigationSize).
                                                                  CommandBarMainAreaTop().
                                                                  FooterMainAreaBottom()

                                                             ' When navigation is hidden, the sidebar region is
                                                             ' not declared at all. The tree keeps its state for
                                                             ' when it is shown again.
                                                             If _navigationVisible Then
                                                                surface.Navigation(Sub(navigationPage As DRAVOLIOApplicationLayoutPageBuilder)
                                                                                      navigationPage.Spacing(DRAVOLIOLayoutSpacing.Small).
                                                                                          Padding(DRAVOLIOLayoutSpacing.Small).
                                                                                          FullWidth(_navigationTree, DRAVOLIOSize.FillWidth)
                                                                                   End Sub)
                                                             End If

                                                             surface.Workspace(Sub(workspacePage As DRAVOLIOApplicationLayoutPageBuilder)
                                                                                  ' The key carries the current page id, so each page
                                                                                  ' gets its own name, e.g.
                                                                                  ' "DRAVOLIOApplicationWindow.Pages.Workspace.home".
                                                                                  workspacePage.EnableVerticalScrollInternal("DRAVOLIOApplicationWindow.Pages.Workspace." & _currentPageId).
                                                                                     Spacing(DRAVOLIOLayoutSpacing.Large).
                                                                                     Padding(DRAVOLIOLayoutSpacing.Large)
                                                                                  ' The breadcrumb is added only when enabled, but its
                                                                                  ' items are still refreshed on every apply.
                                                                                  If _breadcrumbVisible Then
                                                                                     workspacePage.FullWidth(_pageBreadcrumb, DRAVOLIOSize.FillWidth)
                                                                                  End If
                                                                                  workspacePage.FullWidth(_pageTitle, DRAVOLIOSize.FillWidth)
                                                                                  ' A page without a description gets no description
                                                                                  ' row. The title row is always present.
                                                                                  If _pageDescription.Text.Length > 0 Then
                                                                                     workspacePage.FullWidth(_pageDescription, DRAVOLIOSize.FillWidth)
                                                                                  End If
                                                                                  If currentPage IsNot Nothing Then
                                                                                     ' The current page's cached build is reused when its
                                                                                     ' controls are still alive, and rebuilt otherwise.
                                                                                     workspacePage.IncludePage(currentPage.GetOrBuildPage())
                                                                                  End If
                                                                               End Sub)
                                                          End Sub)
      End Function


      ''' <summary>
      ''' Builds the trail root, group, then title. For root "Pages", group "Settings" and title
      ''' "Profile" the items are ["Pages","Settings","Profile"], with index 2 selected.
      ''' </summary>
      Private Sub SyncPageBreadcrumb(ByVal currentPage As DRAVOLIOApplicationPageRegistration)
         If _pageBreadcrumb Is Nothing Then Return

         Dim labels As List(Of String) = New List(Of String)()
         labels.Add(If(_breadcrumbRootText.Length = 0, "Pages", _breadcrumbRootText))
         If currentPage IsNot Nothing Then
            If currentPage.GroupName.Length > 0 Then labels.Add(currentPage.GroupName)
            If currentPage.Title.Length > 0 Then labels.Add(currentPage.Title)
         End If

         _updatingBreadcrumbSelection = True
         Try
            _pageBreadcrumb.SetItems(labels)
            ' Selects the last item, or index 0 when only the root is present, while the guard
            ' keeps the change handler from navigating.
            _pageBreadcrumb.WithSelectedIndex(Math.Max(0, labels.Count - 1))
         Finally
            _updatingBreadcrumbSelection = False
         End Try
      End Sub

      Private Sub PageBreadcrumb_SelectedIndexChanged(ByVal sender As Object,
                                                      ByVal e As EventArgs)
         ' Ignores changes raised during SyncPageBreadcrumb and while the breadcrumb is hidden.
         If _disposed OrElse _updatingBreadcrumbSelection OrElse Not _breadcrumbVisible OrElse _pageBreadcrumb Is Nothing Then Return

         Dim selectedIndex As Integer = _pageBreadcrumb.SelectedIndex
         Dim currentPage As DRAVOLIOApplicationPageRegistration = ResolveCurrentPage()
         ' The root item goes to the first registered page. Selecting the last item, the current
         ' page, does nothing.
         If selectedIndex <= 0 Then
            If _pages.Count > 0 Then NavigateTo(_pages(0).PageId)
         ElseIf currentPage IsNot Nothing AndAlso currentPage.GroupName.Length > 0 AndAlso selectedIndex = 1 Then
            Dim firstPage As DRAVOLIOApplicationPageRegistration = ResolveFirstPageInGroup(currentPage.GroupName)
            If firstPage IsNot Nothing Then NavigateTo(firstPage.PageId)
         End If
      End Sub

      ''' <summary>
      ''' Returns the earliest registered page whose group matches without case, or Nothing for a
      ''' blank or unknown group.
      ''' </summary>
      Private Function ResolveFirstPageInGroup(ByVal groupName As String) As DRAVOLIOApplicationPageRegistration
         Dim normalizedGroup As String = NormalizeBreadcrumbText(groupName)
         If normalizedGroup.Length = 0 Then Return Nothing

         For Each page As DRAVOLIOApplicationPageRegistration In _pages
            If page IsNot Nothing AndAlso String.Equals(page.GroupName, normalizedGroup, StringComparison.OrdinalIgnoreCase) Then
               Return page
            End If
         Next
         Return Nothing
      End Function

      Private Shared Function NormalizeBreadcrumbText(ByVal value As String) As String
         Return If(value, String.Empty).Trim()
      End Function

      ''' <summary>
      ''' Returns Nothing when no page is current or when the stored id no longer resolves, such as
      ''' after ClearPages.
      ''' </summary>
      Private Function ResolveCurrentPage() As DRAVOLIOApplicationPageRegistration
         If _currentPageId.Length = 0 Then Return Nothing

         Dim page As DRAVOLIOApplicationPageRegistration = Nothing
         If _pageById.TryGetValue(_currentPageId, page) Then
            Return page
         End If
         Return Nothing
      End Function

      ''' <summary>
      ''' Rebuilds the tree from scratch. Groups become expanded roots in order of first appearance.
      ''' Pages A(group X), B and C(group X) give roots X[A, C] and B.
      ''' </summary>
      Private Sub RebuildNavigationTree()
         _nodePageIds.Clear()
         _navigationTree.ClearNodes()

         ' Group matching ignores case, so "Tools" and "tools" share one root node, whose text
         ' comes from the first page in that group.
         Dim groupNodes As Dictionary(Of String, DRAVOLIOTreeNode) = New Dictionary(Of String, DRAVOLIOTreeNode)(StringComparer.OrdinalIgnoreCase)
         For Each page As DRAVOLIOApplicationPageRegistration In _pages
            Dim groupNode As DRAVOLIOTreeNode = Nothing
            If page.GroupName.Length > 0 Then
               If Not groupNodes.TryGetValue(page.GroupName, groupNode) Then
                  groupNode = _navigationTree.AddRoot(page.GroupName)
                  groupNode.IsExpanded = True
                  groupNodes.Add(page.GroupName, groupNode)
               End If

               Dim pageNode As DRAVOLIOTreeNode = groupNode.AddChild(page.Title)
               ' The page id is kept both on the node and in _nodePageIds. The selection handler
               ' reads the id from the dictionary.
               pageNode.Tag = page.PageId
               _nodePageIds(pageNode) = page.PageId
            Else
               Dim pageNode As DRAVOLIOTreeNode = _navigationTree.AddRoot(page.Title)
               pageNode.Tag = page.PageId
               _nodePageIds(pageNode) = page.PageId
            End If
         Next

         ' Re-selects the current page's node, because clearing the nodes dropped the previous
         ' selection.
         SyncNavigationSelection()
      End Sub


      ''' <summary>
      ''' Selects the tree node of the current page and leaves the selection as it is when no node
      ''' matches. The Finally clears the guard on every early return.
      ''' </summary>
      Private Sub SyncNavigationSelection()
         If _updatingNavigationSelection Then Return
         _updatingNavigationSelection = True
         Try
            For Each entry As KeyValuePair(Of DRAVOLIOTreeNode, String) In _nodePageIds
               If String.Equals(entry.Value, _currentPageId, StringComparison.OrdinalIgnoreCase) Then
                  ' Skips setting the node that is already selected, which avoids a redundant
                  ' selection change.
                  If ReferenceEquals(_navigationTree.SelectedNode, entry.Key) Then Return
                  _navigationTree.SelectedNode = entry.Key
                  Return
               End If
            Next
         Finally
            _updatingNavigationSelection = False
         End Try
      End Sub

      Private Sub RebuildNavigationRailBindings()
         For Each binding As NavigationRailBinding In _navigationRailBindings
            RebuildNavigationRailBinding(binding.Rail)
         Next
      End Sub

      ''' <summary>
      ''' Replaces the rail's items with one per page, keyed by page id, and reselects the current
      ''' page. The guard stops the rail's change event from navigating during the refill.
      ''' </summary>
      Private Sub RebuildNavigationRailBinding(ByVal rail As DRAVOLIONavigationRail)
         If rail Is Nothing Then Return

         _updatingNavigationRailSelection = True
         Try
            rail.ClearItems()
            For Each page As DRAVOLIOApplicationPageRegistration In _pages
               ' Grouped pages get a "Group / Title" label, for example "Settings / Profile",
               ' because the rail is flat.
               Dim label As String = If(page.GroupName.Length > 0, page.GroupName & " / " & page.Title, page.Title)
               rail.AddItem(page.PageId, label, Nothing, Nothing)
            Next
            If _currentPageId.Length > 0 Then rail.SelectItem(_currentPageId)
         Finally
            _updatingNavigationRailSelection = False
         End Try
      End Sub

      Private Sub SyncNavigationRailBindings()
         ' Returns when a rail refill or selection sync is already running, so a rail event raised
         ' mid-update cannot start a second pass.
         If _updatingNavigationRailSelection Then Return

         _updatingNavigationRailSelection = True
         Try
            For Each binding As NavigationRailBinding In _navigationRailBindings
               If binding.Rail IsNot Nothing AndAlso _currentPageId.Length > 0 Then
                  binding.Rail.SelectItem(_currentPageId)
               End If
            Next
         Finally
            _updatingNavigationRailSelection = False
         End Try
      End Sub

      Private Sub ReleaseNavigationRailBinding(ByVal rail As DRAVOLIONavigationRail)
         If rail Is Nothing Then Return

         ' Walks backwards so RemoveAt does not shift entries that are still to be checked. Every
         ' binding held for that rail is removed and unhooked.
         For index As Integer = _navigationRailBindings.Count - 1 To 0 Step -1
            Dim binding As NavigationRailBinding = _navigationRailBindings(index)
            If ReferenceEquals(binding.Rail, rail) Then
               RemoveHandler rail.SelectedItemChanged, binding.Handler
               _navigationRailBindings.RemoveAt(index)
            End If
         Next
      End Sub

      Private Sub NavigationRail_SelectedItemChanged(ByVal rail As DRAVOLIONavigationRail)
         If _disposed OrElse _updatingNavigationRailSelection OrElse rail Is Nothing Then Return

         ' Uses the selected item key as a page id. A cleared selection gives an empty key and is
         ' ignored.
         Dim selectedPageId As String = DRAVOLIOApplicationPageRegistration.NormalizePageId(rail.SelectedItemKey)
         If selectedPageId.Length = 0 Then Return
         NavigateTo(selectedPageId)
      End Sub

      Private Sub NavigationTree_SelectedNodeChanged(ByVal sender As Object,
                                                     ByVal e As EventArgs)
         ' Ignores selections made by SyncNavigationSelection. Clicks on group nodes find no page
         ' id and are dropped.
         If _disposed OrElse _updatingNavigationSelection Then Return
         Dim node As DRAVOLIOTreeNode = _navigationTree.SelectedNode
         If node Is Nothing Then Return

         Dim pageId As String = Nothing
         If _nodePageIds.TryGetValue(node, pageId) Then
            NavigateTo(pageId)
         End If
      End Sub

      Private Sub ThrowIfDisposed()
         If _disposed Then
            Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationPageHost))
         End If
         ' Also throws once the owning window is disposed, even if Dispose was never called on the
         ' host.
         If _window IsNot Nothing AndAlso _window.IsDisposed Then
            Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindow))
         End If
      End Sub

      ''' <summary>
      ''' Runs once. It unhooks events, drops cached pages, releases the window's retained layout,
      ''' clears state, and then disposes the four controls it created. Each failing step is
      ''' swallowed, so the steps after it still run.
      ''' </summary>
      Public Sub Dispose() Implements IDisposable.Dispose
         If _disposed Then Return
         _disposed = True

         Try
            RemoveHandler _navigationTree.SelectedNodeChanged, AddressOf NavigationTree_SelectedNodeChanged
         Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationPageHost.vb", 502)
         End Try

         ' Unhooks each rail with the exact delegate stored at bind time. The rails themselves
         ' belong to the caller and are not disposed.
         For index As Integer = _navigationRailBindings.Count - 1 To 0 Step -1
            Dim binding As NavigationRailBinding = _navigationRailBindings(index)
            If binding IsNot Nothing AndAlso binding.Rail IsNot Nothing Then
               Try
                  RemoveHandler binding.Rail.SelectedItemChanged, binding.Handler
               Catch ex As Exception
                  DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationPageHost.vb", 512)
               End Try
            End If
         Next
         _navigationRailBindings.Clear()

         For Each page As DRAVOLIOApplicationPageRegistration In _pages
            page.InvalidateCachedPage()
         Next
         Try
            ' Releases the window's retained layout before the tree, breadcrumb, title and
            ' description controls it was built with are disposed.
            _window.ControlsCoreForDispose.ReleaseRetainedLayoutForDirectMutationInternal()
         Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOApplicationPageHost.Dispose.RetainedLayout", NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationPageHost.vb", 525)
         End Try

         _pages.Clear()
         _pageById.Clear()
         _nodePageIds.Clear()
         _currentPageId = String.Empty
         _isShown = False
         DisposeOwnedPageHostControl(_navigationTree, "NavigationTree")
         DisposeOwnedPageHostControl(_pageBreadcrumb, "PageBreadcrumb")
         DisposeOwnedPageHostControl(_pageTitle, "PageTitle")
         DisposeOwnedPageHostControl(_pageDescription, "PageDescription")
      End Sub

      ''' <summary>
      ''' Disposes one control created by this host. A thrown exception is reported under the given
      ''' owner name and does not stop the remaining disposals.
      ''' </summary>
      Private Shared Sub DisposeOwnedPageHostControl(ByVal control As DRAVOLIOControlBase, ByVal ownerName As String)
         If control Is Nothing Then Return

         Try
            control.Dispose()
         Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOApplicationPageHost.Dispose." & If(ownerName, "Control"), NameOf(DisposeOwnedPageHostControl), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationPageHost.vb", 549)
         End Try
      End Sub

      ''' <summary>
      ''' Pairs a bound rail with its delegate so RemoveHandler can detach that same delegate.
      ''' </summary>
      Private NotInheritable Class NavigationRailBinding
         Friend Sub New(ByVal rail As DRAVOLIONavigationRail,
                        ByVal handler As System.EventHandler)
            Me.Rail = rail
            Me.Handler = handler
         End Sub

         Friend ReadOnly Property Rail() As DRAVOLIONavigationRail
         Friend ReadOnly Property Handler() As System.EventHandler
      End Class
   End Class
End Namespace
