' Composes the picker from a FilePickerController, whose browser lists the folder, plus a
' navigation bar, primary and Cancel buttons, a footer label and, in Save mode, a file name box.
' The constructor configures and registers the permanent children before CreateController builds
' the controller-owned parts, and later option changes rebuild only that controller side. The
' class answers the layout system's size queries by resolving a standard FilePicker float surface
' and picks the default focus target. It also hosts itself in a panel shell whose close button
' cancels the selection. Its fluent With… methods assign through the same properties as direct
' assignment.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports SkiaSharp

Imports Privarex.UI.Commands
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FileSystem
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components

    ''' <summary>
    ''' File Picker control.
    ''' This file contains lifecycle, state, configuration and child composition.
    ''' Rendering and layout geometry are implemented in separate partial files.
    ''' </summary>
    Public Partial NotInheritable Class DRAVOLIOFilePickerControl
        Inherits DRAVOLIOControlBase
        Implements IMASDefaultFocusProvider
        Implements Rendering.IMASPanelShellHostedContent
        Implements Layout.IMASIntrinsicSizeContract
        Implements Layout.IMASFloatSurfaceSizeContract
        Implements IMASLayoutParticipant

        ''' <summary>
        ''' Holds the options, current folder and selection; it is replaced as a whole on every
        ''' options rebuild.
        ''' </summary>
        Private _controller As FilePickerController
        ''' <summary>
        ''' The controller's browser, cached here and set and cleared together with _controller.
        ''' </summary>
        Private _browser As DRAVOLIOFileBrowser
        Private ReadOnly _navigationBar As New DRAVOLIOFilePickerNavigationBar()
        Private ReadOnly _primaryButton As New DRAVOLIOButton()
        Private ReadOnly _cancelButton As New DRAVOLIOButton()
        ''' <summary>
        ''' Exists only in Save mode; it is created and removed by CreateOrDestroyFileNameBox.
        ''' </summary>
        Private _fileNameBox As DRAVOLIOTextBox
        ''' <summary>
        ''' Checked by rebuilds, event forwarding, context commands and deferred fluent callbacks,
        ''' so each of them stops once it is True.
        ''' </summary>
        Private _disposedLocal As Boolean
        ''' <summary>
        ''' DPI used by the last Render, starting at 1.
        ''' </summary>
        Private _lastDpi As Single = 1.0F
        ''' <summary>
        ''' Pixel rectangles from the last layout pass. It is Nothing until the first Render and
        ''' after a Render without a content area.
        ''' </summary>
        Private _layout As FilePickerLayoutInfo = Nothing
        Private ReadOnly _contentRenderer As New DRAVOLIOFilePickerContentRenderer()

        Public Event Accepted As EventHandler(Of DRAVOLIOFilePickerResultEventArgs)
        Public Event Cancelled As EventHandler
        Public Event StateChanged As EventHandler
        Public Event CurrentPathChanged As EventHandler
        Public Event SelectionChanged As EventHandler
        Public Event ItemsChanged As EventHandler
        ''' <summary>
        ''' Raised when the user requests a context menu for a concrete item.
        ''' The owner decides which commands, if any, should be populated.
        ''' </summary>
        Friend Event ItemContextMenuRequested As EventHandler(Of DRAVOLIOFilePickerItemContextMenuRequestedEventArgs)

        ''' <summary>
        ''' Raised when the user requests a context menu for empty picker/browser space.
        ''' </summary>
        Friend Event EmptySpaceContextMenuRequested As EventHandler(Of DRAVOLIOFilePickerEmptySpaceContextMenuRequestedEventArgs)

        ''' <summary>
        ''' Raised when an inline rename request fails outside the normal edit widget lifetime.
        ''' </summary>
        Friend Event InlineRenameFailed As EventHandler(Of DRAVOLIOFilePickerInlineRenameFailedEventArgs)

        Public Sub New()
            Me.New(New DRAVOLIOFilePickerOptions())
        End Sub

        Public Sub New(options As DRAVOLIOFilePickerOptions)
            Me.New(options, Nothing)
        End Sub

        ''' <summary>
        ''' The permanent children are configured and registered first; CreateController then adds
        ''' the browser and, in Save mode, the file name box.
        ''' </summary>
        Friend Sub New(options As DRAVOLIOFilePickerOptions, provider As IFileSystemProvider)
            ConfigureButtons()
            ConfigureNavigationBar()
            ConfigureFooterLabel()
            RegisterPermanentChildren()
            CreateController(DRAVOLIOFilePickerOptions.SafeClone(options), provider)
        End Sub

        ''' <summary>
        ''' The preferred and minimum sizes both come from one intrinsic measurement under the
        ''' current SizeIntent. A missing measure context becomes one with unbounded available size,
        ''' default density and scale 1.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' The intent is normalized before measuring. The float-surface path does the same, but
        ''' builds a context from availableSize when none is given.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As Layout.DRAVOLIOSizeContext, intent As Layout.DRAVOLIOSize) As Layout.DRAVOLIOSizeResult Implements Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureFilePickerSurface(context, Layout.DRAVOLIOSize.Normalize(intent))
        End Function

        Private Function MeasureFloatSurface(context As Layout.DRAVOLIOSizeContext, availableSize As SkiaSharp.SKSize, intent As Layout.DRAVOLIOSize) As Layout.DRAVOLIOSizeResult Implements Layout.IMASFloatSurfaceSizeContract.MeasureFloatSurface
            Return MeasureFilePickerSurface(EnsureSurfaceSizeContext(context, availableSize), Layout.DRAVOLIOSize.Normalize(intent))
        End Function

        ''' <summary>
        ''' Resolves a standard FilePicker float surface from the available size of the context that
        ''' EnsureContext returns.
        ''' </summary>
        Private Shared Function MeasureFilePickerSurface(context As Layout.DRAVOLIOSizeContext, intent As Layout.DRAVOLIOSize) As Layout.DRAVOLIOSizeResult
            Dim resolvedContext As Layout.DRAVOLIOSizeContext =
                Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Return Layout.DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(
                Layout.DRAVOLIOFloatSurfaceKind.FilePicker,
                resolvedContext,
                resolvedContext.AvailableSize,
                intent)
        End Function

        Private Shared Function EnsureSurfaceSizeContext(context As Layout.DRAVOLIOSizeContext, availableSize As SKSize) As Layout.DRAVOLIOSizeContext
            If context IsNot Nothing Then
                Return context
            End If

            Return New Layout.DRAVOLIOSizeContext(
                Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveAvailableSize(Nothing, availableSize),
                Layout.DRAVOLIOControlDensity.Default,
                1.0F,
                Nothing)
        End Function

        Private Shared Function CreateSizeContext(context As Composition.DRAVOLIOLayoutMeasureContext) As Layout.DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New Layout.DRAVOLIOSizeContext(
                    New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                    Layout.DRAVOLIOControlDensity.Default,
                    1.0F,
                    Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' In Save mode the name box is preferred. Otherwise the browser is used, and the control
        ''' itself only when there is no browser.
        ''' </summary>
        Public ReadOnly Property PreferredFocusControl As DRAVOLIOControlBase Implements IMASDefaultFocusProvider.PreferredFocusControl
            Get
                If _controller IsNot Nothing AndAlso
               _controller.IsSaveMode AndAlso
               _fileNameBox IsNot Nothing Then
                    Return _fileNameBox
                End If

                If _browser IsNot Nothing Then
                    Return _browser
                End If

                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Focuses the same target as PreferredFocusControl, but returns False instead of falling
        ''' back to the control itself when there is neither a name box nor a browser. An exception
        ''' also returns False.
        ''' </summary>
        Public Function FocusDefaultInput() As Boolean Implements IMASDefaultFocusProvider.FocusDefaultInput
            Try
                If _controller IsNot Nothing AndAlso
               _controller.IsSaveMode AndAlso
               _fileNameBox IsNot Nothing Then
                    _fileNameBox.FocusText()
                    Return True
                End If

                If _browser IsNot Nothing Then
                    RequestFocus(_browser)
                    Return True
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(FocusDefaultInput))
            End Try
            Return False
        End Function
        Public Shared Function Create() As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOFilePickerControl
            Return Create()
        End Function
        ''' <summary>
        ''' Creates a picker configured as an Open File dialog.
        ''' </summary>
        Friend Shared Function OpenFile() As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl(
            DRAVOLIOFilePickerOptions.OpenFile(
                "Open File",
                String.Empty,
                String.Empty,
                False,
                False,
                "",
                ""))
        End Function

        ''' <summary>
        ''' Creates a picker configured as a Save File dialog.
        ''' </summary>
        Friend Shared Function SaveFile() As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl(
            DRAVOLIOFilePickerOptions.SaveFile(
                "Save File",
                String.Empty,
                String.Empty,
                String.Empty,
                True,
                False,
                "",
                ""))
        End Function

        ''' <summary>
        ''' Creates a picker configured as an Add Target dialog.
        ''' </summary>
        Friend Shared Function TargetsPicker() As DRAVOLIOFilePickerControl
            ' Selectable targets are folders and drives, combined as flags.
            Return New DRAVOLIOFilePickerControl(
            DRAVOLIOFilePickerOptions.TargetsPicker(
                DRAVOLIOFileSystemSelectionKinds.Folder Or
                DRAVOLIOFileSystemSelectionKinds.Drive,
                "Select Targets",
                String.Empty,
                False,
                False,
                "",
                False,
                ""))
        End Function

        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOFilePickerControl
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOFilePickerControl
            Return SetBounds(bounds)
        End Function

        ''' <summary>
        ''' Negative sizes are clamped to 0; for example, (10, 20, -5, 30) gives the rectangle (10,
        ''' 20, 10, 50).
        ''' </summary>
        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOFilePickerControl
            Dim w As Single = Math.Max(0F, width)
            Dim h As Single = Math.Max(0F, height)
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + w, y + h))
            Return Me
        End Function

        ''' <summary>
        ''' Moves the control while keeping its current logical size; WithSize instead keeps the
        ''' top-left corner.
        ''' </summary>
        Public Function WithLocation(x As Single, y As Single) As DRAVOLIOFilePickerControl
            Dim currentBounds As SKRect = BoundsLogical
            Dim w As Single = Math.Max(0F, currentBounds.Width)
            Dim h As Single = Math.Max(0F, currentBounds.Height)

            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + w, y + h))
            Return Me
        End Function

        Public Function WithSize(width As Single, height As Single) As DRAVOLIOFilePickerControl
            Dim currentBounds As SKRect = BoundsLogical
            Dim w As Single = Math.Max(0F, width)
            Dim h As Single = Math.Max(0F, height)

            SetLocalLayoutBoundsInternal(
                New SKRect(currentBounds.Left,
                           currentBounds.Top,
                           currentBounds.Left + w,
                           currentBounds.Top + h))
            Return Me
        End Function
        ''' <summary>
        ''' The mode change goes through the Mode property, so each call rebuilds the controller
        ''' unless that mode is already set.
        ''' </summary>
        Public Function WithOpenFileMode() As DRAVOLIOFilePickerControl
            Mode = DRAVOLIOFilePickerMode.OpenFile
            Return Me
        End Function

        Public Function WithSaveFileMode() As DRAVOLIOFilePickerControl
            Mode = DRAVOLIOFilePickerMode.SaveFile
            Return Me
        End Function

        Public Function WithTargetsPickerMode() As DRAVOLIOFilePickerControl
            Mode = DRAVOLIOFilePickerMode.PickTargets
            Return Me
        End Function

        ''' <summary>
        ''' Nothing becomes empty before the property setter runs, and the setter rebuilds only if
        ''' the value actually changes.
        ''' </summary>
        Public Function WithTitle(text As String) As DRAVOLIOFilePickerControl
            Title = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithInitialPath(path As String) As DRAVOLIOFilePickerControl
            InitialPath = If(path, String.Empty)
            Return Me
        End Function

        Public Function WithFileName(name As String) As DRAVOLIOFilePickerControl
            FileName = If(name, String.Empty)
            Return Me
        End Function

        Public Function WithFilter(filterText As String) As DRAVOLIOFilePickerControl
            Filter = If(filterText, String.Empty)
            Return Me
        End Function

        Public Function WithFooterText(text As String) As DRAVOLIOFilePickerControl
            FooterText = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithPrimaryButtonText(text As String) As DRAVOLIOFilePickerControl
            PrimaryButtonTextOverride = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithMultiSelect(Optional enabled As Boolean = True) As DRAVOLIOFilePickerControl
            AllowMultiSelect = enabled
            Return Me
        End Function

        Public Function WithSingleSelect() As DRAVOLIOFilePickerControl
            AllowMultiSelect = False
            Return Me
        End Function

        Public Function WithHiddenFiles(Optional visible As Boolean = True) As DRAVOLIOFilePickerControl
            ShowHidden = visible
            Return Me
        End Function

        Public Function WithoutHiddenFiles() As DRAVOLIOFilePickerControl
            ShowHidden = False
            Return Me
        End Function

        Public Function WithOverwriteConfirmation(Optional enabled As Boolean = True) As DRAVOLIOFilePickerControl
            ConfirmOverwrite = enabled
            Return Me
        End Function

        Public Function NavigateToFolder(path As String) As DRAVOLIOFilePickerControl
            NavigateTo(If(path, String.Empty))
            Return Me
        End Function

        Public Function RefreshPicker() As DRAVOLIOFilePickerControl
            RefreshItems()
            Return Me
        End Function

        Public Function LoadRootFolders() As DRAVOLIOFilePickerControl
            LoadRoots()
            Return Me
        End Function

        Public Function SelectFirstItem() As DRAVOLIOFilePickerControl
            SelectFirst()
            Return Me
        End Function

        Public Function UseSelectedNameForSave() As DRAVOLIOFilePickerControl
            UseSelectedFileNameForSave()
            Return Me
        End Function

        Public Function FocusDefault() As DRAVOLIOFilePickerControl
            FocusDefaultInput()
            Return Me
        End Function

        ''' <summary>
        ''' The handler is queued through PostFluentCallback rather than run inside the event. The
        ''' disposed flag is checked when it finally runs, so a picker disposed in between never
        ''' calls it.
        ''' </summary>
        Friend Function OnAccepted(handler As EventHandler(Of DRAVOLIOFilePickerResultEventArgs)) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then
                AddHandler Accepted, Sub(s, e)
                                         PostFluentCallback(Sub()
                                                                If Not _disposedLocal Then
                                                                    handler(Me, e)
                                                                End If
                                                            End Sub)
                                     End Sub
            End If
            Return Me
        End Function

        Friend Function OnCancelled(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then
                AddHandler Cancelled, Sub(s, e)
                                          PostFluentCallback(Sub()
                                                                 If Not _disposedLocal Then
                                                                     handler(Me, EventArgs.Empty)
                                                                 End If
                                                             End Sub)
                                      End Sub
            End If
            Return Me
        End Function

        Friend Function OnStateChanged(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then
                AddHandler StateChanged, handler
            End If
            Return Me
        End Function

        Friend Function OnCurrentPathChanged(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then
                AddHandler CurrentPathChanged, handler
            End If
            Return Me
        End Function

        Friend Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then
                AddHandler SelectionChanged, handler
            End If
            Return Me
        End Function

        Friend Function OnItemsChanged(handler As EventHandler) As DRAVOLIOFilePickerControl
            If handler IsNot Nothing Then
                AddHandler ItemsChanged, handler
            End If
            Return Me
        End Function

        Friend Function OnAccepted(action As Action(Of DRAVOLIOFilePickerControl, DRAVOLIOFilePickerResult)) As DRAVOLIOFilePickerControl
            If action IsNot Nothing Then
                AddHandler Accepted, Sub(s, e)
                                         If e Is Nothing Then Return
                                         Dim result As DRAVOLIOFilePickerResult = e.Result ' <- safe early copy
                                         PostFluentCallback(Sub() If Not _disposedLocal Then action(Me, result))
                                     End Sub
            End If
            Return Me
        End Function

        Friend Function OnCancelled(action As Action(Of DRAVOLIOFilePickerControl)) As DRAVOLIOFilePickerControl
            If action IsNot Nothing Then
                AddHandler Cancelled, Sub(s, e) PostFluentCallback(Sub() If Not _disposedLocal Then action(Me))
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Unlike the Accepted and Cancelled helpers, the path and selection helpers run the action
        ''' synchronously inside the event. They read CurrentPath, SelectedPath or SelectedPaths at
        ''' that moment.
        ''' </summary>
        Friend Function OnCurrentPathChanged(action As Action(Of DRAVOLIOFilePickerControl, String)) As DRAVOLIOFilePickerControl
            If action IsNot Nothing Then
                AddHandler CurrentPathChanged, Sub(s, e) action(Me, CurrentPath)
            End If
            Return Me
        End Function

        Friend Function OnSelectionChanged(action As Action(Of DRAVOLIOFilePickerControl, String)) As DRAVOLIOFilePickerControl
            If action IsNot Nothing Then
                AddHandler SelectionChanged, Sub(s, e) action(Me, SelectedPath)
            End If
            Return Me
        End Function

        Friend Function OnSelectedPathsChanged(action As Action(Of DRAVOLIOFilePickerControl, IReadOnlyList(Of String))) As DRAVOLIOFilePickerControl
            If action IsNot Nothing Then
                AddHandler SelectionChanged, Sub(s, e) action(Me, SelectedPaths)
            End If
            Return Me
        End Function

#Region "Public Convenience Aliases"

        ''' <summary>
        ''' Fluent size-intent setter.
        ''' Delegates to SetSize(DRAVOLIOSize) on DRAVOLIOControlBase.
        ''' </summary>
        Public Function WithSize(sizeIntent As Layout.DRAVOLIOSize) As DRAVOLIOFilePickerControl
            SetSize(sizeIntent)
            Return Me
        End Function


#End Region

#Region "Panel Shell Hosting"

        Private ReadOnly Property LastPanelShellResult As DRAVOLIOPanelShellResult Implements Rendering.IMASPanelShellHostedContent.LastPanelShellResult
            Get
                Return _lastShellResult
            End Get
        End Property

        Private ReadOnly Property PanelShellDragEnabled As Boolean Implements Rendering.IMASPanelShellHostedContent.PanelShellDragEnabled
            Get
                Return True
            End Get
        End Property

        Private ReadOnly Property PanelShellCloseEnabled As Boolean Implements Rendering.IMASPanelShellHostedContent.PanelShellCloseEnabled
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' While the control is disposed or disabled, the close button is drawn in its idle state.
        ''' A repaint is requested only when the state actually changes.
        ''' </summary>
        Private Sub SetPanelShellCloseButtonInteraction(isHover As Boolean, isPressed As Boolean) Implements Rendering.IMASPanelShellHostedContent.SetPanelShellCloseButtonInteraction
            If _disposedLocal OrElse Not Me.Enabled Then
                isHover = False
                isPressed = False
            End If

            If _panelShellCloseHover <> isHover OrElse _panelShellClosePressed <> isPressed Then
                _panelShellCloseHover = isHover
                _panelShellClosePressed = isPressed
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Clears the close-button state and cancels through CancelSelection, which throws if the
        ''' control is disposed. It returns True on every call that does not throw.
        ''' </summary>
        Private Function RequestPanelShellClose() As Boolean Implements Rendering.IMASPanelShellHostedContent.RequestPanelShellClose
            _panelShellCloseHover = False
            _panelShellClosePressed = False
            CancelSelection()
            Return True
        End Function

#End Region
        ''' <summary>
        ''' Footer text is right-aligned in muted body style; its text and visibility are set later
        ''' by BuildButtons.
        ''' </summary>
        Private Sub ConfigureFooterLabel()
            _footerLabel.Name = "FilePickerFooterLabel"
            _footerLabel.TextStyle = DRAVOLIOTypography.DRAVOLIOTextStyle.Body
            _footerLabel.TextRole = DRAVOLIOLabelTextRole.Muted
            _footerLabel.HorizontalAlignment = Privarex.UI.Controls.DRAVOLIOHorizontalAlignment.Right
        End Sub

    End Class

End Namespace
