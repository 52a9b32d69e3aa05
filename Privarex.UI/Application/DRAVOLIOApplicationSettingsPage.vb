' Builds settings content inside a given application window and reports the outcome as a result
' object, throwing only for a null window or a disposed page. Show disposes sections from any
' earlier run, optionally clears the window, then creates the title and subtitle labels and the
' sizing section. It lays these out through LayoutPage, where the layout policy configures the
' page before the presentation header and section are added. The page disposes the section
' instances it creates on rebuild, on layout failure and in Dispose. The controls it creates are
' only tracked and returned. The shared Show creates the page, shows it and disposes it, and so
' its sections, before the result is returned.
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Presentation

Namespace Application

    ''' <summary>
    ''' Assembles Privarex.UI official Application settings content for a target
    ''' DRAVOLIOApplicationWindow. It does not own window behavior; show/close/lifecycle
    ''' rules stay in DRAVOLIOApplicationWindow.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationSettingsPage
        Implements IDisposable

        Private ReadOnly _window As DRAVOLIOApplicationWindow
        Private ReadOnly _options As DRAVOLIOApplicationSettingsPageOptions
        ''' <summary>
        ''' Entries here are disposed by this page; _ownedControls is only cleared, never disposed.
        ''' </summary>
        Private ReadOnly _ownedSections As New List(Of IDisposable)()
        ''' <summary>
        ''' Holds the controls from the latest Show in header-then-section order; the Shown result
        ''' returns a copy of it.
        ''' </summary>
        Private ReadOnly _ownedControls As New List(Of DRAVOLIOControlBase)()
        Private _disposed As Boolean

        ''' <summary>
        ''' Keeps a private normalized copy, so later edits to the caller's options object do not
        ''' affect this page.
        ''' </summary>
        Private Sub New(ByVal window As DRAVOLIOApplicationWindow, ByVal options As DRAVOLIOApplicationSettingsPageOptions)
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            _window = window
            _options = DRAVOLIOApplicationSettingsPageOptions.Normalize(options)
        End Sub

        Friend Shared Function CreateFor(ByVal window As DRAVOLIOApplicationWindow, Optional ByVal options As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsPage
            Return New DRAVOLIOApplicationSettingsPage(window, options)
        End Function

        Friend Shared Function Show(ByVal window As DRAVOLIOApplicationWindow, Optional ByVal options As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsPageResult
            Using page As DRAVOLIOApplicationSettingsPage = CreateFor(window, options)
                Return page.Show()
            End Using
        End Function

        ''' <summary>
        ''' Each read returns a new clone, so editing it does not change this page; the
        ''' CloseRequested delegate is still the same instance.
        ''' </summary>
        Friend ReadOnly Property Options() As DRAVOLIOApplicationSettingsPageOptions
            Get
                Return _options.Clone()
            End Get
        End Property

        Friend Function Show() As DRAVOLIOApplicationSettingsPageResult
            ThrowIfDisposed()

            ' The window can be disposed after this page was created; in that case
            ' WindowUnavailable is returned before anything is cleared or created.
            If _window Is Nothing OrElse _window.IsDisposed Then
                Return DRAVOLIOApplicationSettingsPageResult.Failed(
                    DRAVOLIOApplicationSettingsPageResultStatus.WindowUnavailable,
                    "The owning DRAVOLIOApplicationWindow is unavailable.")
            End If

            ' Calling Show again rebuilds from scratch. Sections from the previous run are
            ' disposed and the tracked controls reset before new ones are made.
            DisposeOwnedSections()
            _ownedControls.Clear()

            ' When this is False, the new content is added next to whatever the window already
            ' holds.
            If _options.ClearExistingControls Then
                _window.Controls.Clear()
            End If

            ' Blank text produces Nothing. Such a label is left out of the owned list, but it is
            ' still passed to Header.
            Dim titleLabel As DRAVOLIOTitle = CreateOptionalTitleLabel()
            Dim subtitleLabel As DRAVOLIOLabel = CreateOptionalSubtitleLabel()
            If titleLabel IsNot Nothing Then
                _ownedControls.Add(titleLabel)
            End If

            If subtitleLabel IsNot Nothing Then
                _ownedControls.Add(subtitleLabel)
            End If

            Dim sizingSection As DRAVOLIOSizingSettingsSectionInstance = Nothing
            If _options.IncludeSizingSection Then
                ' The section is built against the window and this page's options copy. It is
                ' registered for disposal, and its controls are added to the reported list.
                sizingSection = DRAVOLIOSizingSettingsSection.Create().CreateInstance(_window, _options)
                _ownedSections.Add(sizingSection)
                _ownedControls.AddRange(sizingSection.Controls)
            End If

            If _ownedControls.Count = 0 Then
                Return DRAVOLIOApplicationSettingsPageResult.Failed(
                    DRAVOLIOApplicationSettingsPageResultStatus.NoSections,
                    "No Application settings sections were enabled.")
            End If

            ' The order inside the callback matters: the policy sets padding, spacing and width
            ' first, BeginPreconfigured then wraps the already configured builder, and only after
            ' that are the header and section added.
            Dim layoutApplied As Boolean = _window.Controls.LayoutPage(
                Sub(page)
                    DRAVOLIOApplicationSettingsLayoutPolicy.ConfigureSettingsPage(page, _options)
                    Dim presentation As DRAVOLIOPresentationPageBuilder = DRAVOLIOPresentationPage.BeginPreconfigured(page)
                    presentation.Header(titleLabel, subtitleLabel)

                    If sizingSection IsNot Nothing Then
                        sizingSection.AddToPage(presentation)
                    End If
                End Sub)

            ' On failure the section is disposed, but _ownedControls is kept and the window is not
            ' cleared again. The Failed result carries an empty control list.
            If Not layoutApplied Then
                DisposeOwnedSections()
                Return DRAVOLIOApplicationSettingsPageResult.Failed(
                    DRAVOLIOApplicationSettingsPageResultStatus.LayoutFailed,
                    "The Application settings page layout could not be applied.")
            End If

            ' Copying to an array gives the caller a read-only snapshot that a later Show cannot
            ' change.
            Return DRAVOLIOApplicationSettingsPageResult.Shown(
                Array.AsReadOnly(_ownedControls.ToArray()))
        End Function

        Private Function CreateOptionalTitleLabel() As DRAVOLIOTitle
            ' If() maps null to empty so Trim is safe, and whitespace-only text trims to empty and
            ' means no title.
            Dim title As String = If(_options.Title, String.Empty).Trim()
            If title.Length = 0 Then
                Return Nothing
            End If

            Return _window.Controls.CreateTitle(title, Nothing)
        End Function

        Private Function CreateOptionalSubtitleLabel() As DRAVOLIOLabel
            Dim subtitle As String = If(_options.Subtitle, String.Empty).Trim()
            If subtitle.Length = 0 Then
                Return Nothing
            End If

            ' Styles the subtitle as secondary body text that wraps to at most three lines.
            Return _window.Controls.CreateLabel(subtitle, Sub(label)
                                                             label.LabelVariant = DRAVOLIOLabelVariant.Body
                                                             label.TextRole = DRAVOLIOLabelTextRole.Secondary
                                                             label.MultiLine = True
                                                             label.MaxLines = 3
                                                         End Sub)
        End Function

        ''' <summary>
        ''' Repeated calls do nothing. After the first call, Show throws ObjectDisposedException.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True
            DisposeOwnedSections()
            _ownedControls.Clear()
        End Sub

        ''' <summary>
        ''' Iterates a snapshot array. A Dispose that throws is passed to the diagnostic silencer,
        ''' so the remaining sections are still disposed and the list is always cleared.
        ''' </summary>
        Private Sub DisposeOwnedSections()
            Dim sections As IDisposable() = _ownedSections.ToArray()
            For Each section As IDisposable In sections
                If section Is Nothing Then
                    Continue For
                End If

                Try
                    section.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(
                        ex,
                        Nothing,
                        DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                        NameOf(DisposeOwnedSections))
                End Try
            Next

            _ownedSections.Clear()
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationSettingsPage))
            End If
        End Sub

    End Class

End Namespace
