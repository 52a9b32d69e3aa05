Option Strict On
Option Explicit On

Namespace Output

    ''' <summary>
    ''' Options for an Output export. Text values are trimmed and never Nothing; an empty scenario
    ''' or theme id means the default.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOutputOptions

        Private ReadOnly _visualScenarioId As String
        Private ReadOnly _themeId As String
        Private ReadOnly _imageQuality As Integer
        Private ReadOnly _overwriteExisting As Boolean
        Private ReadOnly _includeDiagnosticDetails As Boolean

        Public Sub New(visualScenarioId As String, themeId As String, imageQuality As Integer, overwriteExisting As Boolean, includeDiagnosticDetails As Boolean)
            _visualScenarioId = If(visualScenarioId, String.Empty).Trim()
            _themeId = If(themeId, String.Empty).Trim()
            _imageQuality = imageQuality
            _overwriteExisting = overwriteExisting
            _includeDiagnosticDetails = includeDiagnosticDetails
        End Sub

        Public ReadOnly Property VisualScenarioId As String
            Get
                Return _visualScenarioId
            End Get
        End Property

        Public ReadOnly Property ThemeId As String
            Get
                Return _themeId
            End Get
        End Property

        ''' <summary>PNG encoder quality; the runtime clamps it to 0–100.</summary>
        Public ReadOnly Property ImageQuality As Integer
            Get
                Return _imageQuality
            End Get
        End Property

        Public ReadOnly Property OverwriteExisting As Boolean
            Get
                Return _overwriteExisting
            End Get
        End Property

        Public ReadOnly Property IncludeDiagnosticDetails As Boolean
            Get
                Return _includeDiagnosticDetails
            End Get
        End Property

        ''' <summary>
        ''' Default scenario and theme, quality 100, overwriting allowed, no diagnostic details, so
        ''' a request without options behaves like one with these.
        ''' </summary>
        Public Shared Function DefaultOptions() As DRAVOLIOOutputOptions
            Return New DRAVOLIOOutputOptions(String.Empty, String.Empty, 100, True, False)
        End Function

        Public Shared Function ForVisualCapture(visualScenarioId As String, themeId As String, imageQuality As Integer, overwriteExisting As Boolean, includeDiagnosticDetails As Boolean) As DRAVOLIOOutputOptions
            Return New DRAVOLIOOutputOptions(visualScenarioId, themeId, imageQuality, overwriteExisting, includeDiagnosticDetails)
        End Function

    End Class

End Namespace
