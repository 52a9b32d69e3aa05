' Wraps a file-picker service for application code in two layers. The Friend builder methods
' (Create, OpenFile, SaveFile and the Pick presets) return a picker control straight from the
' service. Each public Show method pairs with a Friend Ex twin. The twin wraps the opened and
' closed callbacks in application event types, calls the service, and wraps its float show result;
' the public method then turns that result into a handle or an exception. Accept results need no
' conversion because the service already takes the picker result type. Every service call goes
' through Service, so the disposal check supplied at construction runs first.
Imports Privarex.UI.FileSystem
Imports Privarex.UI.Components
Imports Privarex.UI.FloatRuntime
Imports SkiaSharp

Namespace Application
Public NotInheritable Class DRAVOLIOApplicationWindowFilePicker

    ''' <summary>
    ''' Owner key used when a Show method gets none. ShowPickTargets has no default for its key, so
    ''' its callers always choose one.
    ''' </summary>
    Private Const DefaultOwnerKey As String = "DRAVOLIO.FilePicker.Service"

    ''' <summary>
    ''' Held for the lifetime of this wrapper; all calls except AdvancedService reach it through the
    ''' Service property.
    ''' </summary>
    Private ReadOnly _service As DRAVOLIOFilePickerService
    ''' <summary>
    ''' Supplied by the owner and run on each Service access; this class tracks no disposed state
    ''' itself.
    ''' </summary>
    Private ReadOnly _throwIfDisposed As Action

    ''' <summary>
    ''' Central gate for the service. Because every member except IsOpen and Close with a null
    ''' handle, and AdvancedService, reads this property, each of them runs the disposal check
    ''' before doing any work.
    ''' </summary>
    Private ReadOnly Property Service As DRAVOLIOFilePickerService
        Get
            _throwIfDisposed()
            Return _service
        End Get
    End Property

    ''' <summary>
    ''' Both arguments are required because every later call depends on them; a null fails here
    ''' rather than at the first show.
    ''' </summary>
    Friend Sub New(service As DRAVOLIOFilePickerService, throwIfDisposed As Action)
        If service Is Nothing Then Throw New ArgumentNullException(NameOf(service))
        If throwIfDisposed Is Nothing Then Throw New ArgumentNullException(NameOf(throwIfDisposed))
        _service = service
        _throwIfDisposed = throwIfDisposed
    End Sub

    ''' <summary>
    ''' Builds a picker control from a complete options object without showing a surface. The
    ''' disposal check runs first, and the options go to the service unchecked, so a null is the
    ''' service's to handle.
    ''' </summary>
    Friend Function Create(options As DRAVOLIOFilePickerOptions) As DRAVOLIOFilePickerControl
        Return Service.Create(options)
    End Function

    ''' <summary>
    ''' Builds an open-file picker control. In the parameter order, footerText precedes
    ''' primaryButtonText, which is the reverse of SaveFile, so positional callers must not copy
    ''' argument lists between the two. The filter defaults to *.*, and the empty strings are
    ''' forwarded as given.
    ''' </summary>
    Friend Function OpenFile(
        Optional title As String = "Open File",
        Optional initialPath As String = "",
        Optional filter As String = "*.*",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional footerText As String = "",
        Optional primaryButtonText As String = ""
    ) As DRAVOLIOFilePickerControl
        ' Arguments are forwarded in declaration order; this is the order the service method
        ' takes.
        Return Service.OpenFile(title, initialPath, filter, showHidden, allowMultiSelect, footerText, primaryButtonText)
    End Function

    ''' <summary>
    ''' Builds a save-file picker control. confirmOverwrite defaults to True, and primaryButtonText
    ''' precedes footerText. Both differ from OpenFile, so named arguments avoid swapping the button
    ''' and footer texts.
    ''' </summary>
    Friend Function SaveFile(
        Optional title As String = "Save File",
        Optional initialPath As String = "",
        Optional filter As String = "*.*",
        Optional fileName As String = "",
        Optional confirmOverwrite As Boolean = True,
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional footerText As String = ""
    ) As DRAVOLIOFilePickerControl
        ' Forwarded in the same order as declared, including the fileName suggestion and the
        ' overwrite flag.
        Return Service.SaveFile(title, initialPath, filter, fileName, confirmOverwrite, showHidden, primaryButtonText, footerText)
    End Function

    ''' <summary>
    ''' Single-folder preset. It has no allowMultiSelect parameter, unlike PickTargets, PickDrive
    ''' and PickFolderOrDrive, so any selection-count behaviour comes from the service method
    ''' itself.
    ''' </summary>
    Friend Function PickFolder(
        Optional title As String = "Select Folder",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = ""
    ) As DRAVOLIOFilePickerControl
        Return Service.PickFolder(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
    End Function

    ''' <summary>
    ''' General preset in which the caller chooses the selectable kinds. targetKinds is the only
    ''' required parameter and comes first; the other Pick builders fix their kinds by which service
    ''' method they call.
    ''' </summary>
    Friend Function PickTargets(
        targetKinds As DRAVOLIOFileSystemSelectionKinds,
        Optional title As String = "Select Targets",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = ""
    ) As DRAVOLIOFilePickerControl
        ' Every flag is forwarded unchanged, with targetKinds leading as the service expects.
        Return Service.PickTargets(targetKinds, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
    End Function

    ''' <summary>
    ''' Drive preset. allowMultiSelect defaults to False here, unlike PickFolderOrDrive.
    ''' </summary>
    Friend Function PickDrive(
        Optional title As String = "Select Drive",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional footerText As String = ""
    ) As DRAVOLIOFilePickerControl
        Return Service.PickDrive(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, footerText)
    End Function

    ''' <summary>
    ''' Same parameter list as PickFolder, differing only in its title and in the service method it
    ''' calls. No multi-select flag is passed.
    ''' </summary>
    Friend Function PickFolders(
        Optional title As String = "Select Folders",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = ""
    ) As DRAVOLIOFilePickerControl
        Return Service.PickFolders(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
    End Function

    ''' <summary>
    ''' Combined preset whose allowMultiSelect defaults to True, the only Pick builder with that
    ''' default. A caller who wants one target must pass False explicitly.
    ''' </summary>
    Friend Function PickFolderOrDrive(
        Optional title As String = "Select Targets",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = True,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = ""
    ) As DRAVOLIOFilePickerControl
        ' Forwarded in declaration order, with allowMultiSelect placed before primaryButtonText.
        Return Service.PickFolderOrDrive(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
    End Function

    ''' <summary>
    ''' Public show for an open-file picker. Parameters mirror OpenFile with ownerKey first and the
    ''' four callbacks last. Rejection surfaces as an InvalidOperationException rather than a
    ''' status.
    ''' </summary>
    Public Function ShowOpenFile(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional title As String = "Open File",
        Optional initialPath As String = "",
        Optional filter As String = "*.*",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional footerText As String = "",
        Optional primaryButtonText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceHandle
        ' Passes every argument in the same order to the Ex twin, then converts the result:
        ' Rejected throws, a Nothing result gives Nothing, and anything else yields the handle.
        Return ToCompatibilitySurfaceHandle(ShowOpenFileEx(ownerKey, title, initialPath, filter, showHidden, allowMultiSelect, footerText, primaryButtonText, onOpened, onClosed, onAccepted, onCancelled))
    End Function

    ''' <summary>
    ''' Friend twin that returns the full show result, so internal callers can read a rejection
    ''' status and reason without catching an exception.
    ''' </summary>
    Friend Function ShowOpenFileEx(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional title As String = "Open File",
        Optional initialPath As String = "",
        Optional filter As String = "*.*",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional footerText As String = "",
        Optional primaryButtonText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceShowResult
        ' The opened and closed callbacks become float delegates, or Nothing when absent.
        ' onAccepted and onCancelled go through unchanged because the service takes the same
        ' types.
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            Service.ShowOpenFileEx(
                ownerKey,
                title,
                initialPath,
                filter,
                showHidden,
                allowMultiSelect,
                footerText,
                primaryButtonText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled
            )
        )
    End Function

    ''' <summary>
    ''' Public show for a save-file picker. primaryButtonText precedes footerText here, as in
    ''' SaveFile, which is the reverse of ShowOpenFile.
    ''' </summary>
    Public Function ShowSaveFile(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional title As String = "Save File",
        Optional initialPath As String = "",
        Optional filter As String = "*.*",
        Optional fileName As String = "",
        Optional confirmOverwrite As Boolean = True,
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional footerText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceHandle
        ' Same conversion as ShowOpenFile: a rejected show throws, and otherwise the handle from
        ' the Ex twin is returned.
        Return ToCompatibilitySurfaceHandle(ShowSaveFileEx(ownerKey, title, initialPath, filter, fileName, confirmOverwrite, showHidden, primaryButtonText, footerText, onOpened, onClosed, onAccepted, onCancelled))
    End Function

    ''' <summary>
    ''' Status-returning twin of ShowSaveFile with identical parameters and defaults, including
    ''' confirmOverwrite set to True.
    ''' </summary>
    Friend Function ShowSaveFileEx(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional title As String = "Save File",
        Optional initialPath As String = "",
        Optional filter As String = "*.*",
        Optional fileName As String = "",
        Optional confirmOverwrite As Boolean = True,
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional footerText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceShowResult
        ' Arguments reach the service in declared order, with the wrapped opened and closed
        ' callbacks followed by the unwrapped accept and cancel actions.
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            Service.ShowSaveFileEx(
                ownerKey,
                title,
                initialPath,
                filter,
                fileName,
                confirmOverwrite,
                showHidden,
                primaryButtonText,
                footerText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled
            )
        )
    End Function

    ''' <summary>
    ''' Public show for the single-folder preset. It has no multi-select parameter;
    ''' acceptCurrentPathWhenNoSelection is forwarded as given.
    ''' </summary>
    Public Function ShowPickFolder(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional title As String = "Select Folder",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceHandle
        ' Delegates to the Ex twin, then throws on Rejected or returns the handle.
        Return ToCompatibilitySurfaceHandle(ShowPickFolderEx(ownerKey, title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText, onOpened, onClosed, onAccepted, onCancelled))
    End Function

    ''' <summary>
    ''' Status-returning twin of ShowPickFolder with the same defaults.
    ''' </summary>
    Friend Function ShowPickFolderEx(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional title As String = "Select Folder",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceShowResult
        ' Only the opened and closed callbacks are wrapped; the remaining values pass through in
        ' order.
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            Service.ShowPickFolderEx(
                ownerKey,
                title,
                initialPath,
                showHidden,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled
            )
        )
    End Function

    ''' <summary>
    ''' Public show for caller-chosen target kinds. ownerKey has no default because the required
    ''' targetKinds follows it, and Visual Basic allows optional parameters only after all required
    ''' ones.
    ''' </summary>
    Public Function ShowPickTargets(
        ownerKey As String,
        targetKinds As DRAVOLIOFileSystemSelectionKinds,
        Optional title As String = "Select Targets",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceHandle
        ' Delegates to the Ex twin, then throws on Rejected or returns the handle.
        Return ToCompatibilitySurfaceHandle(ShowPickTargetsEx(ownerKey, targetKinds, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText, onOpened, onClosed, onAccepted, onCancelled))
    End Function

    ''' <summary>
    ''' Status-returning twin; like the public method, it requires an explicit ownerKey.
    ''' </summary>
    Friend Function ShowPickTargetsEx(
        ownerKey As String,
        targetKinds As DRAVOLIOFileSystemSelectionKinds,
        Optional title As String = "Select Targets",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceShowResult
        ' targetKinds is forwarded in second place, after ownerKey, matching the service
        ' signature.
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            Service.ShowPickTargetsEx(
                ownerKey,
                targetKinds,
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled
            )
        )
    End Function

    ''' <summary>
    ''' Public show for the drive preset. allowMultiSelect defaults to False.
    ''' </summary>
    Public Function ShowPickDrive(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional title As String = "Select Drive",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional footerText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceHandle
        ' Delegates to the Ex twin, then throws on Rejected or returns the handle.
        Return ToCompatibilitySurfaceHandle(ShowPickDriveEx(ownerKey, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, footerText, onOpened, onClosed, onAccepted, onCancelled))
    End Function

    ''' <summary>
    ''' Status-returning twin of ShowPickDrive.
    ''' </summary>
    Friend Function ShowPickDriveEx(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional title As String = "Select Drive",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional footerText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceShowResult
        ' No acceptCurrentPathWhenNoSelection is passed for drives; the other values and the
        ' wrapped callbacks pass through in order.
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            Service.ShowPickDriveEx(
                ownerKey,
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                footerText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled
            )
        )
    End Function

    ''' <summary>
    ''' Public show for the multi-folder preset. Its parameters match ShowPickFolder; only the title
    ''' default and the service method differ.
    ''' </summary>
    Public Function ShowPickFolders(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional title As String = "Select Folders",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceHandle
        ' Delegates to the Ex twin, then throws on Rejected or returns the handle.
        Return ToCompatibilitySurfaceHandle(ShowPickFoldersEx(ownerKey, title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText, onOpened, onClosed, onAccepted, onCancelled))
    End Function

    ''' <summary>
    ''' Status-returning twin of ShowPickFolders.
    ''' </summary>
    Friend Function ShowPickFoldersEx(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional title As String = "Select Folders",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceShowResult
        ' Wrapped opened and closed callbacks, with the accept and cancel actions passed as given.
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            Service.ShowPickFoldersEx(
                ownerKey,
                title,
                initialPath,
                showHidden,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled
            )
        )
    End Function

    ''' <summary>
    ''' Public show for the folder-or-drive preset. allowMultiSelect defaults to True, matching
    ''' PickFolderOrDrive and unlike the other Show presets.
    ''' </summary>
    Public Function ShowPickFolderOrDrive(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional title As String = "Select Targets",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = True,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceHandle
        ' Delegates to the Ex twin, then throws on Rejected or returns the handle.
        Return ToCompatibilitySurfaceHandle(ShowPickFolderOrDriveEx(ownerKey, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText, onOpened, onClosed, onAccepted, onCancelled))
    End Function

    ''' <summary>
    ''' Status-returning twin of ShowPickFolderOrDrive with the same True default for multi-select.
    ''' </summary>
    Friend Function ShowPickFolderOrDriveEx(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional title As String = "Select Targets",
        Optional initialPath As String = "",
        Optional showHidden As Boolean = False,
        Optional allowMultiSelect As Boolean = True,
        Optional primaryButtonText As String = "",
        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional footerText As String = "",
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceShowResult
        ' allowMultiSelect precedes primaryButtonText in the call, as declared.
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            Service.ShowPickFolderOrDriveEx(
                ownerKey,
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled
            )
        )
    End Function

    Public Function IsOpen(handle As DRAVOLIOApplicationSurfaceHandle) As Boolean
        ' A null handle gives False through AndAlso short-circuiting, before any disposal check;
        ' otherwise the service is asked about the handle's float core.
        Return handle IsNot Nothing AndAlso Service.IsOpen(handle.FloatHandleCore)
    End Function

    Public Sub Close(handle As DRAVOLIOApplicationSurfaceHandle, Optional reason As DRAVOLIOApplicationCloseReason = DRAVOLIOApplicationCloseReason.Programmatic)
        ' A null handle is ignored before the disposal check runs. The close reason defaults to
        ' Programmatic and is mapped to the float reason before the call.
        If handle Is Nothing Then Return
        Service.Close(handle.FloatHandleCore, DRAVOLIOApplicationSurfaceContractMapper.ToFloatCloseReason(reason))
    End Sub

    Public Sub CloseByOwner(ownerKey As String, Optional reason As DRAVOLIOApplicationCloseReason = DRAVOLIOApplicationCloseReason.Programmatic)
        ' ownerKey is passed as given, with no null check, together with the mapped close reason.
        Service.CloseByOwner(ownerKey, DRAVOLIOApplicationSurfaceContractMapper.ToFloatCloseReason(reason))
    End Sub

    Friend Function GetDefaultAvailableBoundsLogical() As SKRect
        ' Returns the service's default available area after the disposal check.
        Return Service.GetDefaultAvailableBoundsLogical()
    End Function

    Private Shared Function ToApplicationOpenedCallback(
        onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs)
    ) As Action(Of DRAVOLIOFloatHandle)
        ' No callback means no delegate is handed to the service.
        If onOpened Is Nothing Then Return Nothing
        Return Sub(handle As DRAVOLIOFloatHandle)
                   Dim args = DRAVOLIOApplicationOpenedEventArgs.FromFloatHandle(handle)
                   ' The callback runs only when FromFloatHandle produces event args.
                   If args IsNot Nothing Then onOpened(args)
               End Sub
    End Function

    Private Shared Function ToApplicationClosedCallback(
        onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs)
    ) As Action(Of DRAVOLIOFloatClosedEventArgs)
        ' No callback means no delegate is handed to the service.
        If onClosed Is Nothing Then Return Nothing
        Return Sub(args As DRAVOLIOFloatClosedEventArgs)
                   ' No value converter is passed, unlike the file-explorer wrapper, so the closed
                   ' event's value is not turned into a picker result here.
                   onClosed(DRAVOLIOApplicationClosedEventArgs.FromFloatEventArgs(args, Nothing))
               End Sub
    End Function

    ''' <summary>
    ''' A Nothing result gives Nothing. A Rejected status throws InvalidOperationException with the
    ''' reason appended; for a Reason of "busy", the message is "Application surface show rejected:
    ''' busy". Every other status returns result.Handle.
    ''' </summary>
    Private Shared Function ToCompatibilitySurfaceHandle(result As DRAVOLIOApplicationSurfaceShowResult) As DRAVOLIOApplicationSurfaceHandle
        If result Is Nothing Then Return Nothing
        If result.Status = DRAVOLIOApplicationSurfaceShowStatus.Rejected Then
            Throw New InvalidOperationException("Application surface show rejected: " & result.Reason)
        End If
        Return result.Handle
    End Function

    ' Internal advanced compatibility hooks. Prefer intent-level methods for new SDK code.
    <Obsolete("AdvancedService is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.FilePicker intent-level methods for new SDK code.", True)>
    Friend ReadOnly Property AdvancedService As DRAVOLIOFilePickerService
        Get
            ' Reads the field directly, so this path skips the disposal check. The Obsolete
            ' attribute has its error flag set, so any reference to this property fails to
            ' compile.
            Return _service
        End Get
    End Property

End Class
End Namespace
