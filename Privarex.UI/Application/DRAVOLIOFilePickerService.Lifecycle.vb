' Builds file, folder, drive and target pickers over a Skia root host, either as bare controls
' from Create and its presets or as floats handed to the host's FloatRuntimeCore. Each Show*Ex
' method normalizes the owner key and has DRAVOLIOFilePickerFloatRequestBuilder build a request
' with the user callbacks folded into one close callback. It then passes the request to
' ShowRequestEx, and the matching Show* method turns that outcome into a handle or an exception.
' ShowRequestEx wraps the request's OnClosed so that a per-owner count, kept under a lock, is
' taken before the runtime shows the float and released when it closes or when the show is not
' kept. CloseByOwner consults those counts, so it reaches the runtime only for owners that still
' have a counted float from this service. Creation, shows that yield a handle, and closes all
' request a repaint of the root host, and any failure of that request is swallowed.
Option Strict On
Option Explicit On

Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FileSystem
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Host
Imports SkiaSharp

Namespace Application

    ''' <summary>
    ''' The only state an instance holds is the owner-key counts. Every float lives in the root
    ''' host's FloatRuntimeCore, and this class builds requests, tracks which owner keys it has
    ''' counted floats for, and forwards open checks and closes.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilePickerService
        ''' <summary>
        ''' All float operations, coordinate conversion and repaint requests go through this host.
        ''' The constructor rejects Nothing, so later members use it without null checks.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        ''' <summary>
        ''' Every read and write of _activeOwnerKeys takes this lock, including the release done
        ''' inside the OnClosed wrapper built by ProtectOwnedRequest.
        ''' </summary>
        Private ReadOnly _ownerGate As New Object()
        ''' <summary>
        ''' Maps a normalized owner key to the number of shown floats still counted for it. Entries
        ''' are removed when the count would reach zero, so the presence of a key alone means it is
        ''' active. Ordinal comparison makes "Pane" and "pane" separate owners.
        ''' </summary>
        Private ReadOnly _activeOwnerKeys As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

        Friend Sub New(ByVal rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

#Region "Root creation"

        ''' <summary>
        ''' Builds a picker control that is not placed in any float, so the caller hosts it. The
        ''' control is built from what SafeClone returns rather than from options directly. It is
        ''' then sized to the host's default available area when that area is usable, and a repaint
        ''' is requested so the root host redraws.
        ''' </summary>
        Friend Function Create(ByVal options As DRAVOLIOFilePickerOptions) As DRAVOLIOFilePickerControl
            Dim normalizedOptions = DRAVOLIOFilePickerOptions.SafeClone(options)
            Dim picker As New DRAVOLIOFilePickerControl(normalizedOptions)
            ApplyDefaultBounds(picker)
            RequestInvalidate()
            Return picker
        End Function

        ''' <summary>
        ''' Each preset factory only picks a DRAVOLIOFilePickerOptions factory and forwards its
        ''' arguments to Create, so sizing and repaint behave the same for all of them. Empty
        ''' primaryButtonText and footerText are passed through as given, and the options factory
        ''' decides what an empty value means.
        ''' </summary>
        Friend Function OpenFile(
            Optional ByVal title As String = "Open File",
            Optional ByVal initialPath As String = "",
            Optional ByVal filter As String = "*.*",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal primaryButtonText As String = ""
        ) As DRAVOLIOFilePickerControl
            Return Create(DRAVOLIOFilePickerOptions.OpenFile(title, initialPath, filter, showHidden, allowMultiSelect, footerText, primaryButtonText))
        End Function

        Friend Function SaveFile(
            Optional ByVal title As String = "Save File",
            Optional ByVal initialPath As String = "",
            Optional ByVal filter As String = "*.*",
            Optional ByVal fileName As String = "",
            Optional ByVal confirmOverwrite As Boolean = True,
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal footerText As String = ""
        ) As DRAVOLIOFilePickerControl
            Return Create(DRAVOLIOFilePickerOptions.SaveFile(title, initialPath, filter, fileName, confirmOverwrite, showHidden, primaryButtonText, footerText))
        End Function

        Friend Function PickFolder(
            Optional ByVal title As String = "Select Folder",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = ""
        ) As DRAVOLIOFilePickerControl
            Return Create(DRAVOLIOFilePickerOptions.FolderPicker(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText))
        End Function

        ''' <summary>
        ''' Unlike the other presets, targetKinds has no default and must be supplied. It is passed
        ''' as the first argument to TargetsPicker.
        ''' </summary>
        Friend Function PickTargets(
            ByVal targetKinds As DRAVOLIOFileSystemSelectionKinds,
            Optional ByVal title As String = "Select Targets",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = ""
        ) As DRAVOLIOFilePickerControl
            Return Create(DRAVOLIOFilePickerOptions.TargetsPicker(targetKinds, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText))
        End Function

        Friend Function PickDrive(
            Optional ByVal title As String = "Select Drive",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal footerText As String = ""
        ) As DRAVOLIOFilePickerControl
            Return Create(DRAVOLIOFilePickerOptions.DrivePicker(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, footerText))
        End Function

        Friend Function PickFolders(
            Optional ByVal title As String = "Select Folders",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = ""
        ) As DRAVOLIOFilePickerControl
            Return Create(DRAVOLIOFilePickerOptions.MultiFolderPicker(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText))
        End Function

        ''' <summary>
        ''' Defaults allowMultiSelect to True, whereas OpenFile, PickTargets and PickDrive default
        ''' it to False. The float counterpart ShowPickFolderOrDrive keeps the same True default.
        ''' </summary>
        Friend Function PickFolderOrDrive(
            Optional ByVal title As String = "Select Targets",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = True,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = ""
        ) As DRAVOLIOFilePickerControl
            Return Create(DRAVOLIOFilePickerOptions.FolderAndDrivePicker(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText))
        End Function

#End Region

#Region "Float-hosted owner lifecycle"

        ''' <summary>
        ''' Handle-returning form of ShowOpenFileEx. It throws InvalidOperationException when the
        ''' show is rejected and otherwise returns only the handle, discarding the status and
        ''' reason.
        ''' </summary>
        Friend Function ShowOpenFile(
            ByVal ownerKey As String,
            Optional ByVal title As String = "Open File",
            Optional ByVal initialPath As String = "",
            Optional ByVal filter As String = "*.*",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowOpenFileEx(ownerKey, title, initialPath, filter, showHidden, allowMultiSelect, footerText, primaryButtonText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Every Show*Ex method follows the same path. It normalizes the owner key, lets the
        ''' builder create the float request with onClosed, onAccepted and onCancelled folded into
        ''' one close callback, and then hands the request to ShowRequestEx, which adds owner
        ''' tracking. onOpened reaches the builder unchanged.
        ''' </summary>
        Friend Function ShowOpenFileEx(
            ByVal ownerKey As String,
            Optional ByVal title As String = "Open File",
            Optional ByVal initialPath As String = "",
            Optional ByVal filter As String = "*.*",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatShowResult
            ' The key is normalized here and again inside ShowRequestEx. Normalizing is
            ' idempotent, so the builder and the tracking see the same key; for example, "  Pane "
            ' becomes "Pane" at both points.
            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.OpenFile(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                title,
                initialPath,
                filter,
                showHidden,
                allowMultiSelect,
                footerText,
                primaryButtonText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled)
            )
            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' Same throw-on-rejected conversion as ShowOpenFile, applied to the save variant.
        ''' </summary>
        Friend Function ShowSaveFile(
            ByVal ownerKey As String,
            Optional ByVal title As String = "Save File",
            Optional ByVal initialPath As String = "",
            Optional ByVal filter As String = "*.*",
            Optional ByVal fileName As String = "",
            Optional ByVal confirmOverwrite As Boolean = True,
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal footerText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowSaveFileEx(ownerKey, title, initialPath, filter, fileName, confirmOverwrite, showHidden, primaryButtonText, footerText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Same path as ShowOpenFileEx. fileName and confirmOverwrite go to the builder's SaveFile,
        ''' and overwrite confirmation is on unless the caller passes False.
        ''' </summary>
        Friend Function ShowSaveFileEx(
            ByVal ownerKey As String,
            Optional ByVal title As String = "Save File",
            Optional ByVal initialPath As String = "",
            Optional ByVal filter As String = "*.*",
            Optional ByVal fileName As String = "",
            Optional ByVal confirmOverwrite As Boolean = True,
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal footerText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatShowResult
            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.SaveFile(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                title,
                initialPath,
                filter,
                fileName,
                confirmOverwrite,
                showHidden,
                primaryButtonText,
                footerText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled)
            )
            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' Same throw-on-rejected conversion as ShowOpenFile, applied to the single-folder variant.
        ''' </summary>
        Friend Function ShowPickFolder(
            ByVal ownerKey As String,
            Optional ByVal title As String = "Select Folder",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowPickFolderEx(ownerKey, title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' acceptCurrentPathWhenNoSelection is forwarded to the builder untouched; this method only
        ''' adds the normalized key and the composed close callback.
        ''' </summary>
        Friend Function ShowPickFolderEx(
            ByVal ownerKey As String,
            Optional ByVal title As String = "Select Folder",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatShowResult
            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.PickFolder(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                title,
                initialPath,
                showHidden,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled)
            )
            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' targetKinds is required and comes right after ownerKey, matching the argument order of
        ''' the Ex form below.
        ''' </summary>
        Friend Function ShowPickTargets(
            ByVal ownerKey As String,
            ByVal targetKinds As DRAVOLIOFileSystemSelectionKinds,
            Optional ByVal title As String = "Select Targets",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowPickTargetsEx(
                ownerKey,
                targetKinds,
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                onOpened,
                onClosed,
                onAccepted,
                onCancelled))
        End Function

        ''' <summary>
        ''' Same path as the other Ex methods, with targetKinds passed to the builder's PickTargets
        ''' immediately after the normalized owner key.
        ''' </summary>
        Friend Function ShowPickTargetsEx(
            ByVal ownerKey As String,
            ByVal targetKinds As DRAVOLIOFileSystemSelectionKinds,
            Optional ByVal title As String = "Select Targets",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatShowResult
            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.PickTargets(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                targetKinds,
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled)
            )
            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' Same throw-on-rejected conversion as ShowOpenFile, applied to the drive variant.
        ''' </summary>
        Friend Function ShowPickDrive(
            ByVal ownerKey As String,
            Optional ByVal title As String = "Select Drive",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal footerText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowPickDriveEx(ownerKey, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, footerText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Drive requests take no acceptCurrentPathWhenNoSelection argument; everything else
        ''' follows the shared Ex path.
        ''' </summary>
        Friend Function ShowPickDriveEx(
            ByVal ownerKey As String,
            Optional ByVal title As String = "Select Drive",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal footerText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatShowResult
            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.PickDrive(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                footerText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled)
            )
            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' Same throw-on-rejected conversion as ShowOpenFile, applied to the multi-folder variant.
        ''' </summary>
        Friend Function ShowPickFolders(
            ByVal ownerKey As String,
            Optional ByVal title As String = "Select Folders",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowPickFoldersEx(ownerKey, title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Takes no allowMultiSelect parameter; the builder's PickFolders receives the same
        ''' arguments as PickFolder.
        ''' </summary>
        Friend Function ShowPickFoldersEx(
            ByVal ownerKey As String,
            Optional ByVal title As String = "Select Folders",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatShowResult
            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.PickFolders(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                title,
                initialPath,
                showHidden,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled)
            )
            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' Defaults allowMultiSelect to True, matching PickFolderOrDrive and differing from the
        ''' other Show methods.
        ''' </summary>
        Friend Function ShowPickFolderOrDrive(
            ByVal ownerKey As String,
            Optional ByVal title As String = "Select Targets",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = True,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowPickFolderOrDriveEx(ownerKey, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Same path as the other Ex methods, with multi-select on by default.
        ''' </summary>
        Friend Function ShowPickFolderOrDriveEx(
            ByVal ownerKey As String,
            Optional ByVal title As String = "Select Targets",
            Optional ByVal initialPath As String = "",
            Optional ByVal showHidden As Boolean = False,
            Optional ByVal allowMultiSelect As Boolean = True,
            Optional ByVal primaryButtonText As String = "",
            Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional ByVal footerText As String = "",
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional ByVal onCancelled As Action = Nothing
        ) As DRAVOLIOFloatShowResult
            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.PickFolderOrDrive(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled)
            )
            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' Applies to a caller-built request the same owner tracking and throw-on-rejected
        ''' conversion that the preset Show methods get.
        ''' </summary>
        Friend Function ShowRequest(ByVal request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowRequestEx(request))
        End Function

        ''' <summary>
        ''' Shows any float request with owner tracking. The request is changed in place by
        ''' ProtectOwnedRequest, so the caller's object keeps the trimmed key and the wrapped
        ''' OnClosed afterwards. A null result from the runtime becomes a Rejected result instead of
        ''' being returned. An exception from ShowEx releases the count and is rethrown.
        ''' </summary>
        Friend Function ShowRequestEx(ByVal request As DRAVOLIOFloatRequest) As DRAVOLIOFloatShowResult
            If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))

            ' The wrapping happens before the runtime sees the request. Whichever close path the
            ' runtime takes for this float, the wrapped OnClosed then releases the count taken
            ' below.
            Dim ownedRequest = ProtectOwnedRequest(request)
            Dim ownerKey = NormalizeOwnerKey(ownedRequest.OwnerKey)
            Dim result As DRAVOLIOFloatShowResult = Nothing

            ' The count is taken before ShowEx, not after. If the float were closed during ShowEx,
            ' a later registration would leave the wrapped OnClosed finding no entry and returning
            ' early, and that count would never be released.
            RegisterOwnerKey(ownerKey)
            Try
                result = _rootHost.FloatRuntimeCore.ShowEx(ownedRequest)
                ' On a null result, the count is given back and a Rejected result is returned.
                ' ShowRequest then throws InvalidOperationException with the message "Float show
                ' rejected: FloatRuntime returned no show result.".
                If result Is Nothing Then
                    UnregisterOwnerKey(ownerKey)
                    Return DRAVOLIOFloatShowResult.Rejected("FloatRuntime returned no show result.")
                End If

                ' Only an accepted, newly shown float keeps its count until its OnClosed runs. A
                ' rejected show or a Reused status releases the count at once. For example, two
                ' ShowEx calls for "Pane" where the second is Reused leave the count at 1, not 2.
                If Not result.IsAccepted OrElse result.Status = DRAVOLIOFloatShowStatus.Reused Then
                    UnregisterOwnerKey(ownerKey)
                End If
            Catch ex As Exception
                ' The silencer is called before the count is released and the exception rethrown.
                ' Throw without an argument keeps the original stack trace for the caller.
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing)
                UnregisterOwnerKey(ownerKey)
                Throw
            End Try
            ' A repaint is requested only when the outcome carries a handle, so an outcome without
            ' one causes no redraw.
            If result.HasHandle Then
                RequestInvalidate()
            End If
            Return result
        End Function

        ''' <summary>
        ''' Trims OwnerKey and replaces OnClosed with a wrapper that first calls the previous
        ''' callback and then releases one count in Finally. The release therefore happens even if
        ''' the caller's callback throws, and that exception still propagates afterwards. The key is
        ''' captured here, so later changes to request.OwnerKey do not change which count is
        ''' released.
        ''' </summary>
        Private Function ProtectOwnedRequest(ByVal request As DRAVOLIOFloatRequest) As DRAVOLIOFloatRequest
            If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))

            Dim ownerKey = NormalizeOwnerKey(request.OwnerKey)
            Dim originalOnClosed = request.OnClosed
            request.OwnerKey = ownerKey
            request.OnClosed = Sub(args)
                                   Try
                                       If originalOnClosed IsNot Nothing Then originalOnClosed(args)
                                   Finally
                                       UnregisterOwnerKey(ownerKey)
                                   End Try
                               End Sub
            Return request
        End Function

        ''' <summary>
        ''' Increments the count, starting from 0 for a new key because TryGetValue leaves count at
        ''' 0 on a miss. Counts stay correct only while each register is matched by one unregister:
        ''' in ShowRequestEx for a failed, null, rejected or reused show, otherwise by the wrapped
        ''' OnClosed.
        ''' </summary>
        Private Sub RegisterOwnerKey(ByVal ownerKey As String)
            Dim normalizedKey = NormalizeOwnerKey(ownerKey)
            SyncLock _ownerGate
                Dim count As Integer = 0
                _activeOwnerKeys.TryGetValue(normalizedKey, count)
                _activeOwnerKeys(normalizedKey) = count + 1
            End SyncLock
        End Sub

        ''' <summary>
        ''' Decrements the count and removes the entry at 1 or below, so no zero entries remain. An
        ''' unknown key is ignored, so an extra release can never make a count negative. For
        ''' example, "Pane" at 2 goes to 1, and the next release removes it.
        ''' </summary>
        Private Sub UnregisterOwnerKey(ByVal ownerKey As String)
            Dim normalizedKey = NormalizeOwnerKey(ownerKey)
            SyncLock _ownerGate
                Dim count As Integer = 0
                If Not _activeOwnerKeys.TryGetValue(normalizedKey, count) Then Return
                If count <= 1 Then
                    _activeOwnerKeys.Remove(normalizedKey)
                Else
                    _activeOwnerKeys(normalizedKey) = count - 1
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' True while at least one shown float for the key is still counted. A trimmed and an
        ''' untrimmed spelling of the same key give the same answer.
        ''' </summary>
        Private Function IsActiveOwnerKey(ByVal ownerKey As String) As Boolean
            Dim normalizedKey = NormalizeOwnerKey(ownerKey)
            SyncLock _ownerGate
                Return _activeOwnerKeys.ContainsKey(normalizedKey)
            End SyncLock
        End Function

        ''' <summary>
        ''' Maps the Ex outcome to the handle-only contract. Nothing gives Nothing, and Rejected
        ''' throws InvalidOperationException with the result's Reason appended to the message. Every
        ''' other status, Reused included, returns result.Handle.
        ''' </summary>
        Private Shared Function ToCompatibilityFloatHandle(ByVal result As DRAVOLIOFloatShowResult) As DRAVOLIOFloatHandle
            If result Is Nothing Then Return Nothing
            If result.Status = DRAVOLIOFloatShowStatus.Rejected Then
                Throw New InvalidOperationException("Float show rejected: " & result.Reason)
            End If
            Return result.Handle
        End Function

        ''' <summary>
        ''' Nothing counts as not open without asking the runtime.
        ''' </summary>
        Friend Function IsOpen(ByVal handle As DRAVOLIOFloatHandle) As Boolean
            If handle Is Nothing Then Return False
            Return _rootHost.FloatRuntimeCore.IsOpen(handle)
        End Function

        ''' <summary>
        ''' The close goes straight to the runtime; the owner count is released by the wrapped
        ''' OnClosed when the runtime reports the close, not here. A repaint is requested after
        ''' every non-null close, whether or not the float was still open.
        ''' </summary>
        Friend Sub Close(ByVal handle As DRAVOLIOFloatHandle, Optional ByVal reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic)
            If handle Is Nothing Then Return
            _rootHost.FloatRuntimeCore.Close(handle, reason)
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Blank keys normalize to "DRAVOLIO.FilePicker.Service", so CloseByOwner(Nothing) targets
        ''' floats shown with a blank owner key. A key with no counted float returns before the
        ''' runtime or a repaint is involved; for example, once both "Pane" floats have closed,
        ''' CloseByOwner("Pane") does nothing.
        ''' </summary>
        Friend Sub CloseByOwner(ByVal ownerKey As String, Optional ByVal reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic)
            Dim host = NormalizeOwnerKey(ownerKey)
            If Not IsActiveOwnerKey(host) Then Return
            _rootHost.FloatRuntimeCore.CloseByOwner(host, reason)
            RequestInvalidate()
        End Sub

#End Region

#Region "Callback helpers"

        ''' <summary>
        ''' Folds the three user callbacks into one OnClosed. When all three are Nothing it returns
        ''' Nothing, so the request carries no callback of its own, yet ProtectOwnedRequest still
        ''' wraps it so the owner count is released. Otherwise onClosed runs first on every close,
        ''' followed by onAccepted or onCancelled depending on the outcome, never both.
        ''' </summary>
        Private Shared Function ComposeFilePickerClosedCallback(
            ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs),
            ByVal onAccepted As Action(Of DRAVOLIOFilePickerResult),
            ByVal onCancelled As Action) As Action(Of DRAVOLIOFloatClosedEventArgs)
            If onClosed Is Nothing AndAlso onAccepted Is Nothing AndAlso onCancelled Is Nothing Then Return Nothing

            Return Sub(args)
                       ' If onClosed throws, onAccepted and onCancelled are skipped. The exception
                       ' reaches the ProtectOwnedRequest wrapper, whose Finally still releases the
                       ' owner count.
                       If onClosed IsNot Nothing Then onClosed(args)

                       Dim pickerResult = TryGetAcceptedFilePickerResult(args)
                       ' Any close without an accepted picker result counts as a cancel, including
                       ' a plain dismissal and a picker result whose Accepted is False. An
                       ' accepted result with onAccepted set to Nothing runs neither callback.
                       If pickerResult IsNot Nothing Then
                           If onAccepted IsNot Nothing Then onAccepted(pickerResult)
                       ElseIf onCancelled IsNot Nothing Then
                           onCancelled()
                       End If
                   End Sub
        End Function

        ''' <summary>
        ''' A result counts only if both the float args and the picker result report acceptance. An
        ''' accepted close whose value is not a DRAVOLIOFilePickerResult is treated like a cancel.
        ''' </summary>
        Private Shared Function TryGetAcceptedFilePickerResult(ByVal args As DRAVOLIOFloatClosedEventArgs) As DRAVOLIOFilePickerResult
            ' Each guard returns Nothing before any cast is tried: missing args, a close not
            ' marked accepted, then a missing Result or Value.
            If args Is Nothing Then Return Nothing
            If Not args.WasAccepted Then Return Nothing
            If args.Result Is Nothing OrElse args.Result.Value Is Nothing Then Return Nothing

            ' TryCast yields Nothing instead of throwing when the value is another type.
            Dim result = TryCast(args.Result.Value, DRAVOLIOFilePickerResult)
            If result Is Nothing OrElse Not result.Accepted Then Return Nothing
            Return result
        End Function

        ''' <summary>
        ''' Nothing, "" and whitespace-only keys all map to "DRAVOLIO.FilePicker.Service". Other keys are
        ''' only trimmed, so normalizing twice gives the same key. Case is kept: " Pane " becomes
        ''' "Pane".
        ''' </summary>
        Private Shared Function NormalizeOwnerKey(ByVal ownerKey As String) As String
            ' If(ownerKey, String.Empty) turns Nothing into an empty string, so Trim is never
            ' called on Nothing.
            Dim host = (If(ownerKey, String.Empty)).Trim()
            If host.Length = 0 Then Return "DRAVOLIO.FilePicker.Service"
            Return host
        End Function

        ''' <summary>
        ''' Converts the host's surface viewport from pixels to logical units, and
        ''' ApplyDefaultBounds passes this logical rectangle on to the control.
        ''' </summary>
        Friend Function GetDefaultAvailableBoundsLogical() As SKRect
            Return _rootHost.PxToLogical(_rootHost.GetSurfaceViewportPx(0.0F))
        End Function

        ''' <summary>
        ''' Leaves the control's own bounds in place when the logical area is empty or not both
        ''' wider and taller than 1. For example, a 1 by 600 area is skipped, while 800 by 600 is
        ''' applied as it stands.
        ''' </summary>
        Private Sub ApplyDefaultBounds(ByVal picker As DRAVOLIOFilePickerControl)
            If picker Is Nothing Then Return
            Dim bounds = GetDefaultAvailableBoundsLogical()
            If bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return
            picker.SetLocalLayoutBoundsInternal(bounds)
        End Sub

        ''' <summary>
        ''' Failures in the host's invalidation are swallowed so a repaint request cannot fail the
        ''' create, show or close that triggered it. Every caller reaches this call only after its
        ''' own work is done.
        ''' </summary>
        Private Sub RequestInvalidate()
            Try
                _rootHost.RequestInvalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing)
            End Try
        End Sub

#End Region

    End Class
End Namespace
