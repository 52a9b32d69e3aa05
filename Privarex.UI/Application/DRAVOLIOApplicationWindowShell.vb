Imports Privarex.UI.Components
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Host
Imports Privarex.UI.Layout
Imports Privarex.UI.WinForms
Imports SkiaSharp

Namespace Application

    ''' <summary>
    ''' Public application-facing window shell for a single Privarex root window.
    ''' The shell owns public window affordances explicitly instead of exposing
    ''' a full DRAVOLIOSkiaRootHost object to consumers.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowShell

        ''' <summary>
        ''' The shell wraps exactly one root host for its whole lifetime; the reference is never
        ''' replaced.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        ' Standard menu bar is created only when standard-shell helper APIs are used.
        ' Host-driven menu bar usage may attach any custom DRAVOLIOMenuBar directly.
        Private _standardMainMenuBar As DRAVOLIOMenuBar

        Private ReadOnly Property RootHost As DRAVOLIOSkiaRootHost
            Get
                _rootHost.ThrowIfDisposedCore()
                Return _rootHost
            End Get
        End Property

        ''' <summary>
        ''' Creates a shell facade around an existing root host.
        ''' The rootHost must already be configured with the desired owner form.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            ' A shell without a root host is rejected here, so RootHost never has to check for
            ' Nothing.
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            _rootHost = rootHost
        End Sub

        ''' <summary>
        ''' Current application-level TopBar component attached to this shell.
        ''' Environment may detect/draw it, but the shell owns the application object.
        ''' </summary>
        Public ReadOnly Property TopBar As DRAVOLIOTopBarComponent
            Get
                Return RootHost.AttachedTopBar
            End Get
        End Property

        ''' <summary>
        ''' Current application-level main menu bar attached to this shell.
        ''' The shell owns the application object; the owner form/root host only renders
        ''' the host-detected chrome layer.
        ''' </summary>
        Public ReadOnly Property MainMenuBar As DRAVOLIOMenuBar
            Get
                Return RootHost.AttachedMainMenuBar
            End Get
        End Property

        ''' <summary>
        ''' Indicates whether this shell currently owns the standard menu bar helper instance.
        ''' Unlike <see cref="MainMenuBar"/>, this does not expose arbitrary host-detected chrome.
        ''' </summary>
        Public ReadOnly Property HasStandardMenuBar As Boolean
            Get
                ' True only while the attached bar is the very instance created by
                ' AttachStandardMenuBar; if a custom bar is attached directly to the host, this
                ' returns False even though the standard field is still set.
                Return _standardMainMenuBar IsNot Nothing AndAlso
                       ReferenceEquals(RootHost.AttachedMainMenuBar, _standardMainMenuBar)
            End Get
        End Property

        ''' <summary>
        ''' Attaches the TopBar used by this window and keeps its standard logical rect
        ''' synchronized with the owner form width.
        ''' </summary>
        Public Sub AttachTopBar(topBar As DRAVOLIOTopBarComponent,
                                getTopBarLogicalRect As Func(Of SKRect),
                                Optional attachWindow As Boolean = True)
            RootHost.AttachTopBar(topBar, getTopBarLogicalRect, attachWindow)
        End Sub

        ''' <summary>
        ''' Detaches the current TopBar from this window.
        ''' </summary>
        Public Sub DetachTopBar()
            RootHost.DetachTopBar()
        End Sub

        ''' <summary>
        ''' Logical height reserved by the standard window TopBar.
        ''' Public height resolution follows the declarative size contract instead of
        ''' requiring shell implementations to know the exact token owner.
        ''' </summary>
        Public ReadOnly Property StandardTopBarHeightLogical As Single
            Get
                Return ResolveStandardTopBarHeightLogical()
            End Get
        End Property

        ''' <summary>
        ''' Logical height for the host-managed main menu bar band.
        ''' </summary>
        Public ReadOnly Property StandardMenuBarHeightLogical As Single
            Get
                Return ResolveStandardMenuBarHeightLogical()
            End Get
        End Property

        ''' <summary>
        ''' Logical Y offset where product chrome content starts below the TopBar.
        ''' Use this only when the application intentionally bypasses
        ''' <see cref="AttachStandardMenuBar"/>.
        ''' </summary>
        Public ReadOnly Property StandardTopBarContentTopLogical As Single
            Get
                Return DRAVOLIOApplicationLayoutPolicy.ResolveStandardTopBarContentTop(Me)
            End Get
        End Property

        ''' <summary>
        ''' Logical Y offset where product content starts after TopBar and optional MenuBar.
        ''' This is the preferred page-content origin for standard DRAVOLIO application windows.
        ''' </summary>
        Public ReadOnly Property StandardContentTopLogical As Single
            Get
                Return DRAVOLIOApplicationLayoutPolicy.ResolveStandardApplicationChromeContentTop(Me)
            End Get
        End Property

        ''' <summary>
        ''' Creates the canonical full-width logical rect for this window TopBar.
        ''' </summary>
        Public Function CreateStandardTopBarLogicalRect() As SKRect
            Return ResolveStandardTopBarLogicalRect()
        End Function

        ''' <summary>
        ''' Creates the canonical full-width logical rect for the host-managed main menu bar band.
        ''' Use this for detached host scenarios or when application code calls
        ''' <see cref="DRAVOLIOSkiaRootHost.AttachMainMenuBar(DRAVOLIOMenuBar, Func(Of SKRect))"/> directly.
        ''' </summary>
        Public Function CreateStandardMenuBarLogicalRect() As SKRect
            Return ResolveStandardMenuBarLogicalRect()
        End Function

        ''' <summary>
        ''' Creates a TopBar, binds it to the window and attaches a standard full-width rect.
        ''' </summary>
        Public Function AttachStandardTopBar(Optional title As String = Nothing,
                                             Optional configureMenu As Action(Of DropDownMenu.DRAVOLIODropDownMenuBuilder) = Nothing,
                                             Optional commandHandler As Action(Of String) = Nothing,
                                             Optional showLogo As Boolean = False,
                                             Optional attachWindow As Boolean = True) As DRAVOLIOTopBarComponent
            ' A Nothing or empty title falls back to the owner form text, and a Nothing form text
            ' falls back to an empty title.
            Dim resolvedTitle = If(title, String.Empty)
            If resolvedTitle.Length = 0 AndAlso RootHost.OwnerForm IsNot Nothing Then
                resolvedTitle = If(RootHost.OwnerForm.Text, String.Empty)
            End If

            Dim standardTopBar = DRAVOLIOTopBarComponent.Default().WithTitle(resolvedTitle)
            ' The logo is set explicitly either way, so the result does not depend on what
            ' Default() chose.
            If showLogo Then
                standardTopBar.WithLogo(True)
            Else
                standardTopBar.WithoutLogo()
            End If

            If configureMenu IsNot Nothing Then
                standardTopBar.WithMenu(configureMenu)
            End If

            If commandHandler IsNot Nothing Then
                standardTopBar.OnMenuCommandInvoked(Sub(sender, commandId) commandHandler(commandId))
            End If

            ' A resolver delegate is passed instead of a fixed rect, so the TopBar rect is
            ' recomputed from the current surface width and size profile each time the host asks
            ' for it.
            AttachTopBar(standardTopBar, AddressOf ResolveStandardTopBarLogicalRect, attachWindow)
            Return standardTopBar
        End Function

        ''' <summary>
        ''' Creates a standard DRAVOLIO main menu bar, attaches it as host-managed app chrome
        ''' below the TopBar and starts a standard drop-down menu from it.
        ''' </summary>
        Friend Function AttachStandardMenuBar(Optional configureMenuBar As Action(Of DRAVOLIOMenuBar) = Nothing) As DRAVOLIOMenuBar
            ' The presenter is bound before the caller's configure callback, so the bar can open
            ' drop-downs through this shell from the start.
            Dim menuBar = DRAVOLIOMenuBar.Create().WithSize(DRAVOLIOSize.FillWidth)
            BindStandardMenuBar(menuBar)
            If configureMenuBar IsNot Nothing Then
                configureMenuBar(menuBar)
            End If

            ' The field is set only after configure returns; if configure throws, nothing is
            ' attached and any previous standard bar reference is kept.
            _standardMainMenuBar = menuBar
            ' The resolver delegate is passed for the same reason as for the TopBar, so the band
            ' follows width and size profile changes.
            RootHost.AttachMainMenuBar(_standardMainMenuBar, AddressOf ResolveStandardMenuBarLogicalRect)
            Return _standardMainMenuBar
        End Function

        ''' <summary>
        ''' Detaches the standard menu bar created by AttachStandardMenuBar.
        ''' </summary>
        Friend Sub DetachStandardMenuBar()
            RootHost.DetachMainMenuBar()
            ' The field is cleared so HasStandardMenuBar becomes False even if another bar is
            ' attached later.
            _standardMainMenuBar = Nothing
        End Sub

        Private Function BindStandardMenuBar(menuBar As DRAVOLIOMenuBar) As DRAVOLIOMenuBar
            If menuBar Is Nothing Then Throw New ArgumentNullException(NameOf(menuBar))

            menuBar.BindDropDownPresenterInternal(
                Sub(anchorRectPx, buildMenu, commandHandler, closedHandler)
                    ' Menu bar drop-downs always use the host default viewport here, because no
                    ' viewport provider is passed.
                    ShowMenuBarDropDownMenu(anchorRectPx, buildMenu, commandHandler, Nothing, closedHandler)
                End Sub)
            Return menuBar
        End Function

        Private Function ResolveStandardTopBarLogicalRect() As SKRect
            Return New SKRect(0.0F, 0.0F, ResolveHostSurfaceWidthLogical(), ResolveStandardTopBarHeightLogical())
        End Function

        Private Function ResolveStandardMenuBarLogicalRect() As SKRect
            Dim topHeight = ResolveStandardTopBarHeightLogical()
            ' The menu bar band starts where the TopBar ends, for example a top height of 32, a
            ' menu height of 28 and a width of 800 give (0, 32, 800, 60).
            Return New SKRect(0.0F, topHeight, ResolveHostSurfaceWidthLogical(), topHeight + ResolveStandardMenuBarHeightLogical())
        End Function

        Private Function ResolveHostSurfaceWidthLogical() As Single
            Dim dpi = RootHost.GetDpi()
            ' A zero, negative, NaN or infinite DPI falls back to 1 so the division below stays
            ' finite.
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

            Dim width = 0.0F
            If RootHost.SurfaceSizePx.Width > 0 Then
                ' Surface pixels are divided by DPI, for example 1600 px at DPI 2 gives a logical
                ' width of 800.
                width = RootHost.SurfaceSizePx.Width / dpi
            End If

            ' This runs only when there is no usable surface width yet; the form client width is
            ' used as it stands, without DPI scaling.
            If width <= 0.0F AndAlso RootHost.OwnerForm IsNot Nothing Then
                width = Math.Max(1, RootHost.OwnerForm.ClientSize.Width)
            End If

            ' The width is clamped to at least 1 so the standard rects never have zero or negative
            ' width.
            Return Math.Max(1.0F, width)
        End Function

        Private Shared Function ResolveStandardTopBarHeightLogical() As Single
            ' This reads the current runtime size profile on every call, so the heights follow
            ' profile changes without being cached.
            Return DRAVOLIOComponentSizeContractTokens.ResolveApplicationTopBarHeight(DRAVOLIORuntimeSizeProfileService.Current)
        End Function

        Private Shared Function ResolveStandardMenuBarHeightLogical() As Single
            Return DRAVOLIOComponentSizeContractTokens.ResolveApplicationMenuBarHeight(DRAVOLIORuntimeSizeProfileService.Current)
        End Function

        ''' <summary>
        ''' Creates a normal DRAVOLIO MenuButton bound to this window root host. The menu is
        ''' presented as a window-level float layer and is independent of button size.
        ''' </summary>
        Public Function CreateMenuButton(Optional text As String = "Menu",
                                         Optional buildMenu As Action(Of DropDownMenu.DRAVOLIODropDownMenuBuilder) = Nothing,
                                         Optional commandHandler As Action(Of String) = Nothing) As DRAVOLIOMenuButton
            Dim button = DRAVOLIOMenuButton.Create().WithText(text)
            BindMenuButton(button)

            If buildMenu IsNot Nothing Then
                button.WithMenu(buildMenu)
            End If

            If commandHandler IsNot Nothing Then
                button.OnCommand(commandHandler)
            End If

            Return button
        End Function

        ''' <summary>
        ''' Binds an existing DRAVOLIOMenuButton instance to this window root host.
        ''' </summary>
        Public Function BindMenuButton(button As DRAVOLIOMenuButton) As DRAVOLIOMenuButton
            If button Is Nothing Then
                Throw New ArgumentNullException(NameOf(button))
            End If

            ' The field is passed directly, so binding does not go through the disposal check in
            ' RootHost.
            button.BindToShellRootHost(_rootHost)
            Return button
        End Function

        Friend Sub ShowDropDownMenu(anchorRectPx As SKRect,
                                     configure As Action(Of DropDownMenu.DRAVOLIODropDownMenuBuilder),
                                     Optional commandHandler As Action(Of String) = Nothing,
                                     Optional viewportProvider As Func(Of SKRect) = Nothing,
                                     Optional onClosed As Action = Nothing)
            If configure Is Nothing Then
                Throw New ArgumentNullException(NameOf(configure))
            End If

            Dim popupService = RootHost.CreateDropDownMenuPopupServiceCore(viewportProvider)

            ' This flag makes onClosed run at most once, whether the close arrives through the
            ' Closed event or through the immediate check after Show.
            Dim closedReported = False
            Dim reportClosed As Action =
                Sub()
                    If onClosed Is Nothing OrElse closedReported Then Return
                    closedReported = True
                    Try
                        onClosed()
                    Catch ex As Exception
                        ' A failing onClosed handler is swallowed as diagnostic-only, so it cannot
                        ' break the popup close path that raised it.
                        DRAVOLIOExceptionSilencer.SwallowBoundary(
                            ex,
                            "DRAVOLIOApplicationWindowShell.DropDownClosed",
                            DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                            "ShowDropDownMenu")
                    End Try
                End Sub

            If onClosed IsNot Nothing Then
                ' The handler is subscribed before Show, so a close raised during Show is still
                ' reported.
                AddHandler popupService.Closed,
                    Sub()
                        reportClosed()
                    End Sub
            End If

            popupService.Show(anchorRectPx, configure, commandHandler, Nothing)
            ' If Show left no active popup visual, no Closed event can be relied on, so closure is
            ' reported at once rather than leaving the caller waiting.
            If onClosed IsNot Nothing AndAlso Not popupService.HasActivePopupVisual Then
                reportClosed()
            End If
            ' The host is invalidated so the newly shown float layer gets drawn.
            RootHost.RequestInvalidate()
        End Sub

        Friend Sub ShowMenuBarDropDownMenu(anchorRectPx As SKRect,
                                           configure As Action(Of DropDownMenu.DRAVOLIODropDownMenuBuilder),
                                           Optional commandHandler As Action(Of String) = Nothing,
                                           Optional viewportProvider As Func(Of SKRect) = Nothing,
                                           Optional onClosed As Action = Nothing)
            If configure Is Nothing Then
                Throw New ArgumentNullException(NameOf(configure))
            End If

            Dim popupService = RootHost.CreateMenuBarDropDownPopupServiceCore(viewportProvider)

            ' Same once-only close reporting as ShowDropDownMenu, but the popup comes from the
            ' menu-bar popup service.
            Dim closedReported = False
            Dim reportClosed As Action =
                Sub()
                    If onClosed Is Nothing OrElse closedReported Then Return
                    closedReported = True
                    Try
                        onClosed()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowBoundary(
                            ex,
                            "DRAVOLIOApplicationWindowShell.MenuBarDropDownClosed",
                            DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                            "ShowMenuBarDropDownMenu")
                    End Try
                End Sub

            If onClosed IsNot Nothing Then
                AddHandler popupService.Closed,
                    Sub()
                        reportClosed()
                    End Sub
            End If

            popupService.Show(anchorRectPx, configure, commandHandler, Nothing)
            If onClosed IsNot Nothing AndAlso Not popupService.HasActivePopupVisual Then
                reportClosed()
            End If
            RootHost.RequestInvalidate()
        End Sub

        Friend Sub ShowDropDownMenuLogical(anchorRectLogical As SKRect,
                                           configure As Action(Of DropDownMenu.DRAVOLIODropDownMenuBuilder),
                                           Optional commandHandler As Action(Of String) = Nothing,
                                           Optional viewportProvider As Func(Of SKRect) = Nothing,
                                           Optional onClosed As Action = Nothing)
            ' The logical anchor is converted to pixels because ShowDropDownMenu expects a pixel
            ' anchor rect.
            ShowDropDownMenu(RootHost.LogicalToPx(anchorRectLogical), configure, commandHandler, viewportProvider, onClosed)
        End Sub

        ''' <summary>
        ''' Shows a root-window drop-down menu anchored to a visible DRAVOLIO control.
        ''' The menu popup is owned by this shell root host, not by the owner form level.
        ''' </summary>
        Public Sub ShowDropDownMenuForControl(control As DRAVOLIOControlBase,
                                              configure As Action(Of DropDownMenu.DRAVOLIODropDownMenuBuilder),
                                              Optional commandHandler As Action(Of String) = Nothing,
                                              Optional viewportProvider As Func(Of SKRect) = Nothing)
            If control Is Nothing Then
                Throw New ArgumentNullException(NameOf(control))
            End If

            ' The anchor comes from the control's resolved float slot bounds in logical units; no
            ' close callback is offered on this public path.
            ShowDropDownMenuLogical(Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorLogical(control),
                configure,
                commandHandler,
                viewportProvider,
                Nothing)
        End Sub

        Friend Function CreateDropDownMenuPopupServiceCore(Optional viewportProvider As Func(Of SKRect) = Nothing) As DropDownMenuPopupService
            Return RootHost.CreateDropDownMenuPopupServiceCore(viewportProvider)
        End Function

    End Class
End Namespace
