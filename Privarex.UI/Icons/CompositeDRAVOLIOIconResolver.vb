Option Strict On
Option Explicit On

Namespace Icons

    ''' <summary>
    ''' Asks its resolvers in order and returns the first result with an icon. Forwards IconChanged
    ''' from every inner resolver that raises it and disposes the inner resolvers with itself.
    ''' </summary>
    Friend NotInheritable Class CompositeDRAVOLIOIconResolver
        Implements IMASIconResolver
        Implements IMASIconInvalidationSource
        Implements IDisposable

        ''' <summary>
        ''' Built once with nulls removed and order kept, and never reassigned. The order is the
        ''' priority used by ResolveIcon.
        ''' </summary>
        Private ReadOnly _resolvers As IMASIconResolver()
        Private _disposed As Boolean

        Public Event IconChanged As EventHandler Implements IMASIconInvalidationSource.IconChanged

        Friend Sub New(ParamArray resolvers As IMASIconResolver())
            ' Passing Nothing as the whole array gives an empty composite, which answers None to
            ' every request.
            _resolvers = If(resolvers, Array.Empty(Of IMASIconResolver)()).Where(Function(r) r IsNot Nothing).ToArray()

            ' A resolver passed twice is subscribed twice, so its IconChanged is forwarded twice,
            ' and it is also disposed twice.
            For Each resolver As IMASIconResolver In _resolvers
                Dim source As IMASIconInvalidationSource = TryCast(resolver, IMASIconInvalidationSource)
                If source IsNot Nothing Then
                    AddHandler source.IconChanged, AddressOf OnInnerIconChanged
                End If
            Next
        End Sub

        Public Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult Implements IMASIconResolver.ResolveIcon
            If _disposed OrElse request Is Nothing Then Return DRAVOLIOIconResult.None()

            ' The first result that has an icon wins. A null result or one without an icon falls
            ' through to the next resolver. With three resolvers, where the first misses and the
            ' second hits, the third is never asked.
            For Each resolver As IMASIconResolver In _resolvers
                Dim result As DRAVOLIOIconResult = resolver.ResolveIcon(request)
                If result IsNot Nothing AndAlso result.HasIcon Then
                    Return result
                End If
            Next

            Return DRAVOLIOIconResult.None()
        End Function

        Private Sub OnInnerIconChanged(sender As Object, e As EventArgs)
            If _disposed Then Return
            ' Re-raised with the composite as sender, so listeners never see which inner resolver
            ' changed.
            RaiseEvent IconChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' After Dispose, ResolveIcon answers None and forwarding stops. Each inner resolver is
        ''' unsubscribed before it is disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            For Each resolver As IMASIconResolver In _resolvers
                Dim source As IMASIconInvalidationSource = TryCast(resolver, IMASIconInvalidationSource)
                If source IsNot Nothing Then
                    RemoveHandler source.IconChanged, AddressOf OnInnerIconChanged
                End If

                Dim disposable As IDisposable = TryCast(resolver, IDisposable)
                If disposable IsNot Nothing Then
                    ' A resolver whose Dispose throws is logged and skipped, so the remaining
                    ' resolvers are still disposed.
                    Try
                        disposable.Dispose()
                    Catch ex As Exception
                        Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
                    End Try
                End If
            Next
        End Sub

    End Class

End Namespace
