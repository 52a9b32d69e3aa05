Option Explicit On
Option Strict On
Option Infer Off

Imports System

Imports Privarex.UI.Application

Namespace Application
    ''' <summary>
    ''' Descriptor/lifecycle model for application settings owned by an application window.
    '''
    ''' <para>
    ''' Settings are window-owned active configuration, not a roaming cloud feature and not
    ''' an application-level shared registry.  A settings page is an embedded/direct-page
    ''' layout that is owned by this object.  The default launcher just shows that page in the
    ''' current window, replacing the current window controls.  A separate settings window
    ''' is shown by composing this object with a DRAVOLIO window session.
    ''' </para>
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationWindowSettings
        Implements IDisposable

        Private ReadOnly _window As DRAVOLIOApplicationWindow
        Private _currentPage As DRAVOLIOApplicationSettingsPage
        Private _currentWindowSession As DRAVOLIOApplicationSettingsWindowSession
        Private _disposed As Boolean

        ''' <summary>
        ''' The window is fixed for the object's lifetime; all pages and sessions are created for
        ''' it.
        ''' </summary>
        Friend Sub New(window As DRAVOLIOApplicationWindow)
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If
            _window = window
        End Sub

        ''' <summary>
        ''' Creates an embedded/direct-page descriptor.  This does not show the page.
        ''' </summary>
        Friend Function CreateApplicationSettingsPage(Optional options As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsPage
            ThrowIfDisposed()
            Return DRAVOLIOApplicationSettingsPage.CreateFor(_window, options)
        End Function

        ''' <summary>
        ''' Shows application settings in the current window/page using DRAVOLIO' normal embedded
        ''' settings-page behavior.  The page is kept only when it is shown successfully.
        ''' </summary>
        Friend Function ShowApplicationSettingsPage(Optional options As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsPageResult
            ThrowIfDisposed()
            Return ShowOwnedPage(DRAVOLIOApplicationSettingsPageOptions.Normalize(options))
        End Function

        ''' <summary>
        ''' Shows the application settings page with the sizing section included.
        ''' </summary>
        <Obsolete("Size Profile is now a section inside Application Settings. Use ShowApplicationSettingsPage instead.", False)>
        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
        Friend Function ShowSizingSettingsPage(Optional options As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsPageResult
            ThrowIfDisposed()
            Dim pageOptions As DRAVOLIOApplicationSettingsPageOptions = DRAVOLIOApplicationSettingsPageOptions.Normalize(options)
            pageOptions.IncludeSizingSection = True
            ' With no caller options, preview controls are turned on; otherwise the caller's value
            ' is kept.
            pageOptions.IncludePreviewControls = (options Is Nothing) OrElse pageOptions.IncludePreviewControls
            Return ShowOwnedPage(pageOptions)
        End Function

        ''' <summary>
        ''' Shows application settings in an owned settings window.
        ''' The embedded/direct page is the default and the preferred API.
        ''' </summary>
        Friend Function ShowApplicationSettingsWindow(Optional options As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsWindowSession
            ' At most one settings window exists per owner: the previous session is disposed
            ' before a new one is built. If the constructor throws, no session is stored.
            ThrowIfDisposed()
            DisposeCurrentWindowSession()
            Dim session As New DRAVOLIOApplicationSettingsWindowSession(_window, DRAVOLIOApplicationSettingsPageOptions.Normalize(options))
            _currentWindowSession = session
            session.Show()
            Return session
        End Function

        ''' <summary>
        ''' Compatibility name.  Settings windows are still application settings, not a
        ''' separate standalone settings object.
        ''' </summary>
        <Obsolete("Size Profile is now a section inside Application Settings. Use ShowApplicationSettingsWindow instead.", False)>
        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
        Friend Function ShowSizingSettingsWindow(Optional options As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsWindowSession
            ThrowIfDisposed()
            Dim pageOptions As DRAVOLIOApplicationSettingsPageOptions = DRAVOLIOApplicationSettingsPageOptions.Normalize(options)
            pageOptions.IncludeSizingSection = True
            pageOptions.IncludePreviewControls = (options Is Nothing) OrElse pageOptions.IncludePreviewControls
            Return ShowApplicationSettingsWindow(pageOptions)
        End Function

        ''' <summary>
        ''' Releases the DRAVOLIO-owned settings window but keeps the current controls.
        ''' Use <see cref="DismissApplicationSettingsPage(Boolean)"/> when clearing the current
        ''' page controls is explicitly intended.
        ''' </summary>
        Friend Sub DismissApplicationSettingsWindow()
            ' This only releases the window session; the current page and the window's controls
            ' stay as they are.
            DisposeCurrentWindowSession()
        End Sub

        ''' <summary>
        ''' Releases the current owned settings page descriptor.  Passing clearControls:= True
        ''' clears current window controls.  Dismissing a page never tells the application or
        ''' WinForms host to close.
        ''' </summary>
        Friend Sub DismissApplicationSettingsPage(Optional clearControls As Boolean = False)
            ' There is no disposed check here. This still works after Dispose because both
            ' cleanups are null-checked.
            DisposeCurrentPage()
            ' Clearing is skipped once the window is disposed.
            If clearControls AndAlso Not _window.IsDisposed Then
                _window.Controls.Clear()
            End If
        End Sub

        Friend Sub ClearOwnedSettingsPage()
            DismissApplicationSettingsPage(clearControls:=False)
        End Sub

        Private Function ShowOwnedPage(options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOApplicationSettingsPageResult
            ' The previous page is released before the new one is shown. A failed show therefore
            ' leaves no current page rather than the old one.
            DisposeCurrentPage()
            Dim page As DRAVOLIOApplicationSettingsPage = DRAVOLIOApplicationSettingsPage.CreateFor(_window, options)
            Dim result As DRAVOLIOApplicationSettingsPageResult = page.Show()
            If result IsNot Nothing AndAlso result.Succeeded Then
                _currentPage = page
            Else
                page.Dispose()
            End If
            Return result
        End Function

        Private Sub DisposeCurrentPage()
            If _currentPage IsNot Nothing Then
                _currentPage.Dispose()
                _currentPage = Nothing
            End If
        End Sub

        Private Sub DisposeCurrentWindowSession()
            If _currentWindowSession IsNot Nothing Then
                _currentWindowSession.Dispose()
                _currentWindowSession = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If
            _disposed = True

            ' The window session is released before the page.
            DisposeCurrentWindowSession()
            DisposeCurrentPage()
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindowSettings))
            End If
        End Sub
    End Class
End Namespace
