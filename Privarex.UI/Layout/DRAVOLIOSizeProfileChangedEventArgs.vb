Option Explicit On
Option Strict On
Option Infer Off

Namespace Layout

    ''' <summary>
    ''' Event payload exposed by Size/Layout runtime profile changes.
    ''' All supported built-in profiles use this payload; custom future profiles can travel through the same shape.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSizeProfileChangedEventArgs
        Inherits EventArgs

        Private _OldProfile As DRAVOLIOSizeProfile
        Private _NewProfile As DRAVOLIOSizeProfile

        ''' <summary>
        ''' Both profiles are normalized here, so OldKind and NewKind always come from normalized
        ''' values.
        ''' </summary>
        Friend Sub New(oldProfile As DRAVOLIOSizeProfile, newProfile As DRAVOLIOSizeProfile)
            _OldProfile = DRAVOLIOSizeProfile.Normalize(oldProfile)
            _NewProfile = DRAVOLIOSizeProfile.Normalize(newProfile)
        End Sub

        Public ReadOnly Property OldProfile As DRAVOLIOSizeProfile
            Get
                Return _OldProfile
            End Get
        End Property

        Public ReadOnly Property NewProfile As DRAVOLIOSizeProfile
            Get
                Return _NewProfile
            End Get
        End Property

        ''' <summary>
        ''' These are shortcuts for handlers that only compare kinds, the same comparison TryUse
        ''' uses to decide a change.
        ''' </summary>
        Public ReadOnly Property OldKind As DRAVOLIOSizeProfileKind
            Get
                Return OldProfile.Kind
            End Get
        End Property

        Public ReadOnly Property NewKind As DRAVOLIOSizeProfileKind
            Get
                Return NewProfile.Kind
            End Get
        End Property
    End Class

End Namespace
