' Public operations that callers run on the picker. Each one throws if the control is disposed and
' hands the work to the controller or the browser. It then resynchronises the navigation bar,
' raises StateChanged and repaints; nothing happens when the controller or browser is absent.
' SelectFirst skips the navigation bar sync, and UseSelectedFileNameForSave copies the
' controller's save name back into the name box.
Imports SkiaSharp

Imports Privarex.UI.Controls
Imports Privarex.UI.FileSystem
Imports Privarex.UI.Composition
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering

Namespace Components

    ''' <summary>
    ''' Explicit operations and simple state queries.
    ''' </summary>
    Partial Public NotInheritable Class DRAVOLIOFilePickerControl


#Region "Public Operations"

        ''' <summary>
        ''' The name box text is pushed into the controller first, so a name typed in Save mode is
        ''' part of the accepted result. Without a controller an empty result is returned.
        ''' </summary>
        Public Function AcceptSelection() As DRAVOLIOFilePickerResult
            ThrowIfDisposed()

            SyncControllerSaveFileNameFromTextBox()

            If _controller Is Nothing Then
                Return New DRAVOLIOFilePickerResult()
            End If

            Return _controller.AcceptSelection()
        End Function

        Public Sub CancelSelection()
            ThrowIfDisposed()

            If _controller IsNot Nothing Then
                _controller.CancelSelection()
            End If
        End Sub

        Public Sub LoadRoots()
            ThrowIfDisposed()

            If _controller IsNot Nothing Then
                _controller.LoadRoots()
                SyncNavigationBarState()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Refresh goes through the browser rather than the controller, so without a browser it
        ''' does nothing at all.
        ''' </summary>
        Public Sub RefreshItems()
            ThrowIfDisposed()

            If _browser IsNot Nothing Then
                _browser.RefreshItems()
                SyncNavigationBarState()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        Public Sub NavigateUp()
            ThrowIfDisposed()

            If _controller IsNot Nothing Then
                _controller.NavigateUp()
                SyncNavigationBarState()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        Public Sub NavigateTo(path As String)
            ThrowIfDisposed()

            If _controller IsNot Nothing Then
                _controller.NavigateTo(If(path, String.Empty))
                SyncNavigationBarState()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        Public Sub SelectFirst()
            ThrowIfDisposed()

            If _controller IsNot Nothing Then
                _controller.SelectFirst()
                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

        Public Sub UseSelectedFileNameForSave()
            ThrowIfDisposed()

            If _controller IsNot Nothing Then
                _controller.UseSelectedFileNameForSave()
                SyncFileNameBoxFromController()

                RaiseStateChanged()
                SafeInvalidate()
            End If
        End Sub

#End Region

    End Class

End Namespace
