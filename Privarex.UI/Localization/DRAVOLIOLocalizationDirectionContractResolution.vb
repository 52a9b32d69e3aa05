Namespace Localization
    ''' <summary>
    ''' Immutable description of how UI chrome and content text are directed, and whether arrow-key
    ''' navigation and tab order are mirrored. Only the culture name is normalized. The enums and
    ''' flags are stored as passed, with no check that they agree with each other.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationDirectionContractResolution

        ''' <summary>
        ''' These fields are assigned only in the constructor, so the values cannot change after
        ''' construction.
        ''' </summary>
        Private ReadOnly _UiCultureName As String
        Private ReadOnly _UiTextDirection As DRAVOLIOLocalizationTextDirection
        Private ReadOnly _UiLayoutFlow As DRAVOLIOLocalizationLayoutFlow
        Private ReadOnly _ContentTextDirection As DRAVOLIOLocalizationTextDirection
        Private ReadOnly _MirrorsHorizontalKeyboardNavigation As Boolean
        Private ReadOnly _MirrorsTabOrder As Boolean

        Friend Sub New(ByVal uiCultureName As String,
                       ByVal uiTextDirection As DRAVOLIOLocalizationTextDirection,
                       ByVal uiLayoutFlow As DRAVOLIOLocalizationLayoutFlow,
                       ByVal contentTextDirection As DRAVOLIOLocalizationTextDirection,
                       ByVal mirrorsHorizontalKeyboardNavigation As Boolean,
                       ByVal mirrorsTabOrder As Boolean)
            ' Nothing becomes an empty string and surrounding whitespace is removed, so " ar-SA "
            ' is stored as "ar-SA". Casing is left as given.
            _UiCultureName = Normalize(uiCultureName)
            _UiTextDirection = uiTextDirection
            _UiLayoutFlow = uiLayoutFlow
            _ContentTextDirection = contentTextDirection
            ' Both mirroring flags are kept apart from UiLayoutFlow. A mirrored layout with an
            ' unmirrored tab order can therefore be stored, and callers read each flag on its own.
            _MirrorsHorizontalKeyboardNavigation = mirrorsHorizontalKeyboardNavigation
            _MirrorsTabOrder = mirrorsTabOrder
        End Sub

        Friend ReadOnly Property UiCultureName As String
            Get
                Return _UiCultureName
            End Get
        End Property

        Friend ReadOnly Property UiTextDirection As DRAVOLIOLocalizationTextDirection
            Get
                Return _UiTextDirection
            End Get
        End Property

        Friend ReadOnly Property UiLayoutFlow As DRAVOLIOLocalizationLayoutFlow
            Get
                Return _UiLayoutFlow
            End Get
        End Property

        Friend ReadOnly Property ContentTextDirection As DRAVOLIOLocalizationTextDirection
            Get
                Return _ContentTextDirection
            End Get
        End Property

        Friend ReadOnly Property MirrorsHorizontalKeyboardNavigation As Boolean
            Get
                Return _MirrorsHorizontalKeyboardNavigation
            End Get
        End Property

        Friend ReadOnly Property MirrorsTabOrder As Boolean
            Get
                Return _MirrorsTabOrder
            End Get
        End Property

        ''' <summary>
        ''' Mirrored layout with left-to-right content yields True, and so does standard layout with
        ''' right-to-left content.
        ''' </summary>
        Friend ReadOnly Property SeparatesUiLayoutFromContentTextDirection As Boolean
            Get
                ' A third clause also yields True whenever UI text and content text run in
                ' different directions, whatever the flow. Standard flow, right-to-left UI text
                ' and left-to-right content is True only through that clause. Standard flow with
                ' left-to-right text in both gives False, and so does Mirrored flow with
                ' right-to-left text in both.
                Return (UiLayoutFlow = DRAVOLIOLocalizationLayoutFlow.Mirrored AndAlso
                        ContentTextDirection = DRAVOLIOLocalizationTextDirection.LeftToRight) OrElse
                       (UiLayoutFlow = DRAVOLIOLocalizationLayoutFlow.Standard AndAlso
                        ContentTextDirection = DRAVOLIOLocalizationTextDirection.RightToLeft) OrElse
                       (UiTextDirection <> ContentTextDirection)
            End Get
        End Property

        ''' <summary>
        ''' The constructor uses this to store the culture name.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
