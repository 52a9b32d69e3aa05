' Describes whether a tile-grid hit test had to fall back to a computed row index, and why. There
' are only two kinds of value: the shared None instance, which marks no fallback, and results of
' CreateControllerMissFallback, which mark a fallback. The factory chooses the diagnostic code
' from the mismatch-risk flag. IsVisibleDiagnostic lets callers tell the two kinds apart.
Namespace Virtualization

    Friend NotInheritable Class DRAVOLIOVirtualizationHitTestFallbackDiagnostic

        Friend Const NoFallbackCode As String = "None"
        Friend Const ControllerMissFallbackCode As String = "DRAVOLIOVirtualization.TileGridHitTest.ControllerMissFallback"
        Friend Const VariableExtentMismatchRiskCode As String = "DRAVOLIOVirtualization.TileGridHitTest.VariableExtentMismatchRisk"

        ''' <summary>
        ''' The no-fallback value uses row -1 and zero pixel values. One shared instance is returned
        ''' for every request.
        ''' </summary>
        Private Shared ReadOnly NoneDiagnostic As New DRAVOLIOVirtualizationHitTestFallbackDiagnostic(False, NoFallbackCode, -1, False, 0.0F, 0.0F)

        Friend Shared ReadOnly Property None As DRAVOLIOVirtualizationHitTestFallbackDiagnostic
            Get
                Return NoneDiagnostic
            End Get
        End Property

        ''' <summary>
        ''' The constructor is private, so the None instance and the factory are the only ways to
        ''' get a value. Both pixel values pass through
        ''' DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative before they are stored.
        ''' </summary>
        Private Sub New(fallbackUsed As Boolean, diagnosticCode As String, fallbackRowIndex As Integer, hasVariableExtentMismatchRisk As Boolean, rowExtentPx As Single, viewportOffsetPx As Single)
            Me.FallbackUsed = fallbackUsed
            Me.DiagnosticCode = If(diagnosticCode, String.Empty)
            Me.FallbackRowIndex = fallbackRowIndex
            Me.HasVariableExtentMismatchRisk = hasVariableExtentMismatchRisk
            Me.RowExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(rowExtentPx)
            Me.ViewportOffsetPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportOffsetPx)
        End Sub

        Friend Shared Function CreateControllerMissFallback(fallbackRowIndex As Integer,
                                                            rowExtentPx As Single,
                                                            viewportOffsetPx As Single,
                                                            hasVariableExtentMismatchRisk As Boolean) As DRAVOLIOVirtualizationHitTestFallbackDiagnostic

            ' When the mismatch risk is True, the risk code replaces the controller-miss code. For
            ' example, risk True gives "...TileGridHitTest.VariableExtentMismatchRisk".
            Dim diagnosticCode = If(hasVariableExtentMismatchRisk,
                                    VariableExtentMismatchRiskCode,
                                    ControllerMissFallbackCode)

            Return New DRAVOLIOVirtualizationHitTestFallbackDiagnostic(True,
                                                                  diagnosticCode,
                                                                  Math.Max(-1, fallbackRowIndex),
                                                                  hasVariableExtentMismatchRisk,
                                                                  rowExtentPx,
                                                                  viewportOffsetPx)
        End Function

        Friend ReadOnly Property FallbackUsed As Boolean
        Friend ReadOnly Property DiagnosticCode As String
        Friend ReadOnly Property FallbackRowIndex As Integer
        Friend ReadOnly Property HasVariableExtentMismatchRisk As Boolean
        Friend ReadOnly Property RowExtentPx As Single
        Friend ReadOnly Property ViewportOffsetPx As Single

        Friend ReadOnly Property IsVisibleDiagnostic As Boolean
            Get
                ' Factory results are always visible, because their code is never "None". The None
                ' instance is never visible, because FallbackUsed is False.
                Return FallbackUsed AndAlso
                       Not String.Equals(DiagnosticCode, NoFallbackCode, StringComparison.Ordinal)
            End Get
        End Property

    End Class

End Namespace
