Namespace Layout

    ''' <summary>
    ''' Heights of the application chrome bars, scaled by the size profile's height scale.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentSizeContractTokens

        Private Const ApplicationTopBarHeightDip As Single = 56.0F
        Private Const ApplicationMenuBarHeightDip As Single = 30.0F

        Private Sub New()
        End Sub

        ''' <summary>56 dip times the normalized profile's HeightScale.</summary>
        Friend Shared Function ResolveApplicationTopBarHeight(profile As DRAVOLIOSizeProfile) As Single
            Return ApplicationTopBarHeightDip * DRAVOLIOSizeProfile.Normalize(profile).HeightScale
        End Function

        ''' <summary>30 dip times the normalized profile's HeightScale.</summary>
        Friend Shared Function ResolveApplicationMenuBarHeight(profile As DRAVOLIOSizeProfile) As Single
            Return ApplicationMenuBarHeightDip * DRAVOLIOSizeProfile.Normalize(profile).HeightScale
        End Function

    End Class

End Namespace
