Option Strict On
Option Explicit On

Imports System.Globalization

Namespace Output

    ''' <summary>
    ''' Output readiness at one moment: whether the facade and the chart and report foundations are
    ''' available, and how many capabilities stand in each status.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOutputReadinessSnapshot

        Private ReadOnly _routeName As String
        ''' <summary>
        ''' Stored and exposed as a property, but not included in Summary.
        ''' </summary>
        Private ReadOnly _publicFacadeAvailable As Boolean
        Private ReadOnly _chartFoundationAvailable As Boolean
        Private ReadOnly _reportFoundationAvailable As Boolean
        ''' <summary>
        ''' The three counts are computed once in the constructor and kept. The snapshot holds no
        ''' list, so later changes to the source sequence do not alter it.
        ''' </summary>
        Private ReadOnly _supportedCapabilityCount As Integer
        Private ReadOnly _declaredCapabilityCount As Integer
        Private ReadOnly _notAvailableCapabilityCount As Integer

        ''' <summary>
        ''' Nothing for capabilities leaves all three counts at 0. The route name is treated like
        ''' the catalog's: Nothing becomes an empty string and the value is trimmed.
        ''' </summary>
        Friend Sub New(routeName As String, publicFacadeAvailable As Boolean, chartFoundationAvailable As Boolean, reportFoundationAvailable As Boolean, capabilities As IEnumerable(Of DRAVOLIOOutputCapability))
            _routeName = If(routeName, String.Empty).Trim()
            _publicFacadeAvailable = publicFacadeAvailable
            _chartFoundationAvailable = chartFoundationAvailable
            _reportFoundationAvailable = reportFoundationAvailable
            If capabilities IsNot Nothing Then
                For Each capability As DRAVOLIOOutputCapability In capabilities
                    ' Null entries are skipped, matching the catalog constructor, so both report
                    ' the same counts for the same input.
                    If capability Is Nothing Then Continue For
                    ' A status outside these three cases falls through without being counted. The
                    ' three totals can then add up to less than the number of non-null entries.
                    Select Case capability.Status
                        Case DRAVOLIOOutputCapabilityStatus.Supported
                            _supportedCapabilityCount += 1
                        Case DRAVOLIOOutputCapabilityStatus.Declared
                            _declaredCapabilityCount += 1
                        Case DRAVOLIOOutputCapabilityStatus.NotAvailable
                            _notAvailableCapabilityCount += 1
                    End Select
                Next
            End If
        End Sub

        Public ReadOnly Property RouteName As String
            Get
                Return _routeName
            End Get
        End Property

        Public ReadOnly Property PublicFacadeAvailable As Boolean
            Get
                Return _publicFacadeAvailable
            End Get
        End Property

        Public ReadOnly Property ChartFoundationAvailable As Boolean
            Get
                Return _chartFoundationAvailable
            End Get
        End Property

        Public ReadOnly Property ReportFoundationAvailable As Boolean
            Get
                Return _reportFoundationAvailable
            End Get
        End Property

        Public ReadOnly Property SupportedCapabilityCount As Integer
            Get
                Return _supportedCapabilityCount
            End Get
        End Property

        Public ReadOnly Property DeclaredCapabilityCount As Integer
            Get
                Return _declaredCapabilityCount
            End Get
        End Property

        Public ReadOnly Property NotAvailableCapabilityCount As Integer
            Get
                Return _notAvailableCapabilityCount
            End Get
        End Property

        ''' <summary>
        ''' For example "Output readiness: 9 supported, 0 declared, 2 not available capability(ies); chart foundation ready, report foundation ready."
        ''' </summary>
        Public ReadOnly Property Summary As String
            Get
                ' Uses invariant-culture numbers. Each foundation flag becomes "ready" or "not
                ' ready"; for example, chart False and report True give "chart foundation not
                ' ready, report foundation ready.".
                Return "Output readiness: " & _supportedCapabilityCount.ToString(CultureInfo.InvariantCulture) &
                    " supported, " & _declaredCapabilityCount.ToString(CultureInfo.InvariantCulture) &
                    " declared, " & _notAvailableCapabilityCount.ToString(CultureInfo.InvariantCulture) &
                    " not available capability(ies); chart foundation " & If(_chartFoundationAvailable, "ready", "not ready") &
                    ", report foundation " & If(_reportFoundationAvailable, "ready", "not ready") & "."
            End Get
        End Property

    End Class

End Namespace
