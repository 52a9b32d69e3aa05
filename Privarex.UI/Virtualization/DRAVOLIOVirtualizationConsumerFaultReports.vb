' Records faults caught at virtualization consumer boundaries into process-wide counters and
' forwards each one to DRAVOLIORuntimeFaultChannel. RecordFailure drops null exceptions and codes
' outside a fixed allowlist, fills in default names and a default reason, and updates the shared
' last-fault fields under one lock. It then publishes a record outside the lock. GetReport copies
' that shared state into an immutable DRAVOLIOVirtualizationConsumerFaultDiagnosticReport. The
' boundary class gives callers three entry points, and each one fixes a severity and category
' pair, records the fault, then hands the exception to DRAVOLIOExceptionSilencer.
Imports System.Runtime.CompilerServices
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Timing

Namespace Virtualization

    ''' <summary>
    ''' An immutable snapshot built by GetReport. Its string properties are never Nothing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationConsumerFaultDiagnosticReport

        Friend Sub New(capturedUtc As DateTimeOffset,
                       faultCount As Integer,
                       lastDiagnosticCode As String,
                       lastConsumerName As String,
                       lastBoundaryContext As String,
                       lastExceptionTypeName As String,
                       lastReason As String)

            Me.CapturedUtc = capturedUtc
            ' A negative count is clamped to 0, so HasFaults is False for it. For example, -3 is
            ' stored as 0.
            Me.FaultCount = Math.Max(0, faultCount)
            Me.LastDiagnosticCode = If(lastDiagnosticCode, String.Empty)
            Me.LastConsumerName = If(lastConsumerName, String.Empty)
            Me.LastBoundaryContext = If(lastBoundaryContext, String.Empty)
            Me.LastExceptionTypeName = If(lastExceptionTypeName, String.Empty)
            Me.LastReason = If(lastReason, String.Empty)
        End Sub

        Friend ReadOnly Property CapturedUtc As DateTimeOffset
        Friend ReadOnly Property FaultCount As Integer
        Friend ReadOnly Property LastDiagnosticCode As String
        Friend ReadOnly Property LastConsumerName As String
        Friend ReadOnly Property LastBoundaryContext As String
        Friend ReadOnly Property LastExceptionTypeName As String
        Friend ReadOnly Property LastReason As String

        Friend ReadOnly Property HasFaults As Boolean
            Get
                Return FaultCount > 0
            End Get
        End Property

    End Class

    ''' <summary>
    ''' All state lives in shared fields guarded by SyncRoot, so every caller in the process feeds
    ''' one counter. The private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationConsumerFaultDiagnostics

        ''' <summary>
        ''' The published record context is this prefix followed by the enum member name. For
        ''' example, TileBoxWheelFallback gives
        ''' "Virtualization.ConsumerHelperFault.TileBoxWheelFallback".
        ''' </summary>
        Friend Const ContextPrefix As String = "Virtualization.ConsumerHelperFault."

        Private Shared ReadOnly SyncRoot As New Object()
        ''' <summary>
        ''' The count is cumulative, while the five "last" fields below are overwritten by each
        ''' accepted fault and describe only the most recent one.
        ''' </summary>
        Private Shared _faultCount As Integer
        Private Shared _lastDiagnosticCode As DRAVOLIOVirtualizationConsumerDiagnosticCode = DRAVOLIOVirtualizationConsumerDiagnosticCode.None
        Private Shared _lastConsumerName As String = String.Empty
        Private Shared _lastBoundaryContext As String = String.Empty
        Private Shared _lastExceptionTypeName As String = String.Empty
        Private Shared _lastReason As String = String.Empty

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The caller-info parameters are filled by the compiler only when a caller leaves them
        ''' out. The boundary class passes its own captured values explicitly, so they name the site
        ''' that called the boundary method.
        ''' </summary>
        Friend Shared Sub RecordFailure(ex As Exception,
                                        diagnosticCode As DRAVOLIOVirtualizationConsumerDiagnosticCode,
                                        consumerName As String,
                                        boundaryContext As String,
                                        reason As String,
                                        severity As DRAVOLIOExceptionSeverity,
                                        category As DRAVOLIOExceptionHandlingCategory,
                                        <CallerMemberName> Optional memberName As String = Nothing,
                                        <CallerFilePath> Optional sourceFile As String = Nothing,
                                        <CallerLineNumber> Optional sourceLine As Integer = 0)
            ' A Nothing exception is ignored entirely: nothing is counted and nothing is
            ' published.
            If ex Is Nothing Then
                Return
            End If
            Dim code = NormalizeCode(diagnosticCode)
            ' Codes not listed in NormalizeCode also end here, so a new enum member must be added
            ' to that list before it can be counted or published.
            If code = DRAVOLIOVirtualizationConsumerDiagnosticCode.None Then
                Return
            End If

            Dim normalizedConsumerName = Normalize(consumerName)
            If normalizedConsumerName.Length = 0 Then
                normalizedConsumerName = "VirtualizationConsumer"
            End If
            Dim normalizedBoundaryContext = Normalize(boundaryContext)
            If normalizedBoundaryContext.Length = 0 Then
                ' An empty boundary context falls back to the calling member name. The fixed text
                ' is used only when memberName is Nothing.
                normalizedBoundaryContext = If(memberName, "Virtualization.ConsumerBoundary")
            End If
            Dim normalizedReason = Normalize(reason)
            If normalizedReason.Length = 0 Then
                normalizedReason = "Virtualization consumer helper fallback was activated after a boundary exception."
            End If

            ' FullName can be Nothing for some runtime types, so both uses below substitute an
            ' empty string.
            Dim exceptionTypeName = ex.GetType().FullName
            Dim occurrenceNumber As Integer
            ' The increment and the read of occurrenceNumber sit in the same lock, so concurrent
            ' callers each get a distinct number. Publishing happens after the lock is released,
            ' so records can reach the channel in a different order than their numbers.
            SyncLock SyncRoot
                _faultCount += 1
                occurrenceNumber = _faultCount
                _lastDiagnosticCode = code
                _lastConsumerName = normalizedConsumerName
                _lastBoundaryContext = normalizedBoundaryContext
                _lastExceptionTypeName = If(exceptionTypeName, String.Empty)
                _lastReason = normalizedReason
            End SyncLock

            ' The last argument is a Boolean comparison. It is True only for the first fault since
            ' startup or since the last ResetForTests. Source file defaults to "<unknown>" when
            ' not supplied.
            DRAVOLIORuntimeFaultChannel.Publish(New DRAVOLIORuntimeFaultRecord(
                DRAVOLIOTimeProvider.UtcNowOffset(),
                severity,
                category,
                ContextPrefix & code.ToString(),
                If(sourceFile, "<unknown>"),
                sourceLine,
                If(exceptionTypeName, String.Empty),
                BuildMessage(code, normalizedConsumerName, normalizedBoundaryContext, normalizedReason, ex),
                occurrenceNumber,
                occurrenceNumber = 1))
        End Sub

        ''' <summary>
        ''' CapturedUtc is the time of this call, not the time of the last fault. The None code is
        ''' reported as an empty string rather than "None".
        ''' </summary>
        Friend Shared Function GetReport() As DRAVOLIOVirtualizationConsumerFaultDiagnosticReport
            SyncLock SyncRoot
                Return New DRAVOLIOVirtualizationConsumerFaultDiagnosticReport(
                    DRAVOLIOTimeProvider.UtcNowOffset(),
                    _faultCount,
                    If(_lastDiagnosticCode = DRAVOLIOVirtualizationConsumerDiagnosticCode.None, String.Empty, _lastDiagnosticCode.ToString()),
                    _lastConsumerName,
                    _lastBoundaryContext,
                    _lastExceptionTypeName,
                    _lastReason)
            End SyncLock
        End Function

        ''' <summary>
        ''' After a reset, the next accepted fault again gets occurrence number 1 and is flagged as
        ''' the first.
        ''' </summary>
        Friend Shared Sub ResetForTests()
            SyncLock SyncRoot
                _faultCount = 0
                _lastDiagnosticCode = DRAVOLIOVirtualizationConsumerDiagnosticCode.None
                _lastConsumerName = String.Empty
                _lastBoundaryContext = String.Empty
                _lastExceptionTypeName = String.Empty
                _lastReason = String.Empty
            End SyncLock
        End Sub

        ''' <summary>
        ''' This is an allowlist of eleven codes: six tile-box input fallbacks and five drop-down
        ''' fallbacks. Every other value, including None, maps to None, which makes RecordFailure
        ''' return early.
        ''' </summary>
        Private Shared Function NormalizeCode(diagnosticCode As DRAVOLIOVirtualizationConsumerDiagnosticCode) As DRAVOLIOVirtualizationConsumerDiagnosticCode
            Select Case diagnosticCode
                Case DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerMoveFallback,
                     DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerDownFallback,
                     DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerUpFallback,
                     DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxWheelFallback,
                     DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerLeaveFallback,
                     DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerCancelFallback,
                     DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownContextProviderFallback,
                     DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownScrollFactoryFallback,
                     DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownInvalidateFallback,
                     DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownRestoreScrollOffsetFallback,
                     DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownEnsureSelectedVisibleFallback
                    Return diagnosticCode
                Case Else
                    Return DRAVOLIOVirtualizationConsumerDiagnosticCode.None
            End Select
        End Function

        Private Shared Function BuildMessage(diagnosticCode As DRAVOLIOVirtualizationConsumerDiagnosticCode,
                                             consumerName As String,
                                             boundaryContext As String,
                                             reason As String,
                                             ex As Exception) As String
            ' Example output: "DiagnosticCode=DropDownInvalidateFallback;
            ' Consumer=VirtualizationConsumer; Boundary=Invalidate; Reason=...;
            ' Exception=<ex.Message>".
            Return "DiagnosticCode=" & diagnosticCode.ToString() &
                "; Consumer=" & If(consumerName, String.Empty) &
                "; Boundary=" & If(boundaryContext, String.Empty) &
                "; Reason=" & If(reason, String.Empty) &
                "; Exception=" & If(ex Is Nothing, String.Empty, ex.Message)
        End Function

        ''' <summary>
        ''' Treats Nothing as empty and trims whitespace, so a blank input has length 0 and triggers
        ''' the callers' defaults.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

    ''' <summary>
    ''' Each entry point records the fault before delegating to DRAVOLIOExceptionSilencer, so counting
    ''' and publishing finish whatever the silencer then does.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationConsumerFaultBoundary

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Recoverable severity with the RenderFallback category. The same context string is used
        ''' as the recorded boundary context and as the silencer's context. The silencer still runs
        ''' when the code is filtered out and nothing is recorded.
        ''' </summary>
        Friend Shared Sub SwallowRenderFallback(ex As Exception,
                                                diagnosticCode As DRAVOLIOVirtualizationConsumerDiagnosticCode,
                                                consumerName As String,
                                                context As String,
                                                Optional reason As String = Nothing,
                                                <CallerMemberName> Optional memberName As String = Nothing,
                                                <CallerFilePath> Optional sourceFile As String = Nothing,
                                                <CallerLineNumber> Optional sourceLine As Integer = 0)
            RecordFailure(ex, diagnosticCode, consumerName, context, reason, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.RenderFallback, memberName, sourceFile, sourceLine)
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, context, memberName, sourceFile, sourceLine)
        End Sub

        ''' <summary>
        ''' This is the only entry point that records with BoundaryFailure severity, paired with the
        ''' InputBoundary category.
        ''' </summary>
        Friend Shared Sub SwallowInputBoundary(ex As Exception,
                                               diagnosticCode As DRAVOLIOVirtualizationConsumerDiagnosticCode,
                                               consumerName As String,
                                               context As String,
                                               Optional reason As String = Nothing,
                                               <CallerMemberName> Optional memberName As String = Nothing,
                                               <CallerFilePath> Optional sourceFile As String = Nothing,
                                               <CallerLineNumber> Optional sourceLine As Integer = 0)
            RecordFailure(ex, diagnosticCode, consumerName, context, reason, DRAVOLIOExceptionSeverity.BoundaryFailure, DRAVOLIOExceptionHandlingCategory.InputBoundary, memberName, sourceFile, sourceLine)
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, context, memberName, sourceFile, sourceLine)
        End Sub

        ''' <summary>
        ''' Uses Recoverable severity with the Recoverable category, for faults that are neither
        ''' render nor input specific.
        ''' </summary>
        Friend Shared Sub SwallowRecoverable(ex As Exception,
                                             diagnosticCode As DRAVOLIOVirtualizationConsumerDiagnosticCode,
                                             consumerName As String,
                                             context As String,
                                             Optional reason As String = Nothing,
                                             <CallerMemberName> Optional memberName As String = Nothing,
                                             <CallerFilePath> Optional sourceFile As String = Nothing,
                                             <CallerLineNumber> Optional sourceLine As Integer = 0)
            RecordFailure(ex, diagnosticCode, consumerName, context, reason, DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.Recoverable, memberName, sourceFile, sourceLine)
            DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, context, memberName, sourceFile, sourceLine)
        End Sub

        Private Shared Sub RecordFailure(ex As Exception,
                                         diagnosticCode As DRAVOLIOVirtualizationConsumerDiagnosticCode,
                                         consumerName As String,
                                         context As String,
                                         reason As String,
                                         severity As DRAVOLIOExceptionSeverity,
                                         category As DRAVOLIOExceptionHandlingCategory,
                                         memberName As String,
                                         sourceFile As String,
                                         sourceLine As Integer)
            ' Forwards the already captured member, file and line unchanged, so the recorded
            ' location is the original call site.
            DRAVOLIOVirtualizationConsumerFaultDiagnostics.RecordFailure(ex, diagnosticCode, consumerName, context, reason, severity, category, memberName, sourceFile, sourceLine)
        End Sub

    End Class

End Namespace
