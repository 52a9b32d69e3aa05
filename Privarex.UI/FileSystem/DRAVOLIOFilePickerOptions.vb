Option Strict On
Option Explicit On
Option Infer Off

Namespace FileSystem
    ''' <summary>
    ''' Settings of a DRAVOLIOFilePickerControl: mode, texts, start path, filter and what can be
    ''' picked. The shared factories build the usual dialogs; Normalize makes the values
    ''' consistent with the mode.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFilePickerOptions

        ''' <summary>
        ''' OpenFile is the default mode, so a new instance with nothing set describes an open-file
        ''' dialog with the "*.*" filter.
        ''' </summary>
        Public Property Mode As DRAVOLIOFilePickerMode = DRAVOLIOFilePickerMode.OpenFile
        ''' <summary>
        ''' Texts start empty, but their setters accept Nothing; Normalize turns Nothing back into
        ''' empty.
        ''' </summary>
        Public Property Title As String = String.Empty
        Public Property InitialPath As String = String.Empty
        ''' <summary>
        ''' Patterns separated by ";" (for example "*.vb;*.md"); see NormalizeFilter.
        ''' </summary>
        Public Property Filter As String = "*.*"
        Public Property ShowHidden As Boolean
        ''' <summary>
        ''' Normalize forces this off in save mode; FolderPicker fixes it to False and
        ''' MultiFolderPicker to True.
        ''' </summary>
        Public Property AllowMultiSelect As Boolean
        ''' <summary>
        ''' Save mode only: the file name the picker starts with.
        ''' </summary>
        Public Property FileName As String = String.Empty
        ''' <summary>
        ''' Save mode only: ask before replacing an existing file.
        ''' </summary>
        Public Property ConfirmOverwrite As Boolean
        ''' <summary>
        ''' Empty uses the mode's own button text.
        ''' </summary>
        Public Property PrimaryButtonTextOverride As String = String.Empty
        ''' <summary>
        ''' Unlike the other texts, Normalize does not trim the footer, so its leading and trailing
        ''' spaces are kept.
        ''' </summary>
        Public Property FooterText As String = String.Empty
        ''' <summary>
        ''' PickTargets mode only: with nothing selected, the current folder is the result.
        ''' </summary>
        Public Property AcceptCurrentPathWhenNoSelection As Boolean
        ''' <summary>
        ''' PickTargets mode only. None means folders and drives.
        ''' </summary>
        Public Property TargetKinds As DRAVOLIOFileSystemSelectionKinds = DRAVOLIOFileSystemSelectionKinds.None

        ''' <summary>
        ''' A copy the caller cannot change afterwards; Nothing gives the default options.
        ''' </summary>
        Public Shared Function SafeClone(options As DRAVOLIOFilePickerOptions) As DRAVOLIOFilePickerOptions
            ' A Nothing argument yields a fresh default instance rather than an exception.
            If options Is Nothing Then Return New DRAVOLIOFilePickerOptions()
            ' MemberwiseClone copies every property value; all are strings, Booleans or enums, so
            ' a later change to the clone or to the original affects only that one object.
            Return DirectCast(options.MemberwiseClone(), DRAVOLIOFilePickerOptions)
        End Function

        ''' <summary>
        ''' Texts lose Nothing, the filter is normalized, and save mode never multi-selects or
        ''' accepts the current folder.
        ''' </summary>
        Public Sub Normalize()
            ' Texts are trimmed and Nothing becomes empty, so later code can test Length without a
            ' null check.
            Title = If(Title, String.Empty).Trim()
            InitialPath = If(InitialPath, String.Empty).Trim()
            FileName = If(FileName, String.Empty).Trim()
            PrimaryButtonTextOverride = If(PrimaryButtonTextOverride, String.Empty).Trim()
            FooterText = If(FooterText, String.Empty)
            ' A filter assigned directly to the property after construction goes through the same
            ' cleanup the factories apply.
            Filter = NormalizeFilter(Filter)

            ' Only save mode clears these two; the other modes keep whatever was set, and
            ' TargetKinds is not checked against the mode.
            If Mode = DRAVOLIOFilePickerMode.SaveFile Then
                AllowMultiSelect = False
                AcceptCurrentPathWhenNoSelection = False
            End If
        End Sub

        ''' <summary>
        ''' Empty becomes "*.*". A dialog-style filter of "label|patterns" pairs
        ''' ("Text files|*.txt|All files|*.*") keeps the patterns of its first pair.
        ''' </summary>
        Public Shared Function NormalizeFilter(filter As String) As String
            Dim normalized As String = If(filter, String.Empty).Trim()

            ' Any bar switches to dialog-style parsing and keeps parts(1): "Text files|*.txt|All
            ' files|*.*" splits into four parts and yields "*.txt".
            If normalized.Contains("|") Then
                Dim parts As String() = normalized.Split("|"c)
                ' The second part is trimmed, so "Images| *.png" yields "*.png", while "Images|"
                ' yields empty text that becomes "*.*" below.
                normalized = If(parts.Length > 1, parts(1).Trim(), String.Empty)
            End If

            ' Empty after trimming, whether from Nothing, spaces or an empty pattern part, falls
            ' back to "*.*"; a plain list such as "*.vb;*.md" is returned as trimmed.
            Return If(normalized.Length = 0, "*.*", normalized)
        End Function

        ''' <summary>
        ''' Texts are stored as given and only the filter is normalized here; Normalize trims the
        ''' texts and replaces Nothing.
        ''' </summary>
        Public Shared Function OpenFile(title As String,
                                        initialPath As String,
                                        filter As String,
                                        showHidden As Boolean,
                                        allowMultiSelect As Boolean,
                                        footerText As String,
                                        primaryButtonText As String) As DRAVOLIOFilePickerOptions
            ' Properties not set here keep their defaults: FileName empty, ConfirmOverwrite False
            ' and TargetKinds None.
            Return New DRAVOLIOFilePickerOptions() With {
                .Mode = DRAVOLIOFilePickerMode.OpenFile,
                .Title = title,
                .InitialPath = initialPath,
                .Filter = NormalizeFilter(filter),
                .ShowHidden = showHidden,
                .AllowMultiSelect = allowMultiSelect,
                .FooterText = footerText,
                .PrimaryButtonTextOverride = primaryButtonText
            }
        End Function

        ''' <summary>
        ''' The order of the last two parameters differs from OpenFile: primaryButtonText comes
        ''' before footerText here.
        ''' </summary>
        Public Shared Function SaveFile(title As String,
                                        initialPath As String,
                                        filter As String,
                                        fileName As String,
                                        confirmOverwrite As Boolean,
                                        showHidden As Boolean,
                                        primaryButtonText As String,
                                        footerText As String) As DRAVOLIOFilePickerOptions
            ' AllowMultiSelect stays at its default False, the same value Normalize enforces for
            ' save mode.
            Return New DRAVOLIOFilePickerOptions() With {
                .Mode = DRAVOLIOFilePickerMode.SaveFile,
                .Title = title,
                .InitialPath = initialPath,
                .Filter = NormalizeFilter(filter),
                .FileName = fileName,
                .ConfirmOverwrite = confirmOverwrite,
                .ShowHidden = showHidden,
                .PrimaryButtonTextOverride = primaryButtonText,
                .FooterText = footerText
            }
        End Function

        ''' <summary>
        ''' There is no filter parameter, so Filter keeps its default "*.*".
        ''' </summary>
        Public Shared Function TargetsPicker(targetKinds As DRAVOLIOFileSystemSelectionKinds,
                                             title As String,
                                             initialPath As String,
                                             showHidden As Boolean,
                                             allowMultiSelect As Boolean,
                                             primaryButtonText As String,
                                             acceptCurrentPathWhenNoSelection As Boolean,
                                             footerText As String) As DRAVOLIOFilePickerOptions
            ' TargetKinds is stored as given, so None passes through unchanged; the property's own
            ' comment gives its meaning.
            Return New DRAVOLIOFilePickerOptions() With {
                .Mode = DRAVOLIOFilePickerMode.PickTargets,
                .TargetKinds = targetKinds,
                .Title = title,
                .InitialPath = initialPath,
                .ShowHidden = showHidden,
                .AllowMultiSelect = allowMultiSelect,
                .PrimaryButtonTextOverride = primaryButtonText,
                .AcceptCurrentPathWhenNoSelection = acceptCurrentPathWhenNoSelection,
                .FooterText = footerText
            }
        End Function

        Public Shared Function FolderPicker(title As String,
                                            initialPath As String,
                                            showHidden As Boolean,
                                            primaryButtonText As String,
                                            acceptCurrentPathWhenNoSelection As Boolean,
                                            footerText As String) As DRAVOLIOFilePickerOptions
            ' Folders only, with multi-select fixed to False.
            Return TargetsPicker(DRAVOLIOFileSystemSelectionKinds.Folder, title, initialPath, showHidden, False,
                                 primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
        End Function

        Public Shared Function MultiFolderPicker(title As String,
                                                 initialPath As String,
                                                 showHidden As Boolean,
                                                 primaryButtonText As String,
                                                 acceptCurrentPathWhenNoSelection As Boolean,
                                                 footerText As String) As DRAVOLIOFilePickerOptions
            ' The same as FolderPicker except that multi-select is fixed to True.
            Return TargetsPicker(DRAVOLIOFileSystemSelectionKinds.Folder, title, initialPath, showHidden, True,
                                 primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
        End Function

        Public Shared Function DrivePicker(title As String,
                                           initialPath As String,
                                           showHidden As Boolean,
                                           allowMultiSelect As Boolean,
                                           primaryButtonText As String,
                                           footerText As String) As DRAVOLIOFilePickerOptions
            ' Drives only, and accepting the current path with nothing selected is fixed to False.
            Return TargetsPicker(DRAVOLIOFileSystemSelectionKinds.Drive, title, initialPath, showHidden, allowMultiSelect,
                                 primaryButtonText, False, footerText)
        End Function

        Public Shared Function FolderAndDrivePicker(title As String,
                                                    initialPath As String,
                                                    showHidden As Boolean,
                                                    allowMultiSelect As Boolean,
                                                    primaryButtonText As String,
                                                    acceptCurrentPathWhenNoSelection As Boolean,
                                                    footerText As String) As DRAVOLIOFilePickerOptions
            ' Both flags are combined with Or, so folders and drives are both named explicitly
            ' rather than left as None.
            Return TargetsPicker(DRAVOLIOFileSystemSelectionKinds.Folder Or DRAVOLIOFileSystemSelectionKinds.Drive,
                                 title, initialPath, showHidden, allowMultiSelect,
                                 primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
        End Function

    End Class
End Namespace
