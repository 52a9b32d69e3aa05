' Collects provider-discovery diagnostic messages in one shared in-memory list and also writes
' each one to the trace output. The two public recorders build the message text and pass it to
' Record, which drops blank text, appends under the lock and then writes to Trace. GetSnapshot
' copies the list under the same lock and Reset clears it, so readers, writers and resets all go
' through one gate.
Option Strict On
Option Explicit On

Imports System.Reflection
Imports System.Text

Namespace Architecture

    ''' <summary>
    '''     Internal architecture diagnostics for provider discovery.
    '''     Does not mutate contracts, DI routes, constructors, paint state, themes, or rendering behavior.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOArchitectureProviderDiscoveryDiagnostics

        Private Shared ReadOnly _gate As New Object()
        ''' <summary>
        ''' Messages are kept in the order they were recorded. The list has no cap and grows until
        ''' Reset is called.
        ''' </summary>
        Private Shared ReadOnly _events As New List(Of String)

        Private Sub New()
        End Sub

        Friend Shared Sub RecordReflectionFallback(ByVal reason As String)
            ' A null reason becomes empty, so the fixed prefix is still recorded and Record never
            ' sees blank text from here.
            Record("Reflection provider fallback used. " & If(reason, String.Empty))
        End Sub

        Friend Shared Sub RecordReflectionTypeLoadFailure(ByVal scope As String, ByVal ex As ReflectionTypeLoadException)
            ' A null exception records nothing at all, not even the scope line.
            If ex Is Nothing Then Return

            Dim sb As New StringBuilder()
            sb.Append("ReflectionTypeLoadException during ")
            ' A null scope falls back to a generic label, so the first sentence always reads
            ' complete.
            sb.Append(If(scope, "provider discovery"))
            sb.Append(". Loadable types were used, but coverage may be reduced.")

            If ex.LoaderExceptions IsNot Nothing Then
                ' Each non-null loader exception gets its own line with type name and message,
                ' placed under the summary sentence.
                For Each loaderEx As Exception In ex.LoaderExceptions
                    If loaderEx Is Nothing Then Continue For
                    sb.AppendLine()
                    sb.Append(" - ")
                    sb.Append(loaderEx.GetType().FullName)
                    sb.Append(": ")
                    sb.Append(loaderEx.Message)
                Next
            End If

            Record(sb.ToString())
        End Sub

        Friend Shared Function GetSnapshot() As String()
            SyncLock _gate
                Return _events.ToArray()
            End SyncLock
        End Function

        Friend Shared Sub Reset()
            SyncLock _gate
                _events.Clear()
            End SyncLock
        End Sub

        Private Shared Sub Record(ByVal message As String)
            If String.IsNullOrWhiteSpace(message) Then Return

            SyncLock _gate
                _events.Add(message)
            End SyncLock

            ' The trace write happens outside the lock, so slow trace listeners do not block
            ' snapshot or reset callers.
            Trace.WriteLine("[DRAVOLIOArchitectureProviderDiscovery] " & message)
        End Sub

    End Class

End Namespace
