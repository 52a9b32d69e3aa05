' Defines six fixed window-size presets. Each preset pairs a profile kind with a size profile
' kind, width and height fractions of the usable screen area, and minimum pixel sizes. Instances
' come only from the private constructor, which sanitizes its inputs, and are reached through the
' shared properties, FromKind or Normalize. None is changed after construction, so every caller
' shares the same instances. The planner reads the ratios and minimums to size windows, and the
' options normalization copies SizeProfileKind.
Imports Privarex.UI.Layout

Namespace Application

    Friend NotInheritable Class DRAVOLIOWindowPresentationProfile

        ''' <summary>
        ''' Utility and Compact share the Compact size profile but differ in ratios. On a 1872x992
        ''' usable area, Utility gives 636x317 before its 320 minimum height raises the height to
        ''' 320.
        ''' </summary>
        Private Shared ReadOnly _utility As New DRAVOLIOWindowPresentationProfile(DRAVOLIOWindowPresentationProfileKind.Utility,
                                                                             DRAVOLIOSizeProfileKind.Compact,
                                                                             0.34F,
                                                                             0.32F,
                                                                             560,
                                                                             320)

        Private Shared ReadOnly _compact As New DRAVOLIOWindowPresentationProfile(DRAVOLIOWindowPresentationProfileKind.Compact,
                                                                             DRAVOLIOSizeProfileKind.Compact,
                                                                             0.46F,
                                                                             0.54F,
                                                                             640,
                                                                             420)

        ''' <summary>
        ''' Standard is the fallback that FromKind returns for unlisted kinds and that Normalize
        ''' returns for Nothing.
        ''' </summary>
        Private Shared ReadOnly _standard As New DRAVOLIOWindowPresentationProfile(DRAVOLIOWindowPresentationProfileKind.Standard,
                                                                              DRAVOLIOSizeProfileKind.Default,
                                                                              0.68F,
                                                                              0.72F,
                                                                              860,
                                                                              560)

        Private Shared ReadOnly _spacious As New DRAVOLIOWindowPresentationProfile(DRAVOLIOWindowPresentationProfileKind.Spacious,
                                                                              DRAVOLIOSizeProfileKind.Comfortable,
                                                                              0.76F,
                                                                              0.78F,
                                                                              980,
                                                                              620)

        ''' <summary>
        ''' Spacious and Productive share Comfortable. Larger presets raise both the fractions and
        ''' the minimums, so on small screens the minimums, capped by the usable area, decide the
        ''' size.
        ''' </summary>
        Private Shared ReadOnly _productive As New DRAVOLIOWindowPresentationProfile(DRAVOLIOWindowPresentationProfileKind.Productive,
                                                                                DRAVOLIOSizeProfileKind.Comfortable,
                                                                                0.84F,
                                                                                0.84F,
                                                                                1120,
                                                                                680)

        Private Shared ReadOnly _immersive As New DRAVOLIOWindowPresentationProfile(DRAVOLIOWindowPresentationProfileKind.Immersive,
                                                                               DRAVOLIOSizeProfileKind.Large,
                                                                               0.92F,
                                                                               0.9F,
                                                                               1240,
                                                                               720)

        ''' <summary>
        ''' These backing fields are set once in the constructor, and no member writes them
        ''' afterwards.
        ''' </summary>
        Private _Kind As DRAVOLIOWindowPresentationProfileKind
        Private _SizeProfileKind As DRAVOLIOSizeProfileKind
        Private _WidthRatio As Single
        Private _HeightRatio As Single
        Private _MinimumWidth As Integer
        Private _MinimumHeight As Integer

        ''' <summary>
        ''' Ratios are forced into the range 0.2 to 0.98 and minimums are floored at 320x240, the
        ''' same floors the planner applies, so a preset can never ask for less than that.
        ''' </summary>
        Private Sub New(ByVal kind As DRAVOLIOWindowPresentationProfileKind,
                        ByVal sizeProfileKind As DRAVOLIOSizeProfileKind,
                        ByVal widthRatio As Single,
                        ByVal heightRatio As Single,
                        ByVal minimumWidth As Integer,
                        ByVal minimumHeight As Integer)
            _Kind = kind
            _SizeProfileKind = sizeProfileKind
            _WidthRatio = SanitizeRatio(widthRatio)
            _HeightRatio = SanitizeRatio(heightRatio)
            _MinimumWidth = System.Math.Max(320, minimumWidth)
            _MinimumHeight = System.Math.Max(240, minimumHeight)
        End Sub

        ''' <summary>
        ''' Each shared property returns the same cached instance, so profiles obtained here can be
        ''' compared by reference.
        ''' </summary>
        Friend Shared ReadOnly Property Utility As DRAVOLIOWindowPresentationProfile
            Get
                Return _utility
            End Get
        End Property

        Friend Shared ReadOnly Property Compact As DRAVOLIOWindowPresentationProfile
            Get
                Return _compact
            End Get
        End Property

        Friend Shared ReadOnly Property Standard As DRAVOLIOWindowPresentationProfile
            Get
                Return _standard
            End Get
        End Property

        Friend Shared ReadOnly Property Spacious As DRAVOLIOWindowPresentationProfile
            Get
                Return _spacious
            End Get
        End Property

        Friend Shared ReadOnly Property Productive As DRAVOLIOWindowPresentationProfile
            Get
                Return _productive
            End Get
        End Property

        Friend Shared ReadOnly Property Immersive As DRAVOLIOWindowPresentationProfile
            Get
                Return _immersive
            End Get
        End Property

        ''' <summary>
        ''' Kind is what the planner writes into each state it produces, and the store persists it.
        ''' </summary>
        Friend ReadOnly Property Kind As DRAVOLIOWindowPresentationProfileKind
            Get
                Return _Kind
            End Get
        End Property

        Friend ReadOnly Property SizeProfileKind As DRAVOLIOSizeProfileKind
            Get
                Return _SizeProfileKind
            End Get
        End Property

        ''' <summary>
        ''' Fraction of the guard-inset working area width; after construction it always lies
        ''' between 0.2 and 0.98.
        ''' </summary>
        Friend ReadOnly Property WidthRatio As Single
            Get
                Return _WidthRatio
            End Get
        End Property

        Friend ReadOnly Property HeightRatio As Single
            Get
                Return _HeightRatio
            End Get
        End Property

        ''' <summary>
        ''' At least 320, and the height minimum at least 240. The planner raises the computed size
        ''' to this value before capping it by the usable area.
        ''' </summary>
        Friend ReadOnly Property MinimumWidth As Integer
            Get
                Return _MinimumWidth
            End Get
        End Property

        Friend ReadOnly Property MinimumHeight As Integer
            Get
                Return _MinimumHeight
            End Get
        End Property

        ''' <summary>
        ''' Maps a kind to its preset. Standard and any value outside the five listed cases,
        ''' including undefined numeric enum values, map to Standard.
        ''' </summary>
        Friend Shared Function FromKind(ByVal kind As DRAVOLIOWindowPresentationProfileKind) As DRAVOLIOWindowPresentationProfile
            Select Case kind
                Case DRAVOLIOWindowPresentationProfileKind.Utility
                    Return Utility
                Case DRAVOLIOWindowPresentationProfileKind.Compact
                    Return Compact
                Case DRAVOLIOWindowPresentationProfileKind.Spacious
                    Return Spacious
                Case DRAVOLIOWindowPresentationProfileKind.Productive
                    Return Productive
                Case DRAVOLIOWindowPresentationProfileKind.Immersive
                    Return Immersive
                Case Else
                    Return Standard
            End Select
        End Function

        ''' <summary>
        ''' Passes any non-null profile through unchanged; only Nothing is replaced, by Standard.
        ''' The planner calls this repeatedly, which costs nothing because it allocates nothing.
        ''' </summary>
        Friend Shared Function Normalize(ByVal profile As DRAVOLIOWindowPresentationProfile) As DRAVOLIOWindowPresentationProfile
            If profile Is Nothing Then
                Return Standard
            End If

            Return profile
        End Function

        ''' <summary>
        ''' Example: NaN, infinity, 0 or -1 give 0.7; 0.1 becomes 0.2; 1.5 becomes 0.98; 0.68 is
        ''' kept.
        ''' </summary>
        Private Shared Function SanitizeRatio(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 0.7F
            End If

            Return System.Math.Max(0.2F, System.Math.Min(0.98F, value))
        End Function

    End Class

End Namespace
