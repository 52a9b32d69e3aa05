' Public settings of the picker, kept in the options object owned by the controller. Most setters
' compare the new value with the current one and stop on a match. Otherwise UpdateOptions clones
' the options, applies the change and normalizes, then calls RebuildWithOptions; that replaces the
' controller and browser while keeping the current folder and the selected name. FileName and
' InitialPath work differently: the first writes straight to the controller and the name box, and
' the second navigates. Read-only properties report the controller's path and selection, falling
' back to empty values, Nothing or -1 when there is no controller or browser.
Imports System.Collections.Generic
Imports SkiaSharp

Imports Privarex.UI.Controls
Imports Privarex.UI.FileSystem
Imports Privarex.UI.Rendering

Namespace Components

    ''' <summary>
    ''' Presentation properties and recoverable state snapshots.
    ''' These properties rebuild the controller when picker options change.
    ''' </summary>
    Partial Public NotInheritable Class DRAVOLIOFilePickerControl

        Private ReadOnly _footerLabel As New DRAVOLIOLabel()
        ''' <summary>
        ''' Shell result from the last Render, exposed through LastPanelShellResult. It is Nothing
        ''' when the shell had no content area.
        ''' </summary>
        Private _lastShellResult As DRAVOLIOPanelShellResult
        ''' <summary>
        ''' Close-button hover and pressed state, set by SetPanelShellCloseButtonInteraction and
        ''' passed to the shell on each draw.
        ''' </summary>
        Private _panelShellCloseHover As Boolean
        Private _panelShellClosePressed As Boolean

        ''' <summary>
        ''' The options currently in force. When there is no controller, or it has no options, a new
        ''' default instance is returned, and changes made to that fallback instance are not kept.
        ''' </summary>
        Private ReadOnly Property CurrentOptions As DRAVOLIOFilePickerOptions
            Get
                If _controller Is Nothing OrElse _controller.Options Is Nothing Then
                    Return New DRAVOLIOFilePickerOptions()
                End If

                Return _controller.Options
            End Get
        End Property

        ''' <summary>
        ''' Returns a clone, so the caller can mutate it without touching the controller's options.
        ''' </summary>
        Private Function GetOptionsSnapshot() As DRAVOLIOFilePickerOptions
            Return DRAVOLIOFilePickerOptions.SafeClone(CurrentOptions)
        End Function

        ''' <summary>
        ''' Applies one change to a copy of the options and rebuilds the picker from it. Even with
        ''' fullRebuild = False the controller is recreated; the flag only adds a BuildButtons pass
        ''' after the rebuild. keepPath carries the current folder and the selected name over to the
        ''' new controller. A Nothing mutator does nothing.
        ''' </summary>
        Private Sub UpdateOptions(mutator As Action(Of DRAVOLIOFilePickerOptions),
                                  fullRebuild As Boolean,
                                  keepPath As Boolean)
            If mutator Is Nothing Then
                Return
            End If

            Dim options As DRAVOLIOFilePickerOptions = GetOptionsSnapshot()

            mutator(options)
            options.Normalize()

            RebuildWithOptions(
            options,
            fullRebuild:=fullRebuild,
            keepPath:=keepPath
        )
        End Sub

#Region "Options Snapshot"

        ''' <summary>
        ''' Returns a fresh copy on each read, so editing the returned object changes nothing until
        ''' it is passed to ApplyOptions.
        ''' </summary>
        Public ReadOnly Property PickerOptions As DRAVOLIOFilePickerOptions
            Get
                Return GetOptionsSnapshot()
            End Get
        End Property

        ''' <summary>
        ''' Replaces all options with a copy of the argument and rebuilds without keeping the
        ''' current folder or selection. A Nothing argument throws ArgumentNullException.
        ''' </summary>
        Public Sub ApplyOptions(options As DRAVOLIOFilePickerOptions)
            If options Is Nothing Then
                Throw New ArgumentNullException(NameOf(options))
            End If

            Dim safeOptions As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.SafeClone(options)

            RebuildWithOptions(
            safeOptions,
            fullRebuild:=True,
            keepPath:=False
        )
        End Sub

#End Region


#Region "Compatibility Presentation Properties"

        Public Property FooterText As String
            Get
                Return CurrentOptions.FooterText
            End Get

            Set(value As String)
                Dim cleanValue As String = If(value, String.Empty)

                ' Nothing is treated as empty, and an unchanged value returns before any rebuild,
                ' since every accepted change recreates the controller.
                If String.Equals(CurrentOptions.FooterText,
                         cleanValue,
                         StringComparison.Ordinal) Then
                    Return
                End If

                UpdateOptions(
                Sub(options As DRAVOLIOFilePickerOptions)
                    options.FooterText = cleanValue
                End Sub,
                fullRebuild:=False,
                keepPath:=True
            )
            End Set
        End Property

        Friend ReadOnly Property Browser As DRAVOLIOFileBrowser
            Get
                Return _browser
            End Get
        End Property

#End Region

#Region "Data Properties"

#Region "Visual Compatibility Properties (read/write convenience rebuild)"

        ''' <summary>
        ''' A mode change rebuilds with buttons and keeps the current folder. Normalize runs inside
        ''' the mutator and again in UpdateOptions.
        ''' </summary>
        Public Property Mode As DRAVOLIOFilePickerMode
            Get
                Return CurrentOptions.Mode
            End Get

            Set(value As DRAVOLIOFilePickerMode)
                If CurrentOptions.Mode = value Then
                    Return
                End If

                UpdateOptions(
                Sub(options As DRAVOLIOFilePickerOptions)
                    options.Mode = value
                    options.Normalize()
                End Sub,
                fullRebuild:=True,
                keepPath:=True
            )
            End Set
        End Property

        Public Property Title As String
            Get
                Return CurrentOptions.Title
            End Get

            Set(value As String)
                Dim cleanValue As String = If(value, String.Empty)

                If String.Equals(CurrentOptions.Title,
                         cleanValue,
                         StringComparison.Ordinal) Then
                    Return
                End If

                UpdateOptions(
                Sub(options As DRAVOLIOFilePickerOptions)
                    options.Title = cleanValue
                End Sub,
                fullRebuild:=False,
                keepPath:=True
            )
            End Set
        End Property

        Public Property InitialPath As String
            Get
                Return CurrentOptions.InitialPath
            End Get

            Set(value As String)
                ' Path changes navigate through the picker instead of rebuilding.
                NavigateTo(If(value, String.Empty))
            End Set
        End Property

        ''' <summary>
        ''' FileName skips the options rebuild. The setter writes SaveFileName on the controller and
        ''' updates the name box only when its text differs. It then raises StateChanged and
        ''' repaints, even if the value was unchanged. The getter reads the options' FileName, not
        ''' the controller's SaveFileName.
        ''' </summary>
        Public Property FileName As String
            Get
                Return CurrentOptions.FileName
            End Get

            Set(value As String)
                Dim cleanValue As String = If(value, String.Empty)

                If _controller IsNot Nothing Then
                    _controller.SaveFileName = cleanValue
                End If
                If _fileNameBox IsNot Nothing AndAlso
                   Not String.Equals(_fileNameBox.Text,
                             cleanValue,
                             StringComparison.Ordinal) Then
                    _fileNameBox.Text = cleanValue
                End If

                RaiseStateChanged()
                SafeInvalidate()
            End Set
        End Property

        Public Property AllowMultiSelect As Boolean
            Get
                Return CurrentOptions.AllowMultiSelect
            End Get

            Set(value As Boolean)
                If CurrentOptions.AllowMultiSelect = value Then
                    Return
                End If

                UpdateOptions(
                Sub(options As DRAVOLIOFilePickerOptions)
                    options.AllowMultiSelect = value
                    options.Normalize()
                End Sub,
                fullRebuild:=True,
                keepPath:=True
            )
            End Set
        End Property

        Public Property ShowHidden As Boolean
            Get
                Return CurrentOptions.ShowHidden
            End Get

            Set(value As Boolean)
                If CurrentOptions.ShowHidden = value Then
                    Return
                End If

                ' Apply immediately when the browser is live, then persist in options.
                If _browser IsNot Nothing Then
                    _browser.ShowHidden = value
                End If

                ' The rebuild that follows still recreates the browser, and the new value is
                ' carried in its options.
                UpdateOptions(
                Sub(options As DRAVOLIOFilePickerOptions)
                    options.ShowHidden = value
                End Sub,
                fullRebuild:=False,
                keepPath:=True
            )
            End Set
        End Property

        Public Property Filter As String
            Get
                Return CurrentOptions.Filter
            End Get

            Set(value As String)
                ' The value is normalized before comparing, and the comparison ignores case. Two
                ' filters that differ only in letter case after normalization therefore count as
                ' unchanged, and nothing is rebuilt.
                Dim cleanValue As String = DRAVOLIOFilePickerOptions.NormalizeFilter(value)
                If String.Equals(CurrentOptions.Filter,
                         cleanValue,
                         StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                If _browser IsNot Nothing Then
                    _browser.Filter = cleanValue
                End If

                UpdateOptions(
                Sub(options As DRAVOLIOFilePickerOptions)
                    options.Filter = cleanValue
                End Sub,
                fullRebuild:=False,
                keepPath:=True
            )
            End Set
        End Property

        Public Property ConfirmOverwrite As Boolean
            Get
                Return CurrentOptions.ConfirmOverwrite
            End Get

            Set(value As Boolean)
                If CurrentOptions.ConfirmOverwrite = value Then
                    Return
                End If

                UpdateOptions(
                Sub(options As DRAVOLIOFilePickerOptions)
                    options.ConfirmOverwrite = value
                End Sub,
                fullRebuild:=False,
                keepPath:=True
            )
            End Set
        End Property

        Public Property PrimaryButtonTextOverride As String
            Get
                Return CurrentOptions.PrimaryButtonTextOverride
            End Get

            Set(value As String)
                Dim cleanValue As String = If(value, String.Empty)

                If String.Equals(CurrentOptions.PrimaryButtonTextOverride,
                         cleanValue,
                         StringComparison.Ordinal) Then
                    Return
                End If

                UpdateOptions(
                Sub(options As DRAVOLIOFilePickerOptions)
                    options.PrimaryButtonTextOverride = cleanValue
                End Sub,
                fullRebuild:=False,
                keepPath:=True
            )
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Empty when there is no controller.
        ''' </summary>
        Public ReadOnly Property CurrentPath As String
            Get
                If _controller Is Nothing Then
                    Return String.Empty
                End If

                Return _controller.CurrentPath
            End Get
        End Property
        Friend ReadOnly Property SelectedItem As FileSystemEntry
            Get
                If _controller Is Nothing Then
                    Return Nothing
                End If

                Return _controller.SelectedItem
            End Get
        End Property

        ''' <summary>
        ''' Path of the controller's single selected item, not trimmed, or empty when nothing is
        ''' selected.
        ''' </summary>
        Public ReadOnly Property SelectedPath As String
            Get
                If _controller Is Nothing OrElse
                   _controller.SelectedItem Is Nothing Then
                    Return String.Empty
                End If

                Return If(_controller.SelectedItem.FullPath, String.Empty)
            End Get
        End Property

        ''' <summary>
        ''' Builds a new list on each read from the controller's selected items. Nothing entries and
        ''' paths that are blank after trimming are skipped; for example, entries with paths
        ''' "C:\a.txt", " " and Nothing yield just "C:\a.txt".
        ''' </summary>
        Public ReadOnly Property SelectedPaths As IReadOnlyList(Of String)
            Get
                Dim result As New List(Of String)()

                If _controller Is Nothing Then
                    Return result
                End If

                For Each entry As FileSystemEntry In _controller.SelectedItems
                    If entry Is Nothing Then Continue For
                    Dim path As String = If(entry.FullPath, String.Empty).Trim()
                    If path.Length > 0 Then result.Add(path)
                Next

                Return result
            End Get
        End Property

        ''' <summary>
        ''' -1 when there is no browser; otherwise the browser's own selected index.
        ''' </summary>
        Public ReadOnly Property SelectedIndex As Integer
            Get
                If _browser Is Nothing Then
                    Return -1
                End If

                Return _browser.SelectedIndex
            End Get
        End Property

        Public ReadOnly Property CanAccept As Boolean
            Get
                If _controller Is Nothing Then
                    Return False
                End If

                Return _controller.CanAccept
            End Get
        End Property

#End Region

#Region "Mode State"

        ''' <summary>
        ''' The mode flags read CurrentOptions, so with no controller they reflect a default options
        ''' instance.
        ''' </summary>
        Public ReadOnly Property IsSaveMode As Boolean
            Get
                Return CurrentOptions.Mode = DRAVOLIOFilePickerMode.SaveFile
            End Get
        End Property

        Public ReadOnly Property IsOpenFileMode As Boolean
            Get
                Return CurrentOptions.Mode = DRAVOLIOFilePickerMode.OpenFile
            End Get
        End Property

        Public ReadOnly Property IsPickTargetsMode As Boolean
            Get
                Return CurrentOptions.Mode = DRAVOLIOFilePickerMode.PickTargets
            End Get
        End Property

#End Region

    End Class

End Namespace
