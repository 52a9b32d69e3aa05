' Builds the file explorer's navigation toolbar on DRAVOLIOToolbar. The constructor adds five
' outline icon buttons, a spacer, a path display box and a right-aligned search box. Clicks arrive
' through the base ButtonClicked event and are turned into one typed event per button by matching
' item ids. Search edits are re-raised as SearchTextChanged. The owner sets navigation
' availability through the Can* properties, and each change to them or to the bar's own Enabled
' state runs SyncChildEnabledState, so the children reflect both. Tab and typed text pull focus
' into the search box.
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIOFileExplorerNavigationBar
        Inherits DRAVOLIOToolbar

        Private ReadOnly _btnBack As GlyphButton
        Private ReadOnly _btnForward As GlyphButton
        Private ReadOnly _btnUp As GlyphButton
        Private ReadOnly _btnRefresh As GlyphButton
        Private ReadOnly _searchBox As DRAVOLIOSearchTextBox
        Private ReadOnly _btnView As GlyphButton
        Private ReadOnly _pathBox As DRAVOLIOPathDisplayBox
        ''' <summary>
        ''' Back, Forward and Up start False, so those buttons stay unavailable until the owner sets
        ''' the matching Can* property. Refresh starts True.
        ''' </summary>
        Private _canGoBack As Boolean
        Private _canGoForward As Boolean
        Private _canGoUp As Boolean
        Private _canRefresh As Boolean = True

        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFileExplorerNavigationBar))

        Friend Event ViewRequested As EventHandler
        Friend Event BackRequested As EventHandler
        Friend Event ForwardRequested As EventHandler
        Friend Event UpRequested As EventHandler
        Friend Event RefreshRequested As EventHandler
        Friend Event SearchTextChanged As EventHandler

        Friend Sub New()
            ' Layout metrics are set before any item is added. The ids passed to
            ' AddIconButtonInternal are the exact strings matched in OnToolbarButtonClicked, so
            ' renaming one here silently stops its event.
            HorizontalPaddingDip = 10.0F
            VerticalInsetDip = 3.0F
            GapDip = 6.0F
            ItemHeightDip = 28.0F

            _btnBack = AddIconButtonInternal("Back", DRAVOLIOIconKind.Back, 0.0F, DRAVOLIOToolbarItemAlignment.Left, DRAVOLIOIconStyle.Outline)
            _btnForward = AddIconButtonInternal("Forward", DRAVOLIOIconKind.Forward, 0.0F, DRAVOLIOToolbarItemAlignment.Left, DRAVOLIOIconStyle.Outline)
            _btnUp = AddIconButtonInternal("Up", DRAVOLIOIconKind.Up, 0.0F, DRAVOLIOToolbarItemAlignment.Left, DRAVOLIOIconStyle.Outline)
            _btnRefresh = AddIconButtonInternal("Refresh", DRAVOLIOIconKind.Refresh, 0.0F, DRAVOLIOToolbarItemAlignment.Left, DRAVOLIOIconStyle.Outline)
            _btnView = AddIconButtonInternal("View", DRAVOLIOIconKind.DetailsView, 0.0F, DRAVOLIOToolbarItemAlignment.Left, DRAVOLIOIconStyle.Outline)

            AddSpacer("NavigationToPathGap", 10.0F, DRAVOLIOToolbarItemAlignment.Left)

            _pathBox = New DRAVOLIOPathDisplayBox() With {.Name = "ExplorerPathBox"}
            ' Added with Fill sizing, in contrast to the Fixed 220-wide, right-aligned search box.
            ' It is created directly so it can be named and exposed through PathControl.
            AddControl("Path", _pathBox, 0.0F, DRAVOLIOToolbarItemSizing.Fill, DRAVOLIOToolbarItemAlignment.Left, 160.0F, 0.0F)

            _searchBox = AddSearchBox("Search", "Search in current folder...", 220.0F, DRAVOLIOToolbarItemSizing.Fixed, DRAVOLIOToolbarItemAlignment.Right, 120.0F, 0.0F)

            ' Dispose removes these three subscriptions using the same method targets, so any
            ' handler added here needs a matching RemoveHandler there.
            AddHandler ButtonClicked, AddressOf OnToolbarButtonClicked
            AddHandler _searchBox.TextChanged, AddressOf OnSearchBoxTextChanged
            AddHandler _searchBox.GotFocus, AddressOf OnSearchBoxGotFocus

            ' Runs last because it touches every button and the search box, which are only all
            ' assigned at this point. It also applies the initial Can* values, so Back, Forward
            ' and Up start with EnabledEx False.
            SyncChildEnabledState()
        End Sub

        Friend Property PathText As String
            Get
                Return _pathBox.Text
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string.
                _pathBox.Text = If(value, String.Empty)
            End Set
        End Property

        Friend ReadOnly Property PathControl As DRAVOLIOPathDisplayBox
            Get
                Return _pathBox
            End Get
        End Property

        Friend ReadOnly Property SearchControl As DRAVOLIOSearchTextBox
            Get
                Return _searchBox
            End Get
        End Property

        Friend Property CanGoBack As Boolean
            Get
                Return _canGoBack
            End Get
            Set(value As Boolean)
                ' Syncing only on a real change avoids reapplying state to all six children on
                ' every update. The other Can* setters follow the same pattern.
                If _canGoBack <> value Then
                    _canGoBack = value
                    SyncChildEnabledState()
                End If
            End Set
        End Property

        Friend Property CanGoForward As Boolean
            Get
                Return _canGoForward
            End Get
            Set(value As Boolean)
                If _canGoForward <> value Then
                    _canGoForward = value
                    SyncChildEnabledState()
                End If
            End Set
        End Property

        Friend Property CanGoUp As Boolean
            Get
                Return _canGoUp
            End Get
            Set(value As Boolean)
                If _canGoUp <> value Then
                    _canGoUp = value
                    SyncChildEnabledState()
                End If
            End Set
        End Property

        Friend Property CanRefresh As Boolean
            Get
                Return _canRefresh
            End Get
            Set(value As Boolean)
                If _canRefresh <> value Then
                    _canRefresh = value
                    SyncChildEnabledState()
                End If
            End Set
        End Property

        Friend Property SearchText As String
            Get
                Return _searchBox.Text
            End Get
            Set(value As String)
                Dim newText As String = If(value, String.Empty)
                ' Only an exact ordinal match skips the write, so a no-op assignment does not
                ' touch the search box. For example, "Docs" and "docs" differ, so assigning "docs"
                ' over "Docs" still updates the box.
                If Not String.Equals(_searchBox.Text, newText, StringComparison.Ordinal) Then
                    _searchBox.Text = newText
                End If
            End Set
        End Property

        Friend Property SearchPlaceholder As String
            Get
                Return _searchBox.Placeholder
            End Get
            Set(value As String)
                _searchBox.Placeholder = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Returns False with bounds left as SKRect.Empty when the View button is missing, hidden,
        ''' or its resolved anchor is empty or no more than 1 unit in either dimension. For example,
        ''' a 1 × 28 anchor is rejected, while a 28 × 28 anchor is returned.
        ''' </summary>
        Friend Function TryGetViewButtonBoundsLogical(ByRef bounds As SKRect) As Boolean
            bounds = SKRect.Empty
            If _btnView Is Nothing Then
                Return False
            End If
            If Not _btnView.Visible Then
                Return False
            End If

            Dim anchor As SKRect = DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorLogical(_btnView)
            If anchor.IsEmpty OrElse anchor.Width <= 1.0F OrElse anchor.Height <= 1.0F Then
                Return False
            End If

            bounds = anchor
            Return True
        End Function

        Friend ReadOnly Property ViewButtonInternal As GlyphButton
            Get
                Return _btnView
            End Get
        End Property

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Returns False without handling when there is no theme context or the bar is disabled.
        ''' Tab is always consumed and moves focus to the search box. Enter is consumed only while
        ''' the search box has keyboard focus. Every other key, and Enter otherwise, goes to the
        ''' base toolbar.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            If ctx Is Nothing OrElse Not Enabled Then
                Return False
            End If

            Select Case keyCode
                Case Keys.Tab
                    RequestFocus(_searchBox)
                    Return True
                Case Keys.Enter
                    If _searchBox.HasKeyboardFocus Then
                        Return True
                    End If
            End Select

            Return MyBase.OnKeyDown(ctx, keyCode)
        End Function

        ''' <summary>
        ''' Any non-empty text moves focus to the search box, but the method still returns False,
        ''' leaving the input unhandled at this level.
        ''' </summary>
        Protected Overrides Function OnTextInput(ctx As DRAVOLIOThemeContext, text As String) As Boolean
            If ctx Is Nothing Then
                Return False
            End If
            If String.IsNullOrEmpty(text) Then
                Return False
            End If
            RequestFocus(_searchBox)
            Return False
        End Function

        ''' <summary>
        ''' The base handler runs first, so Enabled already holds the new value when the children
        ''' are synced.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged()
            MyBase.OnEnabledChanged()
            SyncChildEnabledState()
        End Sub

        ''' <summary>
        ''' Sets two flags per child. Enabled mirrors the bar for all five buttons and the search
        ''' box. EnabledEx also requires the matching Can* flag, except for View, which has no flag.
        ''' For example, with the bar enabled and CanGoBack False, Back ends with Enabled True and
        ''' EnabledEx False. The path box is left untouched.
        ''' </summary>
        Private Sub SyncChildEnabledState()
            Dim isEnabled As Boolean = Enabled
            _btnBack.Enabled = isEnabled
            _btnForward.Enabled = isEnabled
            _btnUp.Enabled = isEnabled
            _btnRefresh.Enabled = isEnabled
            _btnView.Enabled = isEnabled
            _searchBox.Enabled = isEnabled

            _btnBack.EnabledEx = isEnabled AndAlso _canGoBack
            _btnForward.EnabledEx = isEnabled AndAlso _canGoForward
            _btnUp.EnabledEx = isEnabled AndAlso _canGoUp
            _btnRefresh.EnabledEx = isEnabled AndAlso _canRefresh
            _btnView.EnabledEx = isEnabled
        End Sub

        ''' <summary>
        ''' Null arguments and ids not listed here raise nothing.
        ''' </summary>
        Private Sub OnToolbarButtonClicked(sender As Object, e As DRAVOLIOToolbarButtonClickedEventArgs)
            If e Is Nothing Then
                Return
            End If

            Select Case e.Id
                Case "Back"
                    RaiseEvent BackRequested(Me, EventArgs.Empty)
                Case "Forward"
                    RaiseEvent ForwardRequested(Me, EventArgs.Empty)
                Case "Up"
                    RaiseEvent UpRequested(Me, EventArgs.Empty)
                Case "Refresh"
                    RaiseEvent RefreshRequested(Me, EventArgs.Empty)
                Case "View"
                    RaiseEvent ViewRequested(Me, EventArgs.Empty)
            End Select
        End Sub

        ''' <summary>
        ''' Re-raised with the bar as sender and empty arguments, so handlers read the current value
        ''' from SearchText.
        ''' </summary>
        Private Sub OnSearchBoxTextChanged(sender As Object, e As EventArgs)
            RaiseEvent SearchTextChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub OnSearchBoxGotFocus(sender As Object, e As EventArgs)
            ' Routes the box's own focus gain through the toolbar's RequestFocus, the same call
            ' the Tab and text-input paths use.
            RequestFocus(_searchBox)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Each RemoveHandler has its own Try, so a failure on one does not skip the rest.
            ' Exceptions go to SwallowDisposeCleanup instead of leaving Dispose.
            If disposing Then
                Try
                    RemoveHandler ButtonClicked, AddressOf OnToolbarButtonClicked
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\FileExplorer\Toolbar\DRAVOLIOFileExplorerNavigationBar.vb", 339)
                End Try

                Try
                    RemoveHandler _searchBox.TextChanged, AddressOf OnSearchBoxTextChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\FileExplorer\Toolbar\DRAVOLIOFileExplorerNavigationBar.vb", 345)
                End Try

                Try
                    RemoveHandler _searchBox.GotFocus, AddressOf OnSearchBoxGotFocus
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\FileExplorer\Toolbar\DRAVOLIOFileExplorerNavigationBar.vb", 351)
                End Try
            End If

            ' Called whether or not disposing is True, after the handlers are detached.
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Each fluent size helper passes a size intent to the base SetSize and returns the same
        ''' instance, so calls can be chained after construction.
        ''' </summary>
        Friend Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOFileExplorerNavigationBar
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function WithDefaultSize() As DRAVOLIOFileExplorerNavigationBar
            SetSize(DRAVOLIOSize.Default)
            Return Me
        End Function

        Friend Function WithCompactSize() As DRAVOLIOFileExplorerNavigationBar
            SetSize(DRAVOLIOSize.Compact)
            Return Me
        End Function

        Friend Function WithLargeSize() As DRAVOLIOFileExplorerNavigationBar
            SetSize(DRAVOLIOSize.Large)
            Return Me
        End Function

        Friend Function WithFillWidthSize() As DRAVOLIOFileExplorerNavigationBar
            SetSize(DRAVOLIOSize.FillWidth)
            Return Me
        End Function

        Friend Function WithHugContentSize() As DRAVOLIOFileExplorerNavigationBar
            SetSize(DRAVOLIOSize.HugContent)
            Return Me
        End Function

    End Class

End Namespace
