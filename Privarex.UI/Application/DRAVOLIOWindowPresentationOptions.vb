' Holds the settings that decide where a window opens and whether its placement is read from or
' written to storage. Normalize reconciles these settings with a presentation profile before the
' planner reads them. The two factory methods give the common combinations, and the parameterless
' constructor gives defaults that Normalize trims back when no persistence key is set.
Imports Privarex.UI.Layout

Namespace Application

    Friend NotInheritable Class DRAVOLIOWindowPresentationOptions

        ''' <summary>
        ''' Defaults turn restore and save on, but PersistenceKey stays Nothing, so unless a key is
        ''' assigned Normalize switches all three flags off.
        ''' </summary>
        Friend Sub New()
            StartupPlacement = DRAVOLIOWindowStartupPlacement.Auto
            RestoreUserChoice = True
            RestoreProfileChoice = True
            SaveUserChoice = True
            ApplySizeProfile = False
            SizeProfileKind = DRAVOLIOSizeProfileKind.Default
        End Sub

        Friend Property PersistenceKey As String
        Friend Property StartupPlacement As DRAVOLIOWindowStartupPlacement
        Friend Property RestoreUserChoice As Boolean
        Friend Property RestoreProfileChoice As Boolean
        Friend Property SaveUserChoice As Boolean
        Friend Property ApplySizeProfile As Boolean
        Friend Property SizeProfileKind As DRAVOLIOSizeProfileKind

        ''' <summary>
        ''' Asks for the saved placement under the given key to be restored; if the key is blank,
        ''' Normalize turns this into Auto with persistence off.
        ''' </summary>
        Friend Shared Function UserPreferences(ByVal persistenceKey As String) As DRAVOLIOWindowPresentationOptions
            Return New DRAVOLIOWindowPresentationOptions() With {
                .PersistenceKey = persistenceKey,
                .StartupPlacement = DRAVOLIOWindowStartupPlacement.RestoreUserChoice,
                .RestoreUserChoice = True,
                .RestoreProfileChoice = True,
                .SaveUserChoice = True
            }
        End Function

        ''' <summary>
        ''' Fixes the placement for this showing only: nothing is restored from storage and nothing
        ''' is saved to it.
        ''' </summary>
        Friend Shared Function OneShot(Optional ByVal placement As DRAVOLIOWindowStartupPlacement = DRAVOLIOWindowStartupPlacement.CenterOnScreen) As DRAVOLIOWindowPresentationOptions
            Return New DRAVOLIOWindowPresentationOptions() With {
                .StartupPlacement = placement,
                .RestoreUserChoice = False,
                .RestoreProfileChoice = False,
                .SaveUserChoice = False
            }
        End Function

        ''' <summary>
        ''' A non-null options object is changed in place and returned, not copied. Unless
        ''' ApplySizeProfile is set, SizeProfileKind is replaced by the profile's, so a Nothing
        ''' profile becomes Standard and gives Default.
        ''' </summary>
        Friend Shared Function Normalize(ByVal options As DRAVOLIOWindowPresentationOptions,
                                         ByVal profile As DRAVOLIOWindowPresentationProfile) As DRAVOLIOWindowPresentationOptions
            Dim normalizedOptions = If(options, New DRAVOLIOWindowPresentationOptions())
            Dim normalizedProfile = DRAVOLIOWindowPresentationProfile.Normalize(profile)

            If Not normalizedOptions.ApplySizeProfile Then
                normalizedOptions.SizeProfileKind = normalizedProfile.SizeProfileKind
            End If

            If String.IsNullOrWhiteSpace(normalizedOptions.PersistenceKey) Then
                normalizedOptions.RestoreUserChoice = False
                normalizedOptions.RestoreProfileChoice = False
                normalizedOptions.SaveUserChoice = False

                If normalizedOptions.StartupPlacement = DRAVOLIOWindowStartupPlacement.RestoreUserChoice Then
                    normalizedOptions.StartupPlacement = DRAVOLIOWindowStartupPlacement.Auto
                End If
            End If

            Return normalizedOptions
        End Function

    End Class

End Namespace
