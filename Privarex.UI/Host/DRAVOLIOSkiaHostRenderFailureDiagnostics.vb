' Forwards a render exception to the render-fallback diagnostics under a trimmed context key,
' using "Render.<unknown>" for a blank key; a null exception is ignored.
Imports MainInternal = Privarex.UI.Diagnostics

Namespace Host
Friend NotInheritable Class DRAVOLIOSkiaHostRenderFailureDiagnostics
    Private Sub New()
    End Sub

    Friend Shared Sub Report(context As String,
                             ex As Exception)
        If ex Is Nothing Then Return
        Dim normalizedContext As String = If(String.IsNullOrWhiteSpace(context),
                              "Render.<unknown>",
                              context.Trim())
        MainInternal.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex,
            normalizedContext,
            NameOf(Report))
    End Sub
End Class

End Namespace
