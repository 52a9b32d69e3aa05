Namespace DataBinding

    ''' <summary>
    ''' A control-side binding endpoint: a named value reached through a writer and a reader
    ''' delegate. Values are converted to the endpoint's kind (text, enabled flag, selection or
    ''' list) before they are written.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOViewModelBindingTarget

        ''' <summary>
        ''' The writer receives a value already converted by the factory that built this target;
        ''' Nothing here makes CanWrite False and makes TryWrite report a failure instead of
        ''' throwing.
        ''' </summary>
        Private ReadOnly _write As Action(Of Object)
        ''' <summary>
        ''' Nothing here makes CanRead False; the reader hands back the control's value boxed as
        ''' Object, with no conversion on the way out.
        ''' </summary>
        Private ReadOnly _read As Func(Of Object)

        ''' <summary>
        ''' Private, so every target comes from one of the four factories, which pair the kind with
        ''' a matching converting writer. The name is trimmed and Nothing becomes empty, so failure
        ''' messages always have a string to quote.
        ''' </summary>
        Private Sub New(name As String, kind As DRAVOLIOViewModelBindingKind, write As Action(Of Object), read As Func(Of Object))
            Me.Name = If(name, String.Empty).Trim()
            Me.Kind = kind
            _write = write
            _read = read
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Kind As DRAVOLIOViewModelBindingKind

        Friend ReadOnly Property CanWrite As Boolean
            Get
                Return _write IsNot Nothing
            End Get
        End Property

        Friend ReadOnly Property CanRead As Boolean
            Get
                Return _read IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing is written as empty text; any other value is formatted in the current culture,
        ''' so 1.5 can reach the control as "1,5" where the culture uses a comma as decimal
        ''' separator.
        ''' </summary>
        Friend Shared Function Text(name As String, setter As Action(Of String), getter As Func(Of String)) As DRAVOLIOViewModelBindingTarget
            Return New DRAVOLIOViewModelBindingTarget(name, DRAVOLIOViewModelBindingKind.Text,
                If(setter Is Nothing, Nothing, New Action(Of Object)(Sub(value) setter(If(value Is Nothing, String.Empty, Convert.ToString(value, Globalization.CultureInfo.CurrentCulture))))),
                If(getter Is Nothing, Nothing, New Func(Of Object)(Function() getter())))
        End Function

        ''' <summary>
        ''' Convert.ToBoolean with the invariant culture: "True" or "false" parse, any nonzero
        ''' number gives True and Nothing gives False; an unparsable string throws, which TryWrite
        ''' turns into a failure message.
        ''' </summary>
        Friend Shared Function Enabled(name As String, setter As Action(Of Boolean), getter As Func(Of Boolean)) As DRAVOLIOViewModelBindingTarget
            Return New DRAVOLIOViewModelBindingTarget(name, DRAVOLIOViewModelBindingKind.Enabled,
                If(setter Is Nothing, Nothing, New Action(Of Object)(Sub(value) setter(Convert.ToBoolean(value, Globalization.CultureInfo.InvariantCulture)))),
                If(getter Is Nothing, Nothing, New Func(Of Object)(Function() getter())))
        End Function

        ''' <summary>
        ''' The selection passes through unchanged, so the control receives exactly the object the
        ''' view model holds, Nothing included.
        ''' </summary>
        Friend Shared Function Selection(name As String, setter As Action(Of Object), getter As Func(Of Object)) As DRAVOLIOViewModelBindingTarget
            Return New DRAVOLIOViewModelBindingTarget(name, DRAVOLIOViewModelBindingKind.Selection,
                If(setter Is Nothing, Nothing, New Action(Of Object)(Sub(value) setter(value))),
                If(getter Is Nothing, Nothing, New Func(Of Object)(Function() getter())))
        End Function

        ''' <summary>A value that is not a sequence is written as Nothing.</summary>
        Friend Shared Function List(name As String, setter As Action(Of IEnumerable), getter As Func(Of IEnumerable)) As DRAVOLIOViewModelBindingTarget
            ' A String is an IEnumerable, so text passes the cast and is written as a sequence of
            ' characters rather than as Nothing.
            Return New DRAVOLIOViewModelBindingTarget(name, DRAVOLIOViewModelBindingKind.List,
                If(setter Is Nothing, Nothing, New Action(Of Object)(Sub(value) setter(TryCast(value, IEnumerable)))),
                If(getter Is Nothing, Nothing, New Func(Of Object)(Function() getter())))
        End Function

        ''' <summary>Never throws; on failure the reason is in failure.</summary>
        Friend Function TryRead(ByRef value As Object, ByRef failure As String) As Boolean
            ' Both out values are cleared first, so every return path leaves Nothing and an empty
            ' message unless set below, never leftovers from an earlier call.
            value = Nothing
            failure = String.Empty
            If _read Is Nothing Then
                failure = "Binding target '" & Name & "' has no reader."
                Return False
            End If
            Try
                value = _read()
                Return True
            Catch ex As Exception
                ' Only the exception message is kept; a reader that throws leaves value as
                ' Nothing.
                failure = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Never throws; on failure the reason is in failure.</summary>
        Friend Function TryWrite(value As Object, ByRef failure As String) As Boolean
            failure = String.Empty
            If _write Is Nothing Then
                failure = "Binding target '" & Name & "' has no writer."
                Return False
            End If
            Try
                ' Conversion errors from the factory's lambda, such as an unparsable Boolean
                ' string, surface here together with exceptions thrown by the control's own
                ' setter.
                _write(value)
                Return True
            Catch ex As Exception
                failure = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
