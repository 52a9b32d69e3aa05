Option Strict On
Option Explicit On

Imports System.Globalization

Namespace DiagnosticsDashboard

    ''' <summary>
    ''' One read-only dashboard row: a measured value with its unit, the owner it came from, and
    ''' whether it is available and warning. Text is never Nothing; a non-finite value reads 0.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODiagnosticsDashboardMetric

        Friend Sub New(kind As DRAVOLIODiagnosticsDashboardMetricKind,
                       title As String,
                       value As Double,
                       unit As String,
                       sourceName As String,
                       isAvailable As Boolean,
                       isWarning As Boolean,
                       description As String)
            Me.Kind = kind
            Me.Title = If(title, String.Empty).Trim()
            Me.Value = If(Double.IsNaN(value) OrElse Double.IsInfinity(value), 0.0R, value)
            Me.Unit = If(unit, String.Empty).Trim()
            Me.SourceName = If(sourceName, String.Empty).Trim()
            Me.IsAvailable = isAvailable
            Me.IsWarning = isWarning
            Me.Description = If(description, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIODiagnosticsDashboardMetricKind
        Friend ReadOnly Property Title As String
        Friend ReadOnly Property Value As Double
        Friend ReadOnly Property Unit As String
        Friend ReadOnly Property SourceName As String
        Friend ReadOnly Property IsAvailable As Boolean
        Friend ReadOnly Property IsWarning As Boolean
        Friend ReadOnly Property Description As String

        ''' <summary>
        ''' The value with its unit, for example "12.5 ms" or "3 frames"; an unavailable row reads
        ''' "n/a". Whole numbers show no decimals, others two.
        ''' </summary>
        Friend ReadOnly Property DisplayValue As String
            Get
                If Not IsAvailable Then
                    Return "n/a"
                End If
                Dim format As String = If(Value = Math.Floor(Value), "0", "0.00")
                Dim text As String = Value.ToString(format, CultureInfo.InvariantCulture)
                Return If(Unit.Length = 0, text, text & " " & Unit)
            End Get
        End Property

    End Class

End Namespace
