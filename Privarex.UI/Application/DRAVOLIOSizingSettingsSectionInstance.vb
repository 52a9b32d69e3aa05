' Builds the size-profile section of a settings page: a segmented profile picker, a status label,
' reset, cancel and apply buttons, and optional preview controls, all created through the window's
' control factory. Picking a segment only changes a pending profile kind. Apply hands that kind to
' the window's sizing service to apply and save it, while Cancel and Reset move the pending kind
' back without applying anything. A flag mutes the picker's change callback while this code sets
' the selection itself, and a subscription to the sizing service's change event keeps the pending
' kind in step when the profile changes elsewhere. AddToPage lays the controls out on a
' presentation builder, and Dispose ends the subscription.
Namespace Application
    Friend NotInheritable Class DRAVOLIOSizingSettingsSectionInstance
        Implements IDisposable

        ''' <summary>
        ''' Shared by ToProfileId and TryParseProfileId, so segment ids round-trip; for example,
        ''' Compact becomes "size-profile:Compact" and parses back to Compact.
        ''' </summary>
        Private Const ProfileIdPrefix As String = "size-profile:"

        Private ReadOnly _window As DRAVOLIOApplicationWindow
        Private ReadOnly _options As DRAVOLIOApplicationSettingsPageOptions
        ''' <summary>
        ''' Filled in the order the controls are created. The cancel and apply buttons are added
        ''' only when IncludeActionButtons is set, and the preview controls only when
        ''' IncludePreviewControls is set.
        ''' </summary>
        Private ReadOnly _controls As List(Of Controls.DRAVOLIOControlBase)
        ''' <summary>
        ''' Kept in a field so Dispose removes the same delegate that the constructor attached to
        ''' CurrentChanged.
        ''' </summary>
        Private ReadOnly _profileChangedHandler As EventHandler(Of Layout.DRAVOLIOSizeProfileChangedEventArgs)

        Private ReadOnly _sectionTitle As Controls.DRAVOLIOLabel
        Private ReadOnly _sectionSubtitle As Controls.DRAVOLIOLabel

        Private ReadOnly _profilePicker As Controls.DRAVOLIOSegmentedControl
        Private ReadOnly _statusLabel As Controls.DRAVOLIOLabel
        Private ReadOnly _resetButton As Controls.DRAVOLIOButton
        Private ReadOnly _cancelButton As Controls.DRAVOLIOButton
        Private ReadOnly _applyButton As Controls.DRAVOLIOButton

        Private ReadOnly _previewTitle As Controls.DRAVOLIOLabel
        Private ReadOnly _previewText As Controls.DRAVOLIOLabel
        Private ReadOnly _previewButton As Controls.DRAVOLIOButton
        Private ReadOnly _previewCheckBox As Components.DRAVOLIOCheckBox
        Private ReadOnly _previewProgress As Controls.DRAVOLIOProgressBar

        ''' <summary>
        ''' The kind the user has chosen but not yet applied. It equals window.Sizing.CurrentKind
        ''' whenever there is nothing pending, and UpdateStatusText compares the two to pick its
        ''' message.
        ''' </summary>
        Private _pendingKind As Layout.DRAVOLIOSizeProfileKind
        ''' <summary>
        ''' True only inside UpdateSelectionFromPending, so a selection change made by this code is
        ''' not treated as a user choice.
        ''' </summary>
        Private _updatingSelection As Boolean
        ''' <summary>
        ''' Once set, every button and event handler returns at once.
        ''' </summary>
        Private _disposed As Boolean

        Friend Sub New(window As DRAVOLIOApplicationWindow, options As DRAVOLIOApplicationSettingsPageOptions)
            _window = window
            _options = options
            _controls = New List(Of Controls.DRAVOLIOControlBase)()
            ' Starting from the live profile makes the first status read "No pending changes".
            _pendingKind = window.Sizing.CurrentKind

            _sectionTitle = window.Controls.CreateLabel(
                SafeText(_options.SizingSectionTitle, "Size profile"),
                Sub(label)
                    label.LabelVariant = Privarex.UI.Controls.DRAVOLIOLabelVariant.Heading
                    label.TextRole = Privarex.UI.Controls.DRAVOLIOLabelTextRole.Primary
                End Sub)

            _sectionSubtitle = window.Controls.CreateLabel(
                SafeText(_options.SizingSectionSubtitle, "Change the runtime DRAVOLIO size profile."),
                Sub(label)
                    label.LabelVariant = Privarex.UI.Controls.DRAVOLIOLabelVariant.Body
                    label.TextRole = Privarex.UI.Controls.DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.MaxLines = 3
                End Sub)

            _profilePicker = window.Controls.CreateSegmentedControl(
                CreateProfileSegments(),
                Sub(control)
                    control.WithDefaultSize()
                    ' The initial selection is set before the change callback is registered on the
                    ' next line.
                    control.WithSelectedId(ToProfileId(_pendingKind))
                    control.OnSelectedIdChanged(AddressOf OnSelectedProfileIdChanged)
                End Sub)

            _statusLabel = window.Controls.CreateLabel(
                String.Empty,
                Sub(label)
                    label.LabelVariant = Privarex.UI.Controls.DRAVOLIOLabelVariant.Caption
                    label.TextRole = Privarex.UI.Controls.DRAVOLIOLabelTextRole.Muted
                End Sub)

            _resetButton = window.Controls.CreateButton(
                SafeText(_options.ResetButtonText, "Reset to Default"),
                Sub(button)
                    button.AsSubtle()
                    button.OnClick(AddressOf ResetToDefault)
                End Sub)

            _cancelButton = window.Controls.CreateButton(
                SafeText(_options.CancelButtonText, "Cancel"),
                Sub(button)
                    button.AsSubtle()
                    button.OnClick(AddressOf CancelPendingProfile)
                End Sub)

            _applyButton = window.Controls.CreateButton(
                SafeText(_options.ApplyButtonText, "Apply"),
                Sub(button)
                    button.AsPrimary()
                    button.OnClick(AddressOf ApplyPendingProfile)
                End Sub)

            _controls.Add(_sectionTitle)
            _controls.Add(_sectionSubtitle)
            _controls.Add(_profilePicker)
            _controls.Add(_statusLabel)
            _controls.Add(_resetButton)
            ' The cancel and apply buttons are always created, but they are listed here and laid
            ' out in AddToPage only under this option.
            If _options.IncludeActionButtons Then
                _controls.Add(_cancelButton)
                _controls.Add(_applyButton)
            End If

            ' When this option is off, every preview field stays Nothing, which is why AddToPage
            ' checks _previewTitle as well.
            If _options.IncludePreviewControls Then
                _previewTitle = window.Controls.CreateLabel(
                    SafeText(_options.PreviewTitle, "Preview"),
                    Sub(label)
                        label.LabelVariant = Privarex.UI.Controls.DRAVOLIOLabelVariant.Heading
                        label.TextRole = Privarex.UI.Controls.DRAVOLIOLabelTextRole.Primary
                    End Sub)

                _previewText = window.Controls.CreateLabel(
                    SafeText(_options.PreviewText, "This preview is measured by DRAVOLIOSize and arranged by DRAVOLIOLayout."),
                    Sub(label)
                        label.LabelVariant = Privarex.UI.Controls.DRAVOLIOLabelVariant.Body
                        label.TextRole = Privarex.UI.Controls.DRAVOLIOLabelTextRole.Secondary
                        label.MultiLine = True
                        label.MaxLines = 3
                    End Sub)

                _previewButton = window.Controls.CreateButton(
                    "Preview button",
                    Sub(button)
                        button.AsPrimary()
                    End Sub)

                ' Starts checked and is created with no change handler.
                _previewCheckBox = window.Controls.CreateCheckBox(
                    "Preview checkbox",
                    True,
                    Nothing)

                _previewProgress = window.Controls.CreateProgressBar(
                    Sub(progress)
                        ' A fixed sample value, so the bar shows a partial fill under the current
                        ' profile.
                        progress.WithPercent(64)
                    End Sub)

                _controls.Add(_previewTitle)
                _controls.Add(_previewText)
                _controls.Add(_previewButton)
                _controls.Add(_previewCheckBox)
                _controls.Add(_previewProgress)
            End If

            ' Syncs the picker and the status first. The runtime subscription comes last, once
            ' every control it touches exists.
            UpdateSelectionFromPending()
            UpdateStatusText()
            _profileChangedHandler = AddressOf RuntimeProfileChanged
            AddHandler window.Sizing.CurrentChanged, _profileChangedHandler
        End Sub

        Friend ReadOnly Property Controls As IReadOnlyList(Of Controls.DRAVOLIOControlBase)
            Get
                ' Returns a read-only wrapper over the live list, not a copy.
                Return _controls.AsReadOnly()
            End Get
        End Property

        Friend Sub AddToPage(presentation As Presentation.DRAVOLIOPresentationPageBuilder)
            If presentation Is Nothing Then
                Throw New ArgumentNullException(NameOf(presentation))
            End If

            presentation.SectionIntro(_sectionTitle, _sectionSubtitle)
            ' The status label serves as the split's narrative text. The picker and the reset
            ' button become its first surfaces.
            Dim builder As DRAVOLIOApplicationSplitPaneLayoutBuilder = presentation.BeginNarrativeControlInspectionSplit(_statusLabel, Nothing, Nothing)
            builder.AddSurface(_profilePicker)
            builder.AddSurface(_resetButton, DRAVOLIOApplicationSettingsLayoutPolicy.DefaultActionIntent())

            ' The preview surfaces go into the same split builder, after a second section intro
            ' that uses the preview title and text.
            If _options.IncludePreviewControls AndAlso _previewTitle IsNot Nothing Then
                presentation.SectionIntro(_previewTitle, _previewText)
                builder.AddSurface(_previewButton, DRAVOLIOApplicationSettingsLayoutPolicy.DefaultActionIntent())
                builder.AddSurface(_previewCheckBox)
                builder.AddSurface(_previewProgress)
            End If

            If _options.IncludeActionButtons Then
                ' Cancel comes before Apply, aligned to the end with equal widths and the gap that
                ' the layout policy derives from the options.
                presentation.Actions(Sub(actions)
                                         actions.AlignEnd().
                                             EqualItemWidth().
                                             Gap(DRAVOLIOApplicationSettingsLayoutPolicy.ActionGap(_options)).
                                             Add(_cancelButton, DRAVOLIOApplicationSettingsLayoutPolicy.DefaultActionIntent()).
                                             Add(_applyButton, DRAVOLIOApplicationSettingsLayoutPolicy.DefaultActionIntent())
                                     End Sub)
            End If
        End Sub

        Private Sub OnSelectedProfileIdChanged(selectedId As String)
            Dim kind As Layout.DRAVOLIOSizeProfileKind
            ' Ignores echoes from UpdateSelectionFromPending, calls after disposal and ids that do
            ' not parse. A valid pick only changes the pending kind and the status text and does
            ' not apply the profile.
            If _disposed OrElse _updatingSelection OrElse Not TryParseProfileId(selectedId, kind) Then
                Return
            End If

            _pendingKind = kind
            UpdateStatusText()
        End Sub

        Private Sub ResetToDefault()
            If _disposed Then
                Return
            End If

            ' Only the pending kind moves to Default. The profile changes when Apply is pressed.
            _pendingKind = Layout.DRAVOLIOSizeProfileKind.Default
            UpdateSelectionFromPending()
            UpdateStatusText()
        End Sub

        Private Sub ApplyPendingProfile()
            If _disposed Then
                Return
            End If

            ' Afterwards the pending kind is read back from CurrentKind rather than kept, so the
            ' picker and status show whatever kind the sizing service ended on.
            _window.Sizing.ApplyAndSave(_pendingKind)
            _pendingKind = _window.Sizing.CurrentKind
            UpdateSelectionFromPending()
            UpdateStatusText()
            ' Picker and status are already updated before the close request, so they are
            ' consistent even if the page stays open.
            If _options.CloseAfterApply Then
                RequestClose(DRAVOLIOApplicationSettingsCloseReason.Applied)
            End If
        End Sub

        Private Sub CancelPendingProfile()
            If _disposed Then
                Return
            End If

            ' Discards the pending choice by going back to the live profile.
            _pendingKind = _window.Sizing.CurrentKind
            UpdateSelectionFromPending()
            UpdateStatusText()
            If _options.CloseAfterCancel Then
                RequestClose(DRAVOLIOApplicationSettingsCloseReason.Cancel)
            End If
        End Sub

        Private Sub RuntimeProfileChanged(sender As Object, e As Layout.DRAVOLIOSizeProfileChangedEventArgs)
            If _disposed Then
                Return
            End If

            ' Follows the new profile only if the user had nothing pending, that is, if the
            ' pending kind matched the kind before the change. For example, if both were Default
            ' and the profile changes to Large, the pending kind becomes Large. If the pending
            ' kind was Compact, it stays Compact and the status reads "Selected: Compact ...
            ' Current: Large.".
            Dim sameAsPendingProfile As Boolean = True
            If e IsNot Nothing Then
                sameAsPendingProfile = _pendingKind = e.OldKind
            Else
                ' With no event data, the pending kind is compared with the already-updated
                ' current kind instead.
                sameAsPendingProfile = _pendingKind = _window.Sizing.CurrentKind
            End If

            If sameAsPendingProfile Then
                _pendingKind = _window.Sizing.CurrentKind
                UpdateSelectionFromPending()
            End If
            ' Always refreshed, because the current kind shown in the text may have changed even
            ' when the pending kind did not.
            UpdateStatusText()
        End Sub

        Private Sub UpdateSelectionFromPending()
            If _profilePicker Is Nothing Then
                Return
            End If

            ' The Finally block clears the flag even if WithSelectedId throws, so later user picks
            ' are not ignored.
            _updatingSelection = True
            Try
                _profilePicker.WithSelectedId(ToProfileId(_pendingKind))
            Finally
                _updatingSelection = False
            End Try
        End Sub

        Private Sub UpdateStatusText()
            If _statusLabel Is Nothing Then
                Return
            End If

            ' Produces one of two texts: a "no pending changes" line when pending equals current,
            ' otherwise both the selected and the current profile.
            Dim currentKind As Layout.DRAVOLIOSizeProfileKind = _window.Sizing.CurrentKind
            If _pendingKind = currentKind Then
                _statusLabel.Text = "Current size profile: " & ToDisplayName(currentKind) & ". No pending changes."
            Else
                _statusLabel.Text = "Selected: " & ToDisplayName(_pendingKind) & ". Press Apply to save. Current: " & ToDisplayName(currentKind) & "."
            End If
        End Sub

        Private Sub RequestClose(reason As DRAVOLIOApplicationSettingsCloseReason)
            ' The close callback comes from the options and may be Nothing. Any exception it
            ' throws is passed to the exception silencer as diagnostic-only, so it does not escape
            ' the button click.
            Dim handler As Action(Of DRAVOLIOApplicationSettingsCloseReason) = _options.CloseRequested
            If handler IsNot Nothing Then
                Try
                    handler.Invoke(reason)
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RequestClose")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Sets the segment order shown in the picker. The label "Touch" differs from the "Touch
        ''' Friendly" that ToDisplayName gives for the same kind.
        ''' </summary>
        Private Shared Function CreateProfileSegments() As IEnumerable(Of Components.DRAVOLIOSegmentEntry)
            Return {
                New Components.DRAVOLIOSegmentEntry(ToProfileId(Layout.DRAVOLIOSizeProfileKind.Compact), "Compact"),
                New Components.DRAVOLIOSegmentEntry(ToProfileId(Layout.DRAVOLIOSizeProfileKind.Default), "Default"),
                New Components.DRAVOLIOSegmentEntry(ToProfileId(Layout.DRAVOLIOSizeProfileKind.Comfortable), "Comfortable"),
                New Components.DRAVOLIOSegmentEntry(ToProfileId(Layout.DRAVOLIOSizeProfileKind.Large), "Large"),
                New Components.DRAVOLIOSegmentEntry(ToProfileId(Layout.DRAVOLIOSizeProfileKind.TouchFriendly), "Touch")}
        End Function

        Private Shared Function ToProfileId(kind As Layout.DRAVOLIOSizeProfileKind) As String
            ' Uses the enum member name, so "size-profile:TouchFriendly" stands for TouchFriendly.
            Return ProfileIdPrefix & kind.ToString()
        End Function

        Private Shared Function TryParseProfileId(value As String, ByRef kind As Layout.DRAVOLIOSizeProfileKind) As Boolean
            ' The out value is Default whenever parsing fails, including for null or blank input.
            kind = Layout.DRAVOLIOSizeProfileKind.Default
            Dim text As String = (If(value, String.Empty)).Trim()
            If text.Length = 0 Then
                Return False
            End If

            ' The prefix is optional and matched without regard to case, so "SIZE-PROFILE:large"
            ' and a bare "Large" both parse to Large, since the enum parse also ignores case.
            If text.StartsWith(ProfileIdPrefix, StringComparison.OrdinalIgnoreCase) Then
                text = text.Substring(ProfileIdPrefix.Length)
            End If

            Return [Enum].TryParse(text, True, kind)
        End Function

        Private Shared Function ToDisplayName(kind As Layout.DRAVOLIOSizeProfileKind) As String
            ' Default and any value not listed fall through to "Default".
            Select Case kind
                Case Layout.DRAVOLIOSizeProfileKind.Compact
                    Return "Compact"
                Case Layout.DRAVOLIOSizeProfileKind.Comfortable
                    Return "Comfortable"
                Case Layout.DRAVOLIOSizeProfileKind.Large
                    Return "Large"
                Case Layout.DRAVOLIOSizeProfileKind.TouchFriendly
                    Return "Touch Friendly"
                Case Else
                    Return "Default"
            End Select
        End Function

        ''' <summary>
        ''' Null, empty or whitespace-only text gives the fallback, and anything else is trimmed;
        ''' for example, "  Apply  " becomes "Apply", and "   " becomes the fallback.
        ''' </summary>
        Private Shared Function SafeText(value As String, fallback As String) As String
            Dim trimmed As String = (If(value, String.Empty)).Trim()
            Return If(trimmed.Length = 0, If(fallback, String.Empty), trimmed)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            ' The flag is set first, so a repeated Dispose call does nothing. Only the event
            ' subscription is released here, and the controls are not disposed by this method.
            _disposed = True
            RemoveHandler _window.Sizing.CurrentChanged, _profileChangedHandler
        End Sub
    End Class
End Namespace
