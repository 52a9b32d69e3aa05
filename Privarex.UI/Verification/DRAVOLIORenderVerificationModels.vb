' Defines read-only models for render verification. A scenario names one component, state and
' theme to render at a DPI scale and pixel size. A target groups scenarios under an id, and a
' finding carries a code, message and severity. Constructors normalize input so string properties
' are trimmed and never Nothing and collections hold no null or blank members. Validity and
' blocking are worked out on each read, not stored.
Imports System.Globalization

Namespace Verification

    Friend NotInheritable Class DRAVOLIORenderVerificationScenario
        Friend Sub New(id As String,
                       componentKey As String,
                       displayName As String,
                       stateKey As String,
                       themeKey As String,
                       dpiScale As Single,
                       widthPx As Integer,
                       heightPx As Integer,
                       Optional tags As IEnumerable(Of String) = Nothing)
            Me.Id = (If(id, String.Empty)).Trim()
            Me.ComponentKey = (If(componentKey, String.Empty)).Trim()
            Me.DisplayName = (If(displayName, String.Empty)).Trim()
            Me.StateKey = (If(stateKey, String.Empty)).Trim()
            Me.ThemeKey = (If(themeKey, String.Empty)).Trim()
            Me.DpiScale = dpiScale
            Me.WidthPx = widthPx
            Me.HeightPx = heightPx
            ' Null and blank tags are dropped before trimming. Duplicates are then removed
            ' ignoring case, keeping the first spelling, so {" Dark ", "dark", ""} becomes
            ' {"Dark"}.
            Me.Tags = If(tags, Array.Empty(Of String)()).
                Where(Function(tag) Not String.IsNullOrWhiteSpace(tag)).
                Select(Function(tag) tag.Trim()).
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToArray()
        End Sub

        Friend ReadOnly Property Id As String
        Friend ReadOnly Property ComponentKey As String
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property StateKey As String
        Friend ReadOnly Property ThemeKey As String
        Friend ReadOnly Property DpiScale As Single
        Friend ReadOnly Property WidthPx As Integer
        Friend ReadOnly Property HeightPx As Integer
        Friend ReadOnly Property Tags As IReadOnlyList(Of String)

        ''' <summary>
        ''' DisplayName and Tags are not required. A NaN DpiScale fails the greater-than comparison,
        ''' so it makes the scenario invalid, as does a zero width or height.
        ''' </summary>
        Friend ReadOnly Property IsValid As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Id) AndAlso
                       Not String.IsNullOrWhiteSpace(ComponentKey) AndAlso
                       Not String.IsNullOrWhiteSpace(StateKey) AndAlso
                       Not String.IsNullOrWhiteSpace(ThemeKey) AndAlso
                       DpiScale > 0F AndAlso
                       WidthPx > 0 AndAlso
                       HeightPx > 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Invariant culture keeps the decimal point the same in every locale, for example
            ' "save [Button, Hover, Dark, dpi=1.25]".
            Return Id & " [" & ComponentKey & ", " & StateKey & ", " & ThemeKey & ", dpi=" & DpiScale.ToString(CultureInfo.InvariantCulture) & "]"
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIORenderVerificationTarget
        Private ReadOnly _scenarios As List(Of DRAVOLIORenderVerificationScenario)

        Friend Sub New(id As String,
                       displayName As String,
                       scenarios As IEnumerable(Of DRAVOLIORenderVerificationScenario))
            Me.Id = (If(id, String.Empty)).Trim()
            Me.DisplayName = (If(displayName, String.Empty)).Trim()
            ' Null scenarios are dropped while copying, so ScenarioCount counts only real entries.
            ' Invalid scenarios are still kept.
            _scenarios = New List(Of DRAVOLIORenderVerificationScenario)()
            If scenarios IsNot Nothing Then
                _scenarios.AddRange(scenarios.Where(Function(scenario) scenario IsNot Nothing))
            End If
        End Sub

        Friend ReadOnly Property Id As String
        Friend ReadOnly Property DisplayName As String

        ''' <summary>
        ''' Returns the internal list typed as read-only, so Scenarios and ScenarioCount always
        ''' agree.
        ''' </summary>
        Friend ReadOnly Property Scenarios As IReadOnlyList(Of DRAVOLIORenderVerificationScenario)
            Get
                Return _scenarios
            End Get
        End Property

        Friend ReadOnly Property ScenarioCount As Integer
            Get
                Return _scenarios.Count
            End Get
        End Property
    End Class

    Friend NotInheritable Class DRAVOLIORenderVerificationFinding
        Friend Sub New(code As String,
                       message As String,
                       severity As DRAVOLIORenderVerificationFindingSeverity)
            Me.Code = (If(code, String.Empty)).Trim()
            Me.Message = (If(message, String.Empty)).Trim()
            Me.Severity = severity
        End Sub

        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String
        Friend ReadOnly Property Severity As DRAVOLIORenderVerificationFindingSeverity

        ''' <summary>
        ''' Only Error severity blocks; any other severity does not.
        ''' </summary>
        Friend ReadOnly Property IsBlocking As Boolean
            Get
                Return Severity = DRAVOLIORenderVerificationFindingSeverity.Error
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Severity prints as its enum member name, giving text like "Error: code - message".
            Return Severity.ToString() & ": " & Code & " - " & Message
        End Function
    End Class

End Namespace
