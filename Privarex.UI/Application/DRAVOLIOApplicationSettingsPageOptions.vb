' Holds the texts, switches, close callback and top inset that shape the settings page. The
' constructor fills every text and switch with a default. Normalize hands consumers either those
' defaults for a null input or a Clone, so the page and the layout policy each work on their own
' copy. Clone copies every property by hand. Strings are immutable, and the CloseRequested
' delegate ends up as the same instance in both objects. A new property has to be added to Clone
' as well, or copies made by Normalize will silently lose its value.
Namespace Application

    ''' <summary>
    ''' Configures the official Application settings page produced by Privarex.UI.
    ''' The options object describes page content only.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationSettingsPageOptions

        Private _Title As String
        ''' <summary>
        ''' The page trims this text. Null, empty or whitespace-only text means no title label is
        ''' created.
        ''' </summary>
        Friend Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal value As String)
                _Title = value
            End Set
        End Property

        Private _Subtitle As String
        ''' <summary>
        ''' Trimmed like Title. Blank text means no subtitle; otherwise it is shown as secondary
        ''' text of up to three lines.
        ''' </summary>
        Friend Property Subtitle() As String
            Get
                Return _Subtitle
            End Get
            Set(ByVal value As String)
                _Subtitle = value
            End Set
        End Property

        Private _SizingSectionTitle As String
        ''' <summary>
        ''' This and the next few texts are not read by the page itself. They travel in the options
        ''' copy that the page passes to the sizing section's CreateInstance.
        ''' </summary>
        Friend Property SizingSectionTitle() As String
            Get
                Return _SizingSectionTitle
            End Get
            Set(ByVal value As String)
                _SizingSectionTitle = value
            End Set
        End Property

        Private _SizingSectionSubtitle As String
        Friend Property SizingSectionSubtitle() As String
            Get
                Return _SizingSectionSubtitle
            End Get
            Set(ByVal value As String)
                _SizingSectionSubtitle = value
            End Set
        End Property

        Private _PreviewTitle As String
        Friend Property PreviewTitle() As String
            Get
                Return _PreviewTitle
            End Get
            Set(ByVal value As String)
                _PreviewTitle = value
            End Set
        End Property

        Private _PreviewText As String
        Friend Property PreviewText() As String
            Get
                Return _PreviewText
            End Get
            Set(ByVal value As String)
                _PreviewText = value
            End Set
        End Property

        Private _ApplyButtonText As String
        Friend Property ApplyButtonText() As String
            Get
                Return _ApplyButtonText
            End Get
            Set(ByVal value As String)
                _ApplyButtonText = value
            End Set
        End Property

        Private _CancelButtonText As String
        Friend Property CancelButtonText() As String
            Get
                Return _CancelButtonText
            End Get
            Set(ByVal value As String)
                _CancelButtonText = value
            End Set
        End Property

        Private _ResetButtonText As String
        Friend Property ResetButtonText() As String
            Get
                Return _ResetButtonText
            End Get
            Set(ByVal value As String)
                _ResetButtonText = value
            End Set
        End Property

        Private _ClearExistingControls As Boolean
        ''' <summary>
        ''' When True, which is the default, Show empties the window's whole control collection
        ''' before adding settings content.
        ''' </summary>
        Friend Property ClearExistingControls() As Boolean
            Get
                Return _ClearExistingControls
            End Get
            Set(ByVal value As Boolean)
                _ClearExistingControls = value
            End Set
        End Property

        Private _IncludeSizingSection As Boolean
        Friend Property IncludeSizingSection() As Boolean
            Get
                Return _IncludeSizingSection
            End Get
            Set(ByVal value As Boolean)
                _IncludeSizingSection = value
            End Set
        End Property

        Private _IncludePreviewControls As Boolean
        ''' <summary>
        ''' Like the other switches below it, this is not read by the page code. It reaches the
        ''' sizing section only through the options copy.
        ''' </summary>
        Friend Property IncludePreviewControls() As Boolean
            Get
                Return _IncludePreviewControls
            End Get
            Set(ByVal value As Boolean)
                _IncludePreviewControls = value
            End Set
        End Property

        Private _IncludeActionButtons As Boolean
        Friend Property IncludeActionButtons() As Boolean
            Get
                Return _IncludeActionButtons
            End Get
            Set(ByVal value As Boolean)
                _IncludeActionButtons = value
            End Set
        End Property

        Private _CloseAfterApply As Boolean
        ''' <summary>
        ''' Defaults to False in the constructor and is carried unchanged through Clone and
        ''' Normalize.
        ''' </summary>
        Friend Property CloseAfterApply() As Boolean
            Get
                Return _CloseAfterApply
            End Get
            Set(ByVal value As Boolean)
                _CloseAfterApply = value
            End Set
        End Property

        Private _CloseAfterCancel As Boolean
        Friend Property CloseAfterCancel() As Boolean
            Get
                Return _CloseAfterCancel
            End Get
            Set(ByVal value As Boolean)
                _CloseAfterCancel = value
            End Set
        End Property

        Private _CloseRequested As Action(Of DRAVOLIOApplicationSettingsCloseReason)
        ''' <summary>
        ''' The constructor does not set this, so it starts as Nothing. Clone copies the delegate
        ''' reference, not the handlers.
        ''' </summary>
        Friend Property CloseRequested() As Action(Of DRAVOLIOApplicationSettingsCloseReason)
            Get
                Return _CloseRequested
            End Get
            Set(ByVal value As Action(Of DRAVOLIOApplicationSettingsCloseReason))
                _CloseRequested = value
            End Set
        End Property

        Private _ChromeTopInsetLogical As Single
        ''' <summary>
        ''' Starts at 0. The layout policy adds it to the top page padding after clamping NaN,
        ''' infinity and negative values to 0.
        ''' </summary>
        Friend Property ChromeTopInsetLogical() As Single
            Get
                Return _ChromeTopInsetLogical
            End Get
            Set(ByVal value As Single)
                _ChromeTopInsetLogical = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the same state as the constructor: default texts and switches, a Nothing
        ''' callback and a zero inset.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOApplicationSettingsPageOptions
            Return New DRAVOLIOApplicationSettingsPageOptions()
        End Function

        ''' <summary>
        ''' A shallow member-by-member copy; both objects then share the same delegate.
        ''' </summary>
        Friend Function Clone() As DRAVOLIOApplicationSettingsPageOptions
            Return New DRAVOLIOApplicationSettingsPageOptions() With {
                .Title = Title,
                .Subtitle = Subtitle,
                .SizingSectionTitle = SizingSectionTitle,
                .SizingSectionSubtitle = SizingSectionSubtitle,
                .PreviewTitle = PreviewTitle,
                .PreviewText = PreviewText,
                .ApplyButtonText = ApplyButtonText,
                .CancelButtonText = CancelButtonText,
                .ResetButtonText = ResetButtonText,
                .ClearExistingControls = ClearExistingControls,
                .IncludeSizingSection = IncludeSizingSection,
                .IncludePreviewControls = IncludePreviewControls,
                .IncludeActionButtons = IncludeActionButtons,
                .CloseAfterApply = CloseAfterApply,
                .CloseAfterCancel = CloseAfterCancel,
                .CloseRequested = CloseRequested,
                .ChromeTopInsetLogical = ChromeTopInsetLogical
            }
        End Function

        ''' <summary>
        ''' Sets every text and switch. CloseRequested and ChromeTopInsetLogical keep their type
        ''' defaults, Nothing and 0.
        ''' </summary>
        Friend Sub New()
            Title = "Application settings"
            Subtitle = "Adjust Privarex UI runtime behavior from one official Application surface."
            SizingSectionTitle = "Size profile"
            SizingSectionSubtitle = "Change Compact, Default, Comfortable, Large, or Touch Friendly without manual bounds."
            PreviewTitle = "Preview"
            PreviewText = "This preview is measured by DRAVOLIOSize and arranged by DRAVOLIOLayout."
            ApplyButtonText = "Apply"
            CancelButtonText = "Cancel"
            ResetButtonText = "Reset to Default"
            ClearExistingControls = True
            IncludeSizingSection = True
            IncludePreviewControls = True
            IncludeActionButtons = True
            CloseAfterApply = False
            CloseAfterCancel = False
        End Sub

        ''' <summary>
        ''' Always returns a new object, even for a non-null input, so the caller's instance is
        ''' never shared with the page.
        ''' </summary>
        Friend Shared Function Normalize(ByVal options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOApplicationSettingsPageOptions
            If options Is Nothing Then
                Return New DRAVOLIOApplicationSettingsPageOptions()
            End If

            Return options.Clone()
        End Function

    End Class

End Namespace
