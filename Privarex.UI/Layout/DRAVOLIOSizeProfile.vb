Option Strict On
Option Explicit On

Namespace Layout

    ''' <summary>
    ''' Immutable runtime size profile snapshot: the density and the scales that every size, gap
    ''' and inset of the layout is multiplied by. One shared instance exists per kind.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSizeProfile

        ''' <summary>
        ''' Compact preset. DRAVOLIOSizeResolver multiplies the measured desired, minimum and finite
        ''' maximum by these scales, so a 100x40 desired size becomes 90x34 and its insets shrink to
        ''' 0.82. A Compact size intent applies its own 0.9 factor before this one, so a 100-wide
        ''' control ends at 81.
        ''' </summary>
        Private Shared ReadOnly _compact As New DRAVOLIOSizeProfile(DRAVOLIOSizeProfileKind.Compact, DRAVOLIOControlDensity.Compact, 0.9F, 0.85F, 0.82F)
        ''' <summary>
        ''' Scales of 1 leave every size and inset unchanged. This instance is also what FromKind,
        ''' FromDensity and Normalize return for anything they do not map.
        ''' </summary>
        Private Shared ReadOnly _default As New DRAVOLIOSizeProfile(DRAVOLIOSizeProfileKind.Default, DRAVOLIOControlDensity.Default, 1.0F, 1.0F, 1.0F)
        Private Shared ReadOnly _comfortable As New DRAVOLIOSizeProfile(DRAVOLIOSizeProfileKind.Comfortable, DRAVOLIOControlDensity.Comfortable, 1.05F, 1.1F, 1.08F)
        ''' <summary>
        ''' Large has the same density as the Comfortable preset. FromDensity maps Comfortable
        ''' density to the Comfortable preset, so it never returns Large; only FromKind or the Large
        ''' property yields it.
        ''' </summary>
        Private Shared ReadOnly _large As New DRAVOLIOSizeProfile(DRAVOLIOSizeProfileKind.Large, DRAVOLIOControlDensity.Comfortable, 1.15F, 1.2F, 1.15F)
        ''' <summary>
        ''' Height grows more than width here: a 100x40 desired size becomes 110x52.
        ''' </summary>
        Private Shared ReadOnly _touchFriendly As New DRAVOLIOSizeProfile(DRAVOLIOSizeProfileKind.TouchFriendly, DRAVOLIOControlDensity.TouchFriendly, 1.1F, 1.3F, 1.18F)

        ''' <summary>
        ''' The constructor is private, so the five shared presets above are the only instances the
        ''' class creates.
        ''' </summary>
        Private Sub New(kind As DRAVOLIOSizeProfileKind, density As DRAVOLIOControlDensity, widthScale As Single, heightScale As Single, gapScale As Single)
            ' Scales are stored as given, with no range or finiteness check.
            Me.Kind = kind
            Me.Density = density
            Me.WidthScale = widthScale
            Me.HeightScale = heightScale
            Me.GapScale = gapScale
        End Sub

        ''' <summary>
        ''' Kind is the key that FromKind and Normalize use to find the matching shared preset.
        ''' </summary>
        Public ReadOnly Property Kind As DRAVOLIOSizeProfileKind
        Public ReadOnly Property Density As DRAVOLIOControlDensity
        Public ReadOnly Property WidthScale As Single
        Public ReadOnly Property HeightScale As Single
        Public ReadOnly Property GapScale As Single

        Public Shared ReadOnly Property Compact As DRAVOLIOSizeProfile
            Get
                Return _compact
            End Get
        End Property

        Public Shared ReadOnly Property [Default] As DRAVOLIOSizeProfile
            Get
                Return _default
            End Get
        End Property

        Public Shared ReadOnly Property Comfortable As DRAVOLIOSizeProfile
            Get
                Return _comfortable
            End Get
        End Property

        Public Shared ReadOnly Property Large As DRAVOLIOSizeProfile
            Get
                Return _large
            End Get
        End Property

        Public Shared ReadOnly Property TouchFriendly As DRAVOLIOSizeProfile
            Get
                Return _touchFriendly
            End Get
        End Property

        ''' <summary>
        ''' A kind outside the declared members gives Default.
        ''' </summary>
        Public Shared Function FromKind(kind As DRAVOLIOSizeProfileKind) As DRAVOLIOSizeProfile
            ' Default has no Case of its own; it falls into Case Else together with undefined enum
            ' values.
            Select Case kind
                Case DRAVOLIOSizeProfileKind.Compact : Return _compact
                Case DRAVOLIOSizeProfileKind.Comfortable : Return _comfortable
                Case DRAVOLIOSizeProfileKind.Large : Return _large
                Case DRAVOLIOSizeProfileKind.TouchFriendly : Return _touchFriendly
                Case Else : Return _default
            End Select
        End Function

        ''' <summary>
        ''' Maps a control density to the profile of the same name; an undefined density gives
        ''' Default.
        ''' </summary>
        Public Shared Function FromDensity(density As DRAVOLIOControlDensity) As DRAVOLIOSizeProfile
            ' A density with no Case of its own, Default among them, falls to Case Else and yields
            ' the Default preset.
            Select Case density
                Case DRAVOLIOControlDensity.Compact : Return _compact
                Case DRAVOLIOControlDensity.Comfortable : Return _comfortable
                Case DRAVOLIOControlDensity.TouchFriendly : Return _touchFriendly
                Case Else : Return _default
            End Select
        End Function

        ''' <summary>
        ''' Nothing becomes Default; any other profile is replaced by the shared preset of its kind.
        ''' </summary>
        Public Shared Function Normalize(profile As DRAVOLIOSizeProfile) As DRAVOLIOSizeProfile
            If profile Is Nothing Then Return _default
            ' Even a profile that is already a shared preset goes back through FromKind, so the
            ' caller always gets the shared instance for that kind.
            Return FromKind(profile.Kind)
        End Function

        Public Overrides Function ToString() As String
            ' Gives the kind's enum name, for example "TouchFriendly". A value outside the
            ' declared members prints as its number.
            Return Kind.ToString()
        End Function

    End Class

End Namespace
