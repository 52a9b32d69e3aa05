Option Strict On
Option Explicit On

Namespace Layout

    ''' <summary>
    ''' Collects the diagnostics of one size/layout pass in the order they were added. A pass with
    ''' any Error-severity item must not apply its plan.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutDiagnosticBag

        Private ReadOnly _items As New List(Of DRAVOLIOSizeLayoutDiagnostic)()

        Friend ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOSizeLayoutDiagnostic)
            Get
                Return _items.AsReadOnly()
            End Get
        End Property

        Friend ReadOnly Property HasErrors As Boolean
            Get
                For Each item As DRAVOLIOSizeLayoutDiagnostic In _items
                    If item.Severity = DRAVOLIOSizeLayoutDiagnosticSeverity.Error Then Return True
                Next
                Return False
            End Get
        End Property

        Friend Sub AddError(code As String, message As String, Optional detail As String = "")
            _items.Add(New DRAVOLIOSizeLayoutDiagnostic(DRAVOLIOSizeLayoutDiagnosticSeverity.Error, code, message, detail))
        End Sub

        Friend Sub AddWarning(code As String, message As String, Optional detail As String = "")
            _items.Add(New DRAVOLIOSizeLayoutDiagnostic(DRAVOLIOSizeLayoutDiagnosticSeverity.Warning, code, message, detail))
        End Sub

    End Class

End Namespace
