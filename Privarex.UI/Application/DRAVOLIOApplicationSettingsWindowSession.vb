' Hosts the application settings page in its own borderless WinForms form, centred over the owning
' window, with a separate DRAVOLIOApplication that renders the chrome, soft shadow and top bar.
' The constructor builds everything in order: page options, form, application window, top bar,
' draw hook, and then the settings page. If the page cannot be built, the constructor disposes
' what it created and throws. Closing the form by Escape, page request or Close raises FormClosed,
' which disposes the session. After disposal Show and Activate throw, and Close and page requests
' do nothing.
Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Privarex.UI.Components
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Timing

Namespace Application
    ''' <summary>
    ''' Represents an internal owned settings-window session created through DRAVOLIO instead of requiring application code to create and manage a raw WinForms window directly.
    '''
    ''' This is an internal module implementation detail. Runtime settings windows inherit the
    ''' chrome, shadow, rendering and menu installed by DRAVOLIO.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationSettingsWindowSession
        Implements IDisposable

        ''' <summary>
        ''' Source of the owner form, read again on each Show because the owner form may change or
        ''' be disposed between construction and showing.
        ''' </summary>
        Private ReadOnly _ownerWindow As DRAVOLIOApplicationWindow
        Private ReadOnly _pageOptions As DRAVOLIOApplicationSettingsPageOptions
        Private ReadOnly _form As Form
        ''' <summary>
        ''' An application created and owned by this session alone, separate from the owner's, so
        ''' disposing it here does not touch the owning window.
        ''' </summary>
        Private ReadOnly _application As DRAVOLIOApplication
        Private ReadOnly _window As DRAVOLIOApplicationWindow
        Private ReadOnly _topBar As DRAVOLIOTopBarComponent
        ''' <summary>
        ''' Stays None unless the page calls RequestCloseFromPage, so a close by Escape, the menu or
        ''' Close leaves it as None.
        ''' </summary>
        Private _closeReason As DRAVOLIOApplicationSettingsCloseReason = DRAVOLIOApplicationSettingsCloseReason.None
        Private _disposed As Boolean

        Friend Sub New(ownerWindow As DRAVOLIOApplicationWindow, pageOptions As DRAVOLIOApplicationSettingsPageOptions)
            If ownerWindow Is Nothing Then
                Throw New ArgumentNullException(NameOf(ownerWindow))
            End If
            If ownerWindow.IsDisposed Then
                Throw New ArgumentException("The owning DRAVOLIOApplicationWindow is disposed.", NameOf(ownerWindow))
            End If

            _ownerWindow = ownerWindow
            ' Normalized options with fixed flags; the page calls back into this session through
            ' CloseRequested to close the form.
            _pageOptions = PreparePageOptions(pageOptions)
            _pageOptions.CloseRequested = AddressOf RequestCloseFromPage
            ' The form must exist first because the session's own DRAVOLIOApplication hosts its window
            ' on it.
            _form = CreateOwnedForm(ownerWindow, _pageOptions)

            ' The window fills the form; the page, shadow, top bar and draw hook are all attached
            ' to this window.
            _application = DRAVOLIOApplication.Create()
            _window = _application.CreateWindow(_form, DockStyle.Fill, True, True, Nothing)
            _window.Chrome.UseSoftShadow(DRAVOLIOWindowChromeOptions.SoftRounded())
            _topBar = CreateTopBar(_form.Text)
            _window.Shell.AttachTopBar(_topBar, AddressOf ResolveTopBarLogicalRect, True)
            AddHandler _window.Rendering.BeforeControls, AddressOf DrawTopBar

            AddHandler _form.FormClosed, AddressOf SettingsForm_FormClosed

            ' Any exception or unsuccessful result disposes the half-built session before
            ' throwing, so the form and application are not left alive.
            Dim pageResult As DRAVOLIOApplicationSettingsPageResult = Nothing
            Try
                pageResult = _window.Settings.ShowApplicationSettingsPage(_pageOptions)
            Catch
                Dispose()
                Throw
            End Try
            If pageResult Is Nothing OrElse Not pageResult.Succeeded Then
                Dispose()
                Throw New InvalidOperationException("DRAVOLIO Application settings window could not build its settings page.")
            End If
        End Sub

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Friend ReadOnly Property CloseReason As DRAVOLIOApplicationSettingsCloseReason
            Get
                Return _closeReason
            End Get
        End Property

        Friend ReadOnly Property Window As DRAVOLIOApplicationWindow
            Get
                Return _window
            End Get
        End Property

        ''' <summary>
        ''' Uses the owner only when it resolves and is not disposed; otherwise the form is shown
        ''' without an owner instead of failing.
        ''' </summary>
        Friend Sub Show()
            ThrowIfDisposed()
            Dim owner As Form = Nothing
            Try
                owner = _ownerWindow.OwnerForm
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "ApplicationSettingsWindowSession.Show.ResolveOwner", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                owner = Nothing
            End Try

            If owner IsNot Nothing AndAlso Not owner.IsDisposed Then
                _form.Show(owner)
            Else
                _form.Show()
            End If
        End Sub

        ''' <summary>
        ''' A minimized form is restored first, because Activate alone does not bring it back to
        ''' normal state.
        ''' </summary>
        Friend Sub Activate()
            ThrowIfDisposed()
            If _form.WindowState = FormWindowState.Minimized Then
                _form.WindowState = FormWindowState.Normal
            End If
            _form.Activate()
            _form.BringToFront()
        End Sub

        ''' <summary>
        ''' Closing raises FormClosed, which disposes the session, so a second call returns early.
        ''' </summary>
        Friend Sub Close()
            If _disposed Then
                Return
            End If

            _form.Close()
        End Sub

        ''' <summary>
        ''' Whatever the caller passed, these flags are forced on. The top inset uses the same 43.74
        ''' logical value as the top bar height in ResolveTopBarLogicalRect and DrawTopBar, so all
        ''' three must change together.
        ''' </summary>
        Private Shared Function PreparePageOptions(options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOApplicationSettingsPageOptions
            Dim prepared As DRAVOLIOApplicationSettingsPageOptions = DRAVOLIOApplicationSettingsPageOptions.Normalize(options)
            prepared.ClearExistingControls = True
            prepared.IncludeSizingSection = True
            prepared.IncludeActionButtons = True
            prepared.CloseAfterApply = True
            prepared.CloseAfterCancel = True
            prepared.ChromeTopInsetLogical = 43.74F
            Return prepared
        End Function

        ''' <summary>
        ''' Falls back to the primary screen's working area when there is no usable owner. Example:
        ''' an owner at (100, 50) sized 1000 x 800 puts the 780 x 560 form at (210, 170). If the
        ''' owner is smaller than the form, Math.Max clamps the offset to 0, so the form aligns with
        ''' the owner's top-left corner.
        ''' </summary>
        Private Shared Function CreateOwnedForm(ownerWindow As DRAVOLIOApplicationWindow, options As DRAVOLIOApplicationSettingsPageOptions) As Form
            Dim owner As Form = Nothing
            Try
                owner = ownerWindow.OwnerForm
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "ApplicationSettingsWindowSession.CreateOwnedForm.ResolveOwner", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                owner = Nothing
            End Try

            ' A null or blank title becomes the default title, so the top bar always shows some
            ' text.
            Dim title As String = (If(options.Title, String.Empty)).Trim()
            If title.Length = 0 Then
                title = "Application settings"
            End If

            Dim form As New Form() With {
            .Text = title,
            .FormBorderStyle = FormBorderStyle.None,
            .StartPosition = FormStartPosition.Manual,
            .Size = New Size(780, 560),
            .MinimumSize = New Size(600, 400),
            .ShowIcon = False,
            .ShowInTaskbar = False,
            .ControlBox = False,
            .MaximizeBox = False,
            .MinimizeBox = False,
            .KeyPreview = True
        }

            If owner IsNot Nothing AndAlso Not owner.IsDisposed Then
                form.Location = New Point(
                owner.Left + Math.Max(0, (owner.Width - form.Width) \ 2),
                owner.Top + Math.Max(0, (owner.Height - form.Height) \ 2))
            Else
                Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
                form.Location = New Point(
                area.Left + Math.Max(0, (area.Width - form.Width) \ 2),
                area.Top + Math.Max(0, (area.Height - form.Height) \ 2))
            End If

            ' KeyPreview lets the form see Escape before child controls do; closing here leaves
            ' CloseReason as None.
            AddHandler form.KeyDown, Sub(sender, e)
                                         If e IsNot Nothing AndAlso e.KeyCode = Keys.Escape Then
                                             e.Handled = True
                                             form.Close()
                                         End If
                                     End Sub

            Return form
        End Function

        Private Function CreateTopBar(title As String) As DRAVOLIOTopBarComponent
            Return DRAVOLIOTopBarComponent.Default() _
            .WithTitle(title) _
            .WithoutLogo() _
            .WithMenu(Sub(menu As DRAVOLIODropDownMenuBuilder)
                          menu.AddAction("Close", "window.close", Nothing, True, "", DRAVOLIODropDownMenuItemIntent.Default)
                      End Sub)
        End Function

        ''' <summary>
        ''' Gives the top bar's layout rectangle in logical units: surface pixels divided by DPI.
        ''' For example, 1560 px at DPI 2 gives 780 wide. If the window is gone or has no width, it
        ''' falls back to the form's client width, at least 1.
        ''' </summary>
        Private Function ResolveTopBarLogicalRect() As SkiaSharp.SKRect
            Dim dpi As Single = ResolveDpi()
            Dim logicalWidth As Single = 0F
            If _window IsNot Nothing AndAlso Not _window.IsDisposed Then
                logicalWidth = _window.SurfaceSizePx.Width / dpi
            End If

            If logicalWidth <= 0F Then
                logicalWidth = Math.Max(1, _form.ClientSize.Width)
            End If

            Return New SkiaSharp.SKRect(0F, 0F, logicalWidth, 43.74F)
        End Function

        ''' <summary>
        ''' Runs before the controls are painted, so the bar sits underneath them. Bounds are in
        ''' pixels: at DPI 1.5 the height is 43.74 x 1.5 = 65.61 px. Invalid DPI draws at scale 1.
        ''' </summary>
        Private Sub DrawTopBar(renderContext As DRAVOLIOApplicationRenderContext)
            If _disposed OrElse renderContext Is Nothing OrElse _topBar Is Nothing Then
                Return
            End If

            Dim dpi As Single = renderContext.Dpi
            If dpi <= 0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = 1F
            End If

            Dim topBarBounds As New SkiaSharp.SKRect(0F, 0F, Math.Max(1, renderContext.WidthPx), 43.74F * dpi)
            _window.Rendering.DrawTopBar(
            renderContext,
            _topBar,
            topBarBounds,
            CSng(CDbl(DRAVOLIOVisualClock.Timestamp()) / CDbl(DRAVOLIOTimeProvider.TimestampFrequency)))
        End Sub

        ''' <summary>
        ''' Any failure reading the DPI, and any zero, negative, NaN or infinite value, gives 1 so
        ''' later divisions stay finite.
        ''' </summary>
        Private Function ResolveDpi() As Single
            Dim dpi As Single = 1F
            Try
                If _window IsNot Nothing AndAlso Not _window.IsDisposed Then
                    dpi = _window.Dpi
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "ApplicationSettingsWindowSession.ResolveDpi", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                dpi = 1F
            End Try

            If dpi <= 0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = 1F
            End If
            Return dpi
        End Function

        ''' <summary>
        ''' The reason is stored before closing, so callers can still read CloseReason after
        ''' FormClosed has disposed the session.
        ''' </summary>
        Friend Sub RequestCloseFromPage(reason As DRAVOLIOApplicationSettingsCloseReason)
            If _disposed Then
                Return
            End If

            _closeReason = reason
            _form.Close()
        End Sub

        Private Sub SettingsForm_FormClosed(sender As Object, e As FormClosedEventArgs)
            Dispose()
        End Sub

        ''' <summary>
        ''' The flag is set first, so re-entry through FormClosed while the form is disposed returns
        ''' at once. Handlers are removed before the top bar, application and form are disposed.
        ''' Each step swallows its own exception, so one failure does not skip the later steps.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If
            _disposed = True

            Try
                RemoveHandler _form.FormClosed, AddressOf SettingsForm_FormClosed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try

            Try
                If _window IsNot Nothing Then
                    RemoveHandler _window.Rendering.BeforeControls, AddressOf DrawTopBar
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try

            Try
                If _topBar IsNot Nothing Then
                    _topBar.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try

            Try
                If _application IsNot Nothing Then
                    _application.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try

            Try
                If _form IsNot Nothing AndAlso Not _form.IsDisposed Then
                    _form.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationSettingsWindowSession))
            End If
        End Sub
    End Class
End Namespace
