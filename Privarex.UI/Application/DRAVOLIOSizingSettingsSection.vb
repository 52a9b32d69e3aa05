' Creates sizing settings section instances bound to a window. The descriptor holds no state and
' can only be obtained through Create. CreateInstance rejects a null window and normalizes the
' page options before passing both to the instance.
Option Explicit On
Option Strict On
Option Infer Off

Namespace Application
    ''' <summary>
    ''' Owned setting section descriptor for DRAVOLIO application sizing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizingSettingsSection
        Private Sub New()
        End Sub

        Friend Shared Function Create() As DRAVOLIOSizingSettingsSection
            Return New DRAVOLIOSizingSettingsSection()
        End Function

        Friend Function CreateInstance(window As DRAVOLIOApplicationWindow, options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOSizingSettingsSectionInstance
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            ' Options are normalized here, so a null options value is handled the same way as on
            ' the settings page paths.
            Return New DRAVOLIOSizingSettingsSectionInstance(window, DRAVOLIOApplicationSettingsPageOptions.Normalize(options))
        End Function
    End Class
End Namespace
