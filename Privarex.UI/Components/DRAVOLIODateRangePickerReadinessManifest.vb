' Holds a fixed readiness record for a date range picker control: a status value, the control name
' and seven boolean capability flags, all set once by a private constructor. The shared
' CreateCurrent factory is the only way to build an instance. It supplies the Ready status, the
' control name and True for every flag. Callers read the values through read-only properties, and
' IsReady combines them into one verdict. No member changes state after construction.
Namespace Components

    Friend NotInheritable Class DRAVOLIODateRangePickerReadinessManifest
        Private _Status As DRAVOLIODateRangePickerReadinessStatus
        Private _ControlName As String
        Private _HasOfficialDatePickerEndpoints As Boolean
        Private _HasRangeNormalizationAndEndpointConstraints As Boolean
        Private _HasCultureRangeDisplay As Boolean
        Private _HasKeyboardRangePolicy As Boolean
        Private _HasClearResetGateway As Boolean
        Private _HasAccessibilityRangeText As Boolean
        Private _HasNoParallelCalendarOrNativeWrapper As Boolean

        ''' <summary>
        ''' Private, so instances come only from CreateCurrent; the flags are positional Booleans,
        ''' so swapping two arguments compiles silently but attaches values to the wrong properties.
        ''' </summary>
        Private Sub New(status As DRAVOLIODateRangePickerReadinessStatus, controlName As String, hasOfficialDatePickerEndpoints As Boolean, hasRangeNormalizationAndEndpointConstraints As Boolean, hasCultureRangeDisplay As Boolean, hasKeyboardRangePolicy As Boolean, hasClearResetGateway As Boolean, hasAccessibilityRangeText As Boolean, hasNoParallelCalendarOrNativeWrapper As Boolean)
            _Status = status
            ' A Nothing name is stored as an empty string, so ControlName never returns Nothing to
            ' callers.
            _ControlName = If(controlName, String.Empty)
            _HasOfficialDatePickerEndpoints = hasOfficialDatePickerEndpoints
            _HasRangeNormalizationAndEndpointConstraints = hasRangeNormalizationAndEndpointConstraints
            _HasCultureRangeDisplay = hasCultureRangeDisplay
            _HasKeyboardRangePolicy = hasKeyboardRangePolicy
            _HasClearResetGateway = hasClearResetGateway
            _HasAccessibilityRangeText = hasAccessibilityRangeText
            _HasNoParallelCalendarOrNativeWrapper = hasNoParallelCalendarOrNativeWrapper
        End Sub

        Friend ReadOnly Property Status As DRAVOLIODateRangePickerReadinessStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property ControlName As String
            Get
                Return _ControlName
            End Get
        End Property

        Friend ReadOnly Property HasOfficialDatePickerEndpoints As Boolean
            Get
                Return _HasOfficialDatePickerEndpoints
            End Get
        End Property

        Friend ReadOnly Property HasRangeNormalizationAndEndpointConstraints As Boolean
            Get
                Return _HasRangeNormalizationAndEndpointConstraints
            End Get
        End Property

        Friend ReadOnly Property HasCultureRangeDisplay As Boolean
            Get
                Return _HasCultureRangeDisplay
            End Get
        End Property

        Friend ReadOnly Property HasKeyboardRangePolicy As Boolean
            Get
                Return _HasKeyboardRangePolicy
            End Get
        End Property

        Friend ReadOnly Property HasClearResetGateway As Boolean
            Get
                Return _HasClearResetGateway
            End Get
        End Property

        Friend ReadOnly Property HasAccessibilityRangeText As Boolean
            Get
                Return _HasAccessibilityRangeText
            End Get
        End Property

        Friend ReadOnly Property HasNoParallelCalendarOrNativeWrapper As Boolean
            Get
                Return _HasNoParallelCalendarOrNativeWrapper
            End Get
        End Property

        ''' <summary>
        ''' AndAlso short-circuits left to right, so evaluation stops at the first failing check.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Ready only when the status is Ready and all seven flags are True; for example, a
                ' manifest with Ready status but HasKeyboardRangePolicy False yields False, and so
                ' does any status other than Ready even with every flag True.
                Return Status = DRAVOLIODateRangePickerReadinessStatus.Ready AndAlso
                       HasOfficialDatePickerEndpoints AndAlso
                       HasRangeNormalizationAndEndpointConstraints AndAlso
                       HasCultureRangeDisplay AndAlso
                       HasKeyboardRangePolicy AndAlso
                       HasClearResetGateway AndAlso
                       HasAccessibilityRangeText AndAlso
                       HasNoParallelCalendarOrNativeWrapper
            End Get
        End Property

        ''' <summary>
        ''' Returns a new instance on each call rather than a shared one.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIODateRangePickerReadinessManifest
            ' Arguments follow the constructor order: status, name, then the seven flags from
            ' HasOfficialDatePickerEndpoints through HasNoParallelCalendarOrNativeWrapper, all
            ' True here, so IsReady evaluates to True.
            Return New DRAVOLIODateRangePickerReadinessManifest(DRAVOLIODateRangePickerReadinessStatus.Ready, "DRAVOLIODateRangePicker", True, True, True, True, True, True, True)
        End Function
    End Class

End Namespace
