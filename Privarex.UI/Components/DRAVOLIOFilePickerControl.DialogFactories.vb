Imports SkiaSharp

Imports Privarex.UI.Commands
Imports Privarex.UI.Controls
Imports Privarex.UI.FileSystem
Imports Privarex.UI.General

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOFilePickerControl

#Region "Convenience Creation Factories"

        ''' <summary>
        ''' The filter is normalized, and a Nothing path becomes an empty string.
        ''' </summary>
        Friend Shared Function CreateOpenFile(initialPath As String, filter As String) As DRAVOLIOFilePickerControl
            ' Goes through the one-argument constructor, so no file-system provider is passed and
            ' the options are cloned before the controller is built. Only the initial path and
            ' filter differ from the parameterless OpenFile preset.
            Return New DRAVOLIOFilePickerControl(
            DRAVOLIOFilePickerOptions.OpenFile(
                "Open File",
                If(initialPath, String.Empty),
                DRAVOLIOFilePickerOptions.NormalizeFilter(filter),
                False,
                False,
                "",
                ""))
        End Function

        ''' <summary>
        ''' A Nothing default file name becomes empty.
        ''' </summary>
        Friend Shared Function CreateSaveFile(initialPath As String,
                                              filter As String,
                                              defaultFileName As String) As DRAVOLIOFilePickerControl
            ' Apart from the initial path, filter and default file name, the arguments match the
            ' parameterless SaveFile preset, including True in the fifth slot where the Open File
            ' presets pass False.
            Return New DRAVOLIOFilePickerControl(
            DRAVOLIOFilePickerOptions.SaveFile(
                "Save File",
                If(initialPath, String.Empty),
                DRAVOLIOFilePickerOptions.NormalizeFilter(filter),
                If(defaultFileName, String.Empty),
                True,
                False,
                "",
                ""))
        End Function

        ''' <summary>
        ''' Unlike the other two factories, this one takes and normalizes no filter. The selection
        ''' kinds are Folder combined with Drive, and a Nothing path becomes an empty string.
        ''' </summary>
        Friend Shared Function CreateTargetsPicker(initialPath As String) As DRAVOLIOFilePickerControl
            Return New DRAVOLIOFilePickerControl(
            DRAVOLIOFilePickerOptions.TargetsPicker(
                DRAVOLIOFileSystemSelectionKinds.Folder Or
                DRAVOLIOFileSystemSelectionKinds.Drive,
                "Select Targets",
                If(initialPath, String.Empty),
                False,
                False,
                "",
                False,
                ""))
        End Function

#End Region

#Region "Fluent UI Aliases — Navigation"

        ''' <summary>
        ''' The navigation bar and state are updated only when the controller reports that it
        ''' actually moved. This throws after Dispose.
        ''' </summary>
        Public Sub GoBack()
            ' Throws instead of returning quietly, unlike the internal event handlers, which check
            ' _disposedLocal and return.
            ThrowIfDisposed()

            ' When the controller returns False, for example with no back history, the bar, state
            ' and paint are left untouched.
            If _controller IsNot Nothing AndAlso _controller.GoBack() Then
                SyncNavigationBarState()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Same flow as GoBack: nothing is synced, raised or repainted unless the controller
        ''' reports that it moved forward.
        ''' </summary>
        Public Sub GoForward()
            ThrowIfDisposed()

            If _controller IsNot Nothing AndAlso _controller.GoForward() Then
                SyncNavigationBarState()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

#End Region

#Region "Shell / Drawing"

        ''' <summary>
        ''' Attaching only asks for a repaint. The controller and children are not rebuilt here.
        ''' </summary>
        Protected Overrides Sub OnAttached()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Detaching does no cleanup. Handlers, children and the controller stay until Dispose.
        ''' </summary>
        Protected Overrides Sub OnDetached()
        End Sub
#End Region

    End Class

End Namespace
