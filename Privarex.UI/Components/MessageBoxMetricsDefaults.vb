' Returns a new MessageBoxMetrics per call, so callers adjust values independently.
Namespace Components
Friend NotInheritable Class MessageBoxMetricsDefaults
    Private Sub New()
    End Sub

    Friend Shared Function Create() As MessageBoxMetrics
        Return New MessageBoxMetrics()

    End Function
End Class
End Namespace
