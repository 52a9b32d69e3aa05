' Decides from a culture's short time pattern whether the picker uses a 12-hour or a 24-hour
' clock, then formats, checks and parses four-digit manual time entry against that choice. It also
' records a fixed readiness manifest and turns a responsive layout profile into DPI-scaled pixel
' sizes for the clock popup. Resolve builds a DRAVOLIOTimePickerClockFormat, and each policy
' method takes that object, treating Nothing as a 24-hour clock with no meridiem. Typed input is
' gated one keystroke at a time by IsManualEditDigitsCandidateAllowed. Only a full four-digit
' string becomes a TimeSpan in TryBuildManualEditTime, which takes AM/PM from a reference time
' because the digits carry none.
Imports System.Globalization
Imports SkiaSharp
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Components

    ''' <summary>
    ''' Immutable snapshot of a clock kind, a culture and the two meridiem designators, built once
    ''' by the policy and passed to each of its formatting and parsing methods.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTimePickerClockFormat

        ''' <summary>
        ''' The constructor substitutes CultureInfo.CurrentCulture for Nothing and "AM"/"PM" for
        ''' blank designators, so both designators are never empty afterwards.
        ''' </summary>
        Friend Sub New(kind As DRAVOLIOTimePickerClockFormatKind,
                       culture As CultureInfo,
                       amDesignator As String,
                       pmDesignator As String)
            MyBase.New()
            _Kind = kind
            _Culture = If(culture, CultureInfo.CurrentCulture)
            _AMDesignator = NormalizeDesignator(amDesignator, "AM")
            _PMDesignator = NormalizeDesignator(pmDesignator, "PM")
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOTimePickerClockFormatKind
            Get
                Return _Kind
            End Get
        End Property
        Private _Kind As DRAVOLIOTimePickerClockFormatKind

        Friend ReadOnly Property Culture As CultureInfo
            Get
                Return _Culture
            End Get
        End Property
        Private _Culture As CultureInfo

        Friend ReadOnly Property AMDesignator As String
            Get
                Return _AMDesignator
            End Get
        End Property
        Private _AMDesignator As String

        Friend ReadOnly Property PMDesignator As String
            Get
                Return _PMDesignator
            End Get
        End Property
        Private _PMDesignator As String

        ''' <summary>
        ''' Only the TwelveHour kind counts here, so any other kind value makes every policy method
        ''' behave as a 24-hour clock.
        ''' </summary>
        Friend ReadOnly Property UsesTwelveHourClock As Boolean
            Get
                Return Kind = DRAVOLIOTimePickerClockFormatKind.TwelveHour
            End Get
        End Property

        ''' <summary>
        ''' Trims before the emptiness check, so " pm " becomes "pm" while Nothing, "" and
        ''' whitespace-only input such as "  " all take the fallback.
        ''' </summary>
        Private Shared Function NormalizeDesignator(value As String, fallback As String) As String
            Dim resolved = If(value, String.Empty).Trim()
            If resolved.Length = 0 Then
                resolved = fallback
            End If
            Return resolved
        End Function

    End Class


    ''' <summary>
    ''' Holds only shared methods, and the private constructor blocks instances. A Nothing
    ''' clockFormat is accepted throughout and handled like a 24-hour format.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTimePickerClockFormatPolicy

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The designators are passed as the culture supplies them, and the
        ''' DRAVOLIOTimePickerClockFormat constructor cleans them up, so a culture with blank
        ''' designators still shows "AM"/"PM".
        ''' </summary>
        Friend Shared Function Resolve(culture As CultureInfo) As DRAVOLIOTimePickerClockFormat
            Dim resolvedCulture = If(culture, CultureInfo.CurrentCulture)
            Dim format = resolvedCulture.DateTimeFormat
            Dim kind = ResolveKind(format)
            Return New DRAVOLIOTimePickerClockFormat(kind,
                                                resolvedCulture,
                                                format.AMDesignator,
                                                format.PMDesignator)
        End Function

        ''' <summary>
        ''' Reads Hours from the time after DRAVOLIOTimePicker.NormalizeTime. In 12-hour mode 13:05
        ''' gives 13 Mod 12 = 1, shown as "01", and 00:30 gives 0, which is mapped to "12". In
        ''' 24-hour mode 00:30 gives "00".
        ''' </summary>
        Friend Shared Function FormatHourDigits(value As TimeSpan,
                                                clockFormat As DRAVOLIOTimePickerClockFormat) As String
            Dim normalized = DRAVOLIOTimePicker.NormalizeTime(value, 1)
            Dim hour = normalized.Hours

            If clockFormat IsNot Nothing AndAlso clockFormat.UsesTwelveHourClock Then
                hour = hour Mod 12
                If hour = 0 Then hour = 12
            End If

            Return hour.ToString("00", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Joins hour and minute digits with no separator, so 14:07 becomes "0207" in 12-hour mode
        ''' and "1407" in 24-hour mode. This is the four-digit form that TryBuildManualEditTime
        ''' parses back, and in 12-hour mode the AM/PM half is not in the digits.
        ''' </summary>
        Friend Shared Function FormatManualEditDigits(value As TimeSpan,
                                                      clockFormat As DRAVOLIOTimePickerClockFormat) As String
            Dim normalized = DRAVOLIOTimePicker.NormalizeTime(value, 1)
            Return FormatHourDigits(normalized, clockFormat) & normalized.Minutes.ToString("00", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Lowercase "hh" for 12-hour and uppercase "HH" for 24-hour, matching the hour range the
        ''' digit checks accept in each mode.
        ''' </summary>
        Friend Shared Function FormatManualEditPlaceholder(clockFormat As DRAVOLIOTimePickerClockFormat) As String
            If clockFormat IsNot Nothing AndAlso clockFormat.UsesTwelveHourClock Then
                Return "hh:mm"
            End If
            Return "HH:mm"
        End Function

        ''' <summary>
        ''' In 12-hour mode the label carries the period of the given time, so 15:00 yields "Hour "
        ''' followed by the PM designator. In 24-hour mode, or when clockFormat is Nothing, it is
        ''' the plain "Hour".
        ''' </summary>
        Friend Shared Function FormatHourLabel(value As TimeSpan,
                                               clockFormat As DRAVOLIOTimePickerClockFormat) As String
            If clockFormat Is Nothing OrElse Not clockFormat.UsesTwelveHourClock Then
                Return "Hour"
            End If

            Return "Hour " & ResolveMeridiemDesignator(value, clockFormat)
        End Function

        ''' <summary>
        ''' Checks a partial entry as it is typed, not a finished time. Nothing is rejected, and so
        ''' are more than four characters or any character outside ASCII '0'-'9'. That character
        ''' check is what makes the later DigitValue arithmetic valid.
        ''' </summary>
        Friend Shared Function IsManualEditDigitsCandidateAllowed(digits As String,
                                                                  clockFormat As DRAVOLIOTimePickerClockFormat) As Boolean
            If digits Is Nothing Then Return False
            ' An empty string passes so that a cleared field is still a legal state while editing.
            If digits.Length = 0 Then Return True
            If digits.Length > 4 Then Return False

            For Each ch In digits
                If ch < "0"c OrElse ch > "9"c Then Return False
            Next

            ' Each position is then checked for the mode: the hour once two digits exist and the
            ' minute tens once three exist. The fourth digit is accepted as any 0-9.
            If clockFormat IsNot Nothing AndAlso clockFormat.UsesTwelveHourClock Then
                Return IsTwelveHourCandidateAllowed(digits)
            End If

            Return IsTwentyFourHourCandidateAllowed(digits)
        End Function

        ''' <summary>
        ''' Builds a time only from a complete, valid four-digit string, and leaves value at
        ''' TimeSpan.Zero whenever it returns False. Because the candidate check caps the hour (23,
        ''' or 12 in 12-hour mode) and the minute tens at 5, the TimeSpan constructor always
        ''' receives an hour of at most 23 and a minute of at most 59.
        ''' </summary>
        Friend Shared Function TryBuildManualEditTime(digits As String,
                                                      clockFormat As DRAVOLIOTimePickerClockFormat,
                                                      periodReference As TimeSpan,
                                                      ByRef value As TimeSpan) As Boolean
            value = TimeSpan.Zero
            If String.IsNullOrEmpty(digits) OrElse digits.Length <> 4 Then
                Return False
            End If
            If Not IsManualEditDigitsCandidateAllowed(digits, clockFormat) Then
                Return False
            End If

            ' Integer.Parse cannot fail here because the digits were already confirmed to be four
            ' ASCII digits.
            Dim hour = Integer.Parse(digits.Substring(0, 2), CultureInfo.InvariantCulture)
            Dim minute = Integer.Parse(digits.Substring(2, 2), CultureInfo.InvariantCulture)

            If clockFormat IsNot Nothing AndAlso clockFormat.UsesTwelveHourClock Then
                ' In 12-hour mode the period comes from periodReference and not from the typed
                ' digits. With a PM reference, "0245" becomes 14:45 and "1230" stays 12:30. With
                ' an AM reference, "1230" becomes 00:30 and "0245" stays 02:45.
                Dim pm = DRAVOLIOTimePicker.NormalizeTime(periodReference, 1).Hours >= 12
                If hour = 12 Then
                    hour = If(pm, 12, 0)
                ElseIf pm Then
                    hour += 12
                End If
            End If

            value = New TimeSpan(hour, minute, 0)
            Return True
        End Function

        ''' <summary>
        ''' Returns a designator whenever clockFormat is not Nothing, even for a 24-hour format,
        ''' choosing PM when the hour is 12 or later. Callers that want none must check the mode
        ''' themselves, as FormatHourLabel does.
        ''' </summary>
        Friend Shared Function ResolveMeridiemDesignator(value As TimeSpan,
                                                         clockFormat As DRAVOLIOTimePickerClockFormat) As String
            If clockFormat Is Nothing Then Return String.Empty
            Dim normalized = DRAVOLIOTimePicker.NormalizeTime(value, 1)
            Return If(normalized.Hours >= 12, clockFormat.PMDesignator, clockFormat.AMDesignator)
        End Function

        ''' <summary>
        ''' The first unescaped hour marker decides the kind, so "h:mm tt" is 12-hour and "HH:mm" is
        ''' 24-hour. When the pattern has no hour marker at all, a "tt" in any letter case selects
        ''' 12-hour. Otherwise the default is 24-hour.
        ''' </summary>
        Private Shared Function ResolveKind(format As DateTimeFormatInfo) As DRAVOLIOTimePickerClockFormatKind
            If format Is Nothing Then Return DRAVOLIOTimePickerClockFormatKind.TwentyFourHour

            Dim shortPattern = If(format.ShortTimePattern, String.Empty)
            Dim firstHourMarker = FirstUnescapedHourPatternMarker(shortPattern)
            If firstHourMarker = "h"c Then
                Return DRAVOLIOTimePickerClockFormatKind.TwelveHour
            ElseIf firstHourMarker = "H"c Then
                Return DRAVOLIOTimePickerClockFormatKind.TwentyFourHour
            End If

            If shortPattern.IndexOf("tt", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return DRAVOLIOTimePickerClockFormatKind.TwelveHour
            End If

            Return DRAVOLIOTimePickerClockFormatKind.TwentyFourHour
        End Function

        ''' <summary>
        ''' Scans the pattern and skips the character after a backslash and any text inside a
        ''' matching pair of single or double quotes. It returns NUL when no marker is found. For
        ''' example, "'h'H:mm" yields 'H' because the first h is quoted. An unclosed quote hides the
        ''' rest of the pattern, and the other quote kind inside a quote counts as literal text.
        ''' </summary>
        Private Shared Function FirstUnescapedHourPatternMarker(pattern As String) As Char
            If String.IsNullOrEmpty(pattern) Then Return ChrW(0)

            Dim inQuote = False
            Dim quoteChar = ChrW(0)
            Dim escaped = False

            For Each ch In pattern
                If escaped Then
                    escaped = False
                ElseIf ch = "\"c Then
                    escaped = True
                ElseIf ch = "'"c OrElse ch = """"c Then
                    If inQuote AndAlso quoteChar = ch Then
                        inQuote = False
                        quoteChar = ChrW(0)
                    ElseIf Not inQuote Then
                        inQuote = True
                        quoteChar = ch
                    End If
                ElseIf Not inQuote Then
                    If ch = "h"c OrElse ch = "H"c Then
                        Return ch
                    End If
                End If
            Next

            Return ChrW(0)
        End Function

        ''' <summary>
        ''' The hour is judged only once both digits exist, so "2" and "3" pass but "24" and "30"
        ''' fail. A third digit above 5 is rejected because it is the minute tens, so "126" fails.
        ''' </summary>
        Private Shared Function IsTwentyFourHourCandidateAllowed(digits As String) As Boolean
            If String.IsNullOrEmpty(digits) Then Return True
            If digits.Length >= 2 Then
                Dim hour = DigitValue(digits(0)) * 10 + DigitValue(digits(1))
                If hour > 23 Then Return False
            End If
            If digits.Length >= 3 AndAlso DigitValue(digits(2)) > 5 Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' A lone "0" passes because "01" through "09" can follow it, but "00" and "13" fail as
        ''' two-digit hours outside 1-12. The third-digit rule is the same as for the 24-hour check.
        ''' </summary>
        Private Shared Function IsTwelveHourCandidateAllowed(digits As String) As Boolean
            If String.IsNullOrEmpty(digits) Then Return True
            If digits.Length >= 2 Then
                Dim hour = DigitValue(digits(0)) * 10 + DigitValue(digits(1))
                If hour < 1 OrElse hour > 12 Then Return False
            End If
            If digits.Length >= 3 AndAlso DigitValue(digits(2)) > 5 Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns the character's offset from '0', which is the digit value only for ASCII digits.
        ''' The callers reach it only after IsManualEditDigitsCandidateAllowed has rejected
        ''' everything else.
        ''' </summary>
        Private Shared Function DigitValue(ch As Char) As Integer
            Return AscW(ch) - AscW("0"c)
        End Function

    End Class


    ''' <summary>
    ''' Fixed record of a status and thirteen capability flags. CreateCurrent is the only way to
    ''' build one, and IsReady reduces the record to a single answer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTimePickerReadinessManifest

        Friend Shared Function CreateCurrent() As DRAVOLIOTimePickerReadinessManifest
            ' The arguments are positional and follow the constructor's parameter order, so adding
            ' or reordering a flag needs both lists changed together.
            Return New DRAVOLIOTimePickerReadinessManifest(
                DRAVOLIOTimePickerReadinessStatus.Ready,
                "DRAVOLIOTimePicker",
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True)
        End Function

        Private Sub New(status As DRAVOLIOTimePickerReadinessStatus,
                        controlName As String,
                        hasOfficialFloatPopup As Boolean,
                        hasFriendClockContent As Boolean,
                        hasCultureDisplayAndParse As Boolean,
                        hasKeyboardTimeTraversal As Boolean,
                        hasStepAndRangeClampPolicy As Boolean,
                        hasInlineManualEditSurface As Boolean,
                        hasManualEditCommitValidation As Boolean,
                        hasPreciseNowAction As Boolean,
                        hasConstrainedDigitManualEdit As Boolean,
                        hasCultureClockFormatPolicy As Boolean,
                        hasCommitClosePolicy As Boolean,
                        hasCompletedDigitAutoCommitPolicy As Boolean,
                        hasNoParallelClockOrNativeWrapper As Boolean)
            MyBase.New()
            _Status = status
            ' A Nothing name is stored as an empty string, so ControlName never returns Nothing.
            _ControlName = If(controlName, String.Empty)
            _HasOfficialFloatPopup = hasOfficialFloatPopup
            _HasFriendClockContent = hasFriendClockContent
            _HasCultureDisplayAndParse = hasCultureDisplayAndParse
            _HasKeyboardTimeTraversal = hasKeyboardTimeTraversal
            _HasStepAndRangeClampPolicy = hasStepAndRangeClampPolicy
            _HasInlineManualEditSurface = hasInlineManualEditSurface
            _HasManualEditCommitValidation = hasManualEditCommitValidation
            _HasPreciseNowAction = hasPreciseNowAction
            _HasConstrainedDigitManualEdit = hasConstrainedDigitManualEdit
            _HasCultureClockFormatPolicy = hasCultureClockFormatPolicy
            _HasCommitClosePolicy = hasCommitClosePolicy
            _HasCompletedDigitAutoCommitPolicy = hasCompletedDigitAutoCommitPolicy
            _HasNoParallelClockOrNativeWrapper = hasNoParallelClockOrNativeWrapper
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOTimePickerReadinessStatus
            Get
                Return _Status
            End Get
        End Property
        Private _Status As DRAVOLIOTimePickerReadinessStatus

        Friend ReadOnly Property ControlName As String
            Get
                Return _ControlName
            End Get
        End Property
        Private _ControlName As String

        Friend ReadOnly Property HasOfficialFloatPopup As Boolean
            Get
                Return _HasOfficialFloatPopup
            End Get
        End Property
        Private _HasOfficialFloatPopup As Boolean

        Friend ReadOnly Property HasFriendClockContent As Boolean
            Get
                Return _HasFriendClockContent
            End Get
        End Property
        Private _HasFriendClockContent As Boolean

        Friend ReadOnly Property HasCultureDisplayAndParse As Boolean
            Get
                Return _HasCultureDisplayAndParse
            End Get
        End Property
        Private _HasCultureDisplayAndParse As Boolean

        Friend ReadOnly Property HasKeyboardTimeTraversal As Boolean
            Get
                Return _HasKeyboardTimeTraversal
            End Get
        End Property
        Private _HasKeyboardTimeTraversal As Boolean

        Friend ReadOnly Property HasStepAndRangeClampPolicy As Boolean
            Get
                Return _HasStepAndRangeClampPolicy
            End Get
        End Property
        Private _HasStepAndRangeClampPolicy As Boolean

        Friend ReadOnly Property HasInlineManualEditSurface As Boolean
            Get
                Return _HasInlineManualEditSurface
            End Get
        End Property
        Private _HasInlineManualEditSurface As Boolean

        Friend ReadOnly Property HasManualEditCommitValidation As Boolean
            Get
                Return _HasManualEditCommitValidation
            End Get
        End Property
        Private _HasManualEditCommitValidation As Boolean

        Friend ReadOnly Property HasPreciseNowAction As Boolean
            Get
                Return _HasPreciseNowAction
            End Get
        End Property
        Private _HasPreciseNowAction As Boolean

        Friend ReadOnly Property HasConstrainedDigitManualEdit As Boolean
            Get
                Return _HasConstrainedDigitManualEdit
            End Get
        End Property
        Private _HasConstrainedDigitManualEdit As Boolean

        Friend ReadOnly Property HasCultureClockFormatPolicy As Boolean
            Get
                Return _HasCultureClockFormatPolicy
            End Get
        End Property
        Private _HasCultureClockFormatPolicy As Boolean

        Friend ReadOnly Property HasCommitClosePolicy As Boolean
            Get
                Return _HasCommitClosePolicy
            End Get
        End Property
        Private _HasCommitClosePolicy As Boolean

        Friend ReadOnly Property HasCompletedDigitAutoCommitPolicy As Boolean
            Get
                Return _HasCompletedDigitAutoCommitPolicy
            End Get
        End Property
        Private _HasCompletedDigitAutoCommitPolicy As Boolean

        Friend ReadOnly Property HasNoParallelClockOrNativeWrapper As Boolean
            Get
                Return _HasNoParallelClockOrNativeWrapper
            End Get
        End Property
        Private _HasNoParallelClockOrNativeWrapper As Boolean

        ''' <summary>
        ''' True only when the status is Ready and every one of the thirteen flags is set, so a
        ''' single False flag makes it False. The manifest from CreateCurrent satisfies this.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOTimePickerReadinessStatus.Ready AndAlso
                       HasOfficialFloatPopup AndAlso
                       HasFriendClockContent AndAlso
                       HasCultureDisplayAndParse AndAlso
                       HasKeyboardTimeTraversal AndAlso
                       HasStepAndRangeClampPolicy AndAlso
                       HasInlineManualEditSurface AndAlso
                       HasManualEditCommitValidation AndAlso
                       HasPreciseNowAction AndAlso
                       HasConstrainedDigitManualEdit AndAlso
                       HasCultureClockFormatPolicy AndAlso
                       HasCommitClosePolicy AndAlso
                       HasCompletedDigitAutoCommitPolicy AndAlso
                       HasNoParallelClockOrNativeWrapper
            End Get
        End Property

    End Class


    ''' <summary>
    ''' Turns a responsive layout profile into the pixel metrics and visibility switches the clock
    ''' popup is laid out with, computed once in the constructor and read-only afterwards.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTimePickerClockLayoutPlan

        ''' <summary>
        ''' Positional values passed to DRAVOLIOResponsiveLayoutThresholds. This class does not interpret
        ''' them here.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            292.0F,
            254.0F,
            260.0F,
            220.0F,
            220.0F,
            184.0F,
            172.0F,
            126.0F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        ''' <summary>
        ''' Dpi is the profile's raw DpiScale, while MetricDpi is that scale multiplied by the
        ''' clamped content factor.
        ''' </summary>
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property MetricDpi As Single

        Friend ReadOnly Property OuterPadPx As Single
        Friend ReadOnly Property InnerGapPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property DisplayHeightPx As Single
        Friend ReadOnly Property StepperHeightPx As Single
        Friend ReadOnly Property ColumnGapPx As Single
        Friend ReadOnly Property StepperButtonHeightPx As Single
        Friend ReadOnly Property StepperLabelHeightPx As Single
        Friend ReadOnly Property StepperGapPx As Single
        Friend ReadOnly Property FooterGapPx As Single
        Friend ReadOnly Property FooterButtonHeightPx As Single

        Friend ReadOnly Property ShowHeaderMeta As Boolean
        Friend ReadOnly Property ShowFooterSecondary As Boolean
        Friend ReadOnly Property IsCollapsed As Boolean

        ''' <summary>
        ''' A Nothing profile is replaced by one that
        ''' DRAVOLIOResponsiveLayoutResolver.FromLogicalSize resolves from an empty context, an
        ''' empty size, DRAVOLIOSize.Default and the shared Thresholds. Every path therefore works
        ''' from a real profile.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            MyBase.New()

            Dim resolvedProfile = If(profile,
                                     DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                                         DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                         SKSize.Empty,
                                         DRAVOLIOSize.Default,
                                         Thresholds))

            ' Three independent factors are used: pad drives chrome-like heights, gap drives
            ' spacing, and metric drives content heights. Each is clamped into its own range, so a
            ' ChromeScale of 2.0 becomes 1.24 and 0.3 becomes 0.62.
            Dim pad = ClampScale(resolvedProfile.ChromeScale, 0.62F, 1.24F)
            Dim gap = ClampScale(resolvedProfile.GapScale, 0.54F, 1.18F)
            Dim metric = ClampScale(resolvedProfile.ContentScale, 0.62F, 1.22F)

            ' Collapsed mode caps the factors below their clamp maxima. A pad factor of 1.0
            ' therefore becomes 0.66, which shrinks every chrome height built from it.
            If resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                pad = Math.Min(pad, 0.66F)
                gap = Math.Min(gap, 0.56F)
                metric = Math.Min(metric, 0.72F)
            End If

            _ResponsiveProfile = resolvedProfile
            _Dpi = resolvedProfile.DpiScale
            _MetricDpi = resolvedProfile.DpiScale * metric

            ' Each size is its base length times DpiScale times a factor, bounded below. The 2, 1
            ' and 0 floors are absolute pixels, while the others scale with DPI. At DpiScale 1.5
            ' with a pad factor of 1.0, OuterPadPx is 18 and HeaderHeightPx is max(27, 48) = 48.
            ' When collapsed at DpiScale 1, HeaderHeightPx is max(18, 21.12) = 21.12.
            _OuterPadPx = Math.Max(2.0F, 12.0F * resolvedProfile.DpiScale * pad)
            _InnerGapPx = Math.Max(1.0F, 8.0F * resolvedProfile.DpiScale * gap)
            _HeaderHeightPx = Math.Max(18.0F * resolvedProfile.DpiScale,
                                       32.0F * resolvedProfile.DpiScale * pad)
            _DisplayHeightPx = Math.Max(28.0F * resolvedProfile.DpiScale,
                                        46.0F * resolvedProfile.DpiScale * metric)
            _StepperHeightPx = Math.Max(48.0F * resolvedProfile.DpiScale,
                                        86.0F * resolvedProfile.DpiScale * metric)
            _ColumnGapPx = Math.Max(2.0F * resolvedProfile.DpiScale,
                                    10.0F * resolvedProfile.DpiScale * gap)
            _StepperButtonHeightPx = Math.Max(18.0F * resolvedProfile.DpiScale,
                                              26.0F * resolvedProfile.DpiScale * pad)
            _StepperLabelHeightPx = Math.Max(10.0F * resolvedProfile.DpiScale,
                                             18.0F * resolvedProfile.DpiScale * metric)
            _StepperGapPx = Math.Max(0.0F,
                                     3.0F * resolvedProfile.DpiScale * gap)
            _FooterGapPx = Math.Max(1.0F,
                                    8.0F * resolvedProfile.DpiScale * gap)
            _FooterButtonHeightPx = Math.Max(20.0F * resolvedProfile.DpiScale,
                                             32.0F * resolvedProfile.DpiScale * pad)

            ' This relies on the numeric order of DRAVOLIOResponsiveLayoutMode. Reordering or
            ' renumbering its members changes which modes show the header meta.
            _ShowHeaderMeta = CInt(resolvedProfile.Mode) <= 2
            ' ShowFooterSecondary and IsCollapsed are exact opposites, since both test the
            ' Collapsed mode alone.
            _ShowFooterSecondary = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            _IsCollapsed = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
        End Sub

        ''' <summary>
        ''' Resolves the profile from the theme, the available bounds and the size intent, using the
        ''' same shared Thresholds as the fallback in the constructor.
        ''' </summary>
        Friend Shared Function Create(ctx As DRAVOLIOThemeContext,
                                      availableBoundsPx As SKRect,
                                      sizeIntent As DRAVOLIOSize) As DRAVOLIOTimePickerClockLayoutPlan
            Return New DRAVOLIOTimePickerClockLayoutPlan(
                DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
        End Function

        ''' <summary>
        ''' Passes the profile straight through, so Nothing here takes the constructor's
        ''' default-profile path.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOTimePickerClockLayoutPlan
            Return New DRAVOLIOTimePickerClockLayoutPlan(profile)
        End Function

        ''' <summary>
        ''' NaN, infinity, zero and negative values return the neutral 1.0 rather than the minimum.
        ''' For example, -1 gives 1.0 while 0.3 gives the lower bound, so a broken profile scale
        ''' falls back to unscaled sizes.
        ''' </summary>
        Private Shared Function ClampScale(value As Single,
                                           minimum As Single,
                                           maximum As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If
            Return Math.Min(maximum, Math.Max(minimum, value))
        End Function

    End Class

End Namespace
