' Proves that motion frame clocks keep their consumers apart under load and that the process-wide
' consumer count follows each clock's lifetime. Passes runs two pressure rounds, at 1000 and 10000
' consumers, and then the aggregate probe, stopping at the first failure. Each pressure round
' registers the same number of consumers on two clocks, advances only the first clock, and checks
' that the second clock sees no ticks. The reduced-motion mode is process-wide state, so Passes
' forces full motion for the run and restores the caller's mode afterwards.
Imports System.Globalization

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Motion

Namespace Quality
''' <summary>
''' Commercial-readiness pressure proof for the host-scoped
''' <see cref="DRAVOLIOMotionFrameClock"/> topology.
'''
''' <para>Each frame clock tracks only its own owned consumers. Consequently, the
''' active-frame count observed by one host clock scales with the number of
''' consumers it owns, while an independent host clock is not wakened by the
''' first host's consumer population.</para>
''' </summary>
Friend NotInheritable Class DRAVOLIOMotionConsumerPressureGate
    Private Const SmallPressureConsumerCount As Integer = 1000
    Private Const LargePressureConsumerCount As Integer = 10000

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only when every probe passes; an exception is logged as diagnostic-only and
    ''' becomes False. Finally restores the saved mode on every exit path.
    ''' </summary>
    Friend Shared Function Passes() As Boolean
        Dim originalMode As DRAVOLIOMotionReducedMotionMode = DRAVOLIOMotionSystem.ReducedMotionMode
        Try
            DRAVOLIOMotionSystem.ReducedMotionMode = DRAVOLIOMotionReducedMotionMode.FullMotion

            Return ProbeHostScopedPressure(SmallPressureConsumerCount) AndAlso
                   ProbeHostScopedPressure(LargePressureConsumerCount) AndAlso
                   ProbeAggregateCountUsesKnownHostClocksOnly()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                      NameOf(DRAVOLIOMotionConsumerPressureGate),
                                                      NameOf(Passes),
                                                      "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOMotionConsumerPressureGate.vb",
                                                      32)
            Return False
        Finally
            DRAVOLIOMotionSystem.ReducedMotionMode = originalMode
        End Try
    End Function

    Private Shared Function ProbeHostScopedPressure(consumerCount As Integer) As Boolean
        ' A non-positive count is rejected up front, so an empty round can never count as a pass.
        If consumerCount <= 0 Then Return False

        ' The count is part of each clock name, so the two rounds use distinct names. Using
        ' disposes both clocks on every exit, including each early Return False.
        Using hostA As New DRAVOLIOMotionFrameClock("pressure-a-" & consumerCount.ToString(CultureInfo.InvariantCulture))
            Using hostB As New DRAVOLIOMotionFrameClock("pressure-b-" & consumerCount.ToString(CultureInfo.InvariantCulture))
                Dim ownersA As Object() = CreateOwners(consumerCount)
                Dim ownersB As Object() = CreateOwners(consumerCount)
                Dim firstTicks As Integer = 0
                Dim secondTicks As Integer = 0
                Dim firstCompletes As Integer = 0
                Dim secondCompletes As Integer = 0

                For index As Integer = 0 To consumerCount - 1
                    Dim aOwner As Object = ownersA(index)
                    ' The lambdas capture the local counters, so their increments are visible to
                    ' the checks after the loop. The checks expect the parameterless callback to
                    ' fire once at registration, and every tick returns True.
                    hostA.Register(
                        aOwner,
                        "pressure-a",
                        Sub() firstCompletes += 1,
                        Function(deltaMs As Integer)
                            firstTicks += 1
                            Return True
                        End Function)

                    Dim bOwner As Object = ownersB(index)
                    hostB.Register(
                        bOwner,
                        "pressure-b",
                        Sub() secondCompletes += 1,
                        Function(deltaMs As Integer)
                            secondTicks += 1
                            Return True
                        End Function)
                Next

                ' With 1000 consumers, each clock must report 1000 consumers and each
                ' parameterless counter must be 1000 before any advance.
                If hostA.ActiveConsumerCount() <> consumerCount Then Return False
                If hostB.ActiveConsumerCount() <> consumerCount Then Return False
                If firstCompletes <> consumerCount Then Return False
                If secondCompletes <> consumerCount Then Return False

                ' Only the first clock is advanced. Afterwards the first side must show 1000 ticks
                ' and 2000 parameterless calls, and the second side 0 ticks and still 1000 calls.
                If Not hostA.AdvanceScheduledAnimations() Then Return False
                If firstTicks <> consumerCount Then Return False
                If secondTicks <> 0 Then Return False
                If firstCompletes <> consumerCount * 2 Then Return False
                If secondCompletes <> consumerCount Then Return False

                ' Pressure must not self-heal away; both independent hosts
                ' retain their complete consumer populations.
                If hostA.ActiveConsumerCount() <> consumerCount Then Return False
                If hostB.ActiveConsumerCount() <> consumerCount Then Return False

                Return True
            End Using
        End Using
    End Function

    Private Shared Function ProbeAggregateCountUsesKnownHostClocksOnly() As Boolean
        ' The baseline is taken before the new clock exists, so the checks below measure only this
        ' probe's effect on top of any consumers already live.
        Dim baselineCount As Integer = DRAVOLIOMotionSystem.ActiveFrameConsumerCount()

        Using hostB As New DRAVOLIOMotionFrameClock("pressure-aggregate")
            Dim ownerB As New Object()
            ' The callbacks are inert and the tick just returns True, because only the
            ' registration count matters here.
            hostB.Register(ownerB,
                           "pressure-aggregate",
                           Sub()
                           End Sub,
                           Function(deltaMs As Integer) True)

            ' Registering with a distinct explicit host must increase the
            ' process aggregate.
            If DRAVOLIOMotionSystem.ActiveFrameConsumerCount() < baselineCount + 1 Then Return False
        End Using

        ' Once Using has disposed the clock, the aggregate must fall back to the baseline or
        ' below, so a disposed clock's consumer no longer counts.
        Return DRAVOLIOMotionSystem.ActiveFrameConsumerCount() <= baselineCount
    End Function

    Private Shared Function CreateOwners(count As Integer) As Object()
        ' The bound is the upper index, so count - 1 gives exactly count slots. Each slot gets a
        ' fresh object, so every registration has its own owner identity.
        Dim owners(count - 1) As Object
        For index As Integer = 0 To count - 1
            owners(index) = New Object()
        Next
        Return owners
    End Function
End Class
End Namespace
