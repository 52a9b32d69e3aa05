Imports System
Imports Privarex.UI.Icons
Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' DRAVOLIOFilePickerNavigationBar
    ''' -
    ''' FilePicker-specific navigation toolbar composed on top of the generic component.
    ''' It owns path text state, directional navigation buttons state, and semantic
    ''' navigation events while delegating button chrome and layout to DRAVOLIOToolbar.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilePickerNavigationBar
        Inherits DRAVOLIOToolbar

        ''' <summary>
        ''' Resolved once per type, when the class is first used.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFilePickerNavigationBar))

        ''' <summary>
        ''' The buttons are kept so SyncChildEnabledState can set both enablement flags on each one.
        ''' </summary>
        Private ReadOnly _btnBack As GlyphButton
        Private ReadOnly _btnForward As GlyphButton
        Private ReadOnly _btnUp As GlyphButton
        Private ReadOnly _btnRefresh As GlyphButton
        Private ReadOnly _pathBox As DRAVOLIOPathDisplayBox

        Private _canGoBack As Boolean
        Private _canGoForward As Boolean
        Private _canGoUp As Boolean
        ''' <summary>
        ''' Refresh starts available. Back, forward and up stay unavailable until the host sets
        ''' them.
        ''' </summary>
        Private _canRefresh As Boolean = True

        Friend Event BackRequested As EventHandler
        Friend Event ForwardRequested As EventHandler
        Friend Event UpRequested As EventHandler
        Friend Event RefreshRequested As EventHandler

        '----------------------------------------------------------------------
        ' CONSTRUCTOR
        ' SUMMARY: Initializes a new instance of DRAVOLIOFilePickerNavigationBar.
        '----------------------------------------------------------------------
        Friend Sub New()
            ' Toolbar metrics are set before any item is added.
            Me.HorizontalPaddingDip = 10.0F
            Me.VerticalInsetDip = 3.0F
            Me.GapDip = 8.0F
            Me.ItemHeightDip = 28.0F

            Me._pathBox = New DRAVOLIOPathDisplayBox() With {
                .Name = "FilePickerPathBox"
            }

            ' The path box is left-aligned and fills its space, while all four buttons are added
            ' with right alignment.
            Me.AddControl("Path",
                          Me._pathBox,
                          0.0F,
                          DRAVOLIOToolbarItemSizing.Fill,
                          DRAVOLIOToolbarItemAlignment.Left,
                          220.0F,
                          0.0F)

            ' These id strings are the ones matched in OnToolbarButtonClicked. Renaming one
            ' without the other stops its event from being raised.
            Me._btnBack = Me.AddIconButtonInternal("Back",
                                                   DRAVOLIOIconKind.Back,
                                                   0.0F,
                                                   DRAVOLIOToolbarItemAlignment.Right,
                                                   DRAVOLIOIconStyle.Outline)

            Me._btnForward = Me.AddIconButtonInternal("Forward",
                                                      DRAVOLIOIconKind.Forward,
                                                      0.0F,
                                                      DRAVOLIOToolbarItemAlignment.Right,
                                                      DRAVOLIOIconStyle.Outline)

            Me._btnUp = Me.AddIconButtonInternal("Up",
                                                 DRAVOLIOIconKind.Up,
                                                 0.0F,
                                                 DRAVOLIOToolbarItemAlignment.Right,
                                                 DRAVOLIOIconStyle.Outline)

            Me._btnRefresh = Me.AddIconButtonInternal("Refresh",
                                                      DRAVOLIOIconKind.Refresh,
                                                      0.0F,
                                                      DRAVOLIOToolbarItemAlignment.Right,
                                                      DRAVOLIOIconStyle.Outline)
            ' The handler is wired only after all buttons exist.
            AddHandler Me.ButtonClicked, AddressOf Me.OnToolbarButtonClicked
            ' Must run after all five fields are assigned, because it dereferences each of them.
            Me.SyncChildEnabledState()
        End Sub

        '----------------------------------------------------------------------
        ' PATH TEXT
        ' SUMMARY: Gets or sets the readonly navigation bar path display, 
        '          converting a null input to an empty string.
        '----------------------------------------------------------------------
        Friend Property PathText As String
            Get
                Return Me._pathBox.Text
            End Get
            Set(ByVal value As String)
                ' Nothing becomes an empty string, so this setter never passes Nothing to the path
                ' box.
                Me._pathBox.Text = If(value, String.Empty)
            End Set
        End Property

        Friend ReadOnly Property PathControl As DRAVOLIOPathDisplayBox
            Get
                ' Returns the path box instance itself, so callers can change it directly.
                Return Me._pathBox
            End Get
        End Property

        '----------------------------------------------------------------------
        ' CAN GO BACK
        ' SUMMARY: Gets or sets the back navigation capability state.
        '----------------------------------------------------------------------
        Friend Property CanGoBack As Boolean
            Get
                Return Me._canGoBack
            End Get
            Set(ByVal value As Boolean)
                ' Resyncs only on an actual change. The other capability setters follow the same
                ' pattern.
                If Me._canGoBack <> value Then
                    Me._canGoBack = value
                    Me.SyncChildEnabledState()
                End If
            End Set
        End Property

        '----------------------------------------------------------------------
        ' CAN GO FORWARD
        ' SUMMARY: Gets or sets the forward navigation capability state
        '----------------------------------------------------------------------
        Friend Property CanGoForward As Boolean
            Get
                Return Me._canGoForward
            End Get
            Set(ByVal value As Boolean)
                If Me._canGoForward <> value Then
                    Me._canGoForward = value
                    Me.SyncChildEnabledState()
                End If
            End Set
        End Property

        '----------------------------------------------------------------------
        ' CAN GO UP
        ' SUMMARY: Gets or sets move-up navigation capability state.
        '----------------------------------------------------------------------
        Friend Property CanGoUp As Boolean
            Get
                Return Me._canGoUp
            End Get
            Set(ByVal value As Boolean)
                If Me._canGoUp <> value Then
                    Me._canGoUp = value
                    Me.SyncChildEnabledState()
                End If
            End Set
        End Property

        '----------------------------------------------------------------------
        ' CAN REFRESH
        ' SUMMARY: Gets or sets the refresh capability state.
        '----------------------------------------------------------------------
        Friend Property CanRefresh As Boolean
            Get
                Return Me._canRefresh
            End Get
            Set(ByVal value As Boolean)
                If Me._canRefresh <> value Then
                    Me._canRefresh = value
                    Me.SyncChildEnabledState()
                End If
            End Set
        End Property

        '----------------------------------------------------------------------
        ' WANTS KEYBOARD FOCUS
        ' SUMMARY: Opts the navigation bar out of keyboard focus.
        '----------------------------------------------------------------------
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        '----------------------------------------------------------------------
        ' ON ENABLED CHANGED
        ' SUMMARY: Synchronizes child control enabled state, setting Enabled and EnabledEx accordingly.
        '----------------------------------------------------------------------
        Protected Overrides Sub OnEnabledChanged()
            ' Children follow the bar's own Enabled after every change.
            MyBase.OnEnabledChanged()
            Me.SyncChildEnabledState()
        End Sub

        ''' <summary>
        ''' SYNC CHILD ENABLED STATE
        ''' </summary>
        ''' <remarks>
        ''' Distinguishes between two enablement concepts:<br/>
        ''' <list type="bullet">
        ''' <item> GlyphButton.Enabled represents parent-driven enablement, such as disabled FilePicker
        ''' state, modal blocking, or a compatibility organizer.</item>
        ''' <item> GlyphButton.EnabledEx represents navigation availability, such 
        '''           as whether back, forward, up, or refresh can currently run.</item>
        ''' </list>
        ''' </remarks>
        Private Sub SyncChildEnabledState()
            ' EnabledEx can be true only while the bar is enabled. Because the capability flags
            ' are stored separately, a flag that is true while the bar is disabled takes effect
            ' again once the bar is re-enabled.
            Dim parentEnabled As Boolean = Me.Enabled

            Me._btnBack.Enabled = parentEnabled
            Me._btnForward.Enabled = parentEnabled
            Me._btnUp.Enabled = parentEnabled
            Me._btnRefresh.Enabled = parentEnabled

            Me._btnBack.EnabledEx =
                parentEnabled AndAlso Me._canGoBack
            Me._btnForward.EnabledEx =
                parentEnabled AndAlso Me._canGoForward
            Me._btnUp.EnabledEx =
                parentEnabled AndAlso Me._canGoUp
            Me._btnRefresh.EnabledEx =
                parentEnabled AndAlso Me._canRefresh

            ' The path box has no capability flag and follows the bar alone.
            Me._pathBox.Enabled = parentEnabled
        End Sub

        '----------------------------------------------------------------------
        ' ON BUTTON CLICKED
        ' SUMMARY: Handles button clicked, inspecting the event and raising the appropriate navigation event.
        '----------------------------------------------------------------------
        Private Sub OnToolbarButtonClicked(ByVal sender As Object,
                                           ByVal e As DRAVOLIOToolbarButtonClickedEventArgs)
            ' Ids other than the four button ids raise nothing.
            If e Is Nothing Then Exit Sub

            Select Case e.Id
                Case "Back"
                    RaiseEvent BackRequested(Me, EventArgs.Empty)
                Case "Forward"
                    RaiseEvent ForwardRequested(Me, EventArgs.Empty)
                Case "Up"
                    RaiseEvent UpRequested(Me, EventArgs.Empty)
                Case "Refresh"
                    RaiseEvent RefreshRequested(Me, EventArgs.Empty)
            End Select
        End Sub

        '----------------------------------------------------------------------
        ' DISPOSE
        ' SUMMARY: Releases resources and unregisters event handlers.
        '----------------------------------------------------------------------
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                Try
                    ' The handler is detached only on explicit disposal; the base Dispose runs in
                    ' every case.
                    RemoveHandler Me.ButtonClicked, AddressOf Me.OnToolbarButtonClicked
                Catch ex As Exception
                    ' Cleanup failures go to the silencer instead of escaping Dispose.
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\FilePicker\Toolbar\DRAVOLIOFilePickerNavigationBar.vb", 223)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        '----------------------------------------------------------------------
        ' WITH SIZE
        ' SUMMARY: Sets the navigation bar size and returns the current instance.
        '----------------------------------------------------------------------
        Friend Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOFilePickerNavigationBar
            ' Fluent setter that returns this instance for chaining. The preset variants below do
            ' the same with fixed sizes.
            Me.SetSize(sizeIntent)
            Return Me
        End Function

        '----------------------------------------------------------------------
        ' WITH DEFAULT SIZE
        ' SUMMARY: Sets the navigation bar size to default and returns the current instance.
        '----------------------------------------------------------------------
        Friend Function WithDefaultSize() As DRAVOLIOFilePickerNavigationBar
            Me.SetSize(DRAVOLIOSize.Default)
            Return Me
        End Function

        '----------------------------------------------------------------------
        ' WITH COMPACT SIZE
        ' SUMMARY: Sets the navigation bar size to compact and returns the current instance.
        '----------------------------------------------------------------------
        Friend Function WithCompactSize() As DRAVOLIOFilePickerNavigationBar
            Me.SetSize(DRAVOLIOSize.Compact)
            Return Me
        End Function

        '----------------------------------------------------------------------
        ' WITH LARGE SIZE
        ' SUMMARY: Sets the navigation bar size to large and returns the current instance.
        '----------------------------------------------------------------------
        Friend Function WithLargeSize() As DRAVOLIOFilePickerNavigationBar
            Me.SetSize(DRAVOLIOSize.Large)
            Return Me
        End Function

        '----------------------------------------------------------------------
        ' WITH FILL WIDTH SIZE
        ' SUMMARY: Sets the navigation bar size to FillWidth and returns the current instance.
        '----------------------------------------------------------------------
        Friend Function WithFillWidthSize() As DRAVOLIOFilePickerNavigationBar
            Me.SetSize(DRAVOLIOSize.FillWidth)
            Return Me
        End Function

        '----------------------------------------------------------------------
        ' WITH HUG CONTENT SIZE
        ' SUMMARY: Sets the navigation bar size to hug content and returns the current instance.
        '----------------------------------------------------------------------
        Friend Function WithHugContentSize() As DRAVOLIOFilePickerNavigationBar
            Me.SetSize(DRAVOLIOSize.HugContent)
            Return Me
        End Function

    End Class
End Namespace
