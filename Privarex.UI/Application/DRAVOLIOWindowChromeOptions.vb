' Holds the settings a chrome controller reads when it applies a shadow and resize bands: the
' shadow mode, apply delay, pulse setting, whether borderless resize is enabled, and the grip
' width. The constructor and the presets start from the same defaults: a popup-safe shadow with no
' delay and an enabled 8-pixel resize grip. The presets differ only in the shadow mode or in
' turning resize off.
Namespace Application

    ''' <summary>
    ''' Konfiguracja dla facade <c>DRAVOLIOWindowChrome</c>.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWindowChromeOptions

        Private _ShadowMode As DRAVOLIOWindowShadowMode
        ''' <summary>
        ''' Stored as given; the controller clamps negative delays to zero when it applies them.
        ''' </summary>
        Private _ApplyDelayMs As Integer
        Private _UsePulseFix As Boolean
        Private _EnableBorderlessResize As Boolean
        ''' <summary>
        ''' Stored as given; the resize controller maps zero or negative values to 8 and clamps the
        ''' rest to 4..24.
        ''' </summary>
        Private _BorderlessResizeGripPx As Integer

        Friend Sub New()
            Me.ShadowMode = DRAVOLIOWindowShadowMode.PopupSafe
            Me.ApplyDelayMs = 0
            Me.UsePulseFix = False
            Me.EnableBorderlessResize = True
            Me.BorderlessResizeGripPx = 8
        End Sub


        ''' <summary>
        ''' Typ cienia zapewniany przez window chrome.
        ''' </summary>
        Friend Property ShadowMode() As DRAVOLIOWindowShadowMode
            Get
                Return Me._ShadowMode
            End Get
            Set(ByVal value As DRAVOLIOWindowShadowMode)
                Me._ShadowMode = value
            End Set
        End Property

        Friend Property ApplyDelayMs() As Integer
            Get
                Return Me._ApplyDelayMs
            End Get
            Set(ByVal value As Integer)
                Me._ApplyDelayMs = value
            End Set
        End Property

        Friend Property UsePulseFix() As Boolean
            Get
                Return Me._UsePulseFix
            End Get
            Set(ByVal value As Boolean)
                Me._UsePulseFix = value
            End Set
        End Property

        Friend Property EnableBorderlessResize() As Boolean
            Get
                Return Me._EnableBorderlessResize
            End Get
            Set(ByVal value As Boolean)
                Me._EnableBorderlessResize = value
            End Set
        End Property

        Friend Property BorderlessResizeGripPx() As Integer
            Get
                Return Me._BorderlessResizeGripPx
            End Get
            Set(ByVal value As Integer)
                Me._BorderlessResizeGripPx = value
            End Set
        End Property

        ''' <summary>
        ''' Standardowa wartość dla Dialogów bez ramki.
        ''' </summary>
        Friend Shared Function SoftRounded() As DRAVOLIOWindowChromeOptions
            Return New DRAVOLIOWindowChromeOptions() With {
                .ShadowMode = DRAVOLIOWindowShadowMode.PopupSafe,
                .ApplyDelayMs = 0,
                .UsePulseFix = False,
                .EnableBorderlessResize = True,
                .BorderlessResizeGripPx = 8
            }
        End Function

        ''' <summary>
        ''' Same as SoftRounded except that the shadow mode is the system DWM one.
        ''' </summary>
        Friend Shared Function SystemDwm() As DRAVOLIOWindowChromeOptions
            Return New DRAVOLIOWindowChromeOptions() With {
                .ShadowMode = DRAVOLIOWindowShadowMode.SystemDwm,
                .ApplyDelayMs = 0,
                .UsePulseFix = False,
                .EnableBorderlessResize = True,
                .BorderlessResizeGripPx = 8
            }
        End Function

        Friend Shared Function LayeredDialog() As DRAVOLIOWindowChromeOptions
            ' Starts from SoftRounded so that only resize differs; with resize off, the controller
            ' removes any existing resize controller.
            Dim options = SoftRounded()
            options.EnableBorderlessResize = False
            Return options
        End Function

    End Class

End Namespace
