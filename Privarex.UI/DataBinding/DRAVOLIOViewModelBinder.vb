Imports System.Reflection
Imports Privarex.UI.CommandActions

Namespace DataBinding

    ''' <summary>
    ''' Binds view model properties to control binding targets and view model methods to commands
    ''' in a command registry. Source values are pushed to targets when a binding is made; TwoWay
    ''' bindings can push target values back to the source. Dispose releases every command lease.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOViewModelBinder
        Implements IDisposable

        ''' <summary>
        ''' One value binding. Its Status is set when the binding is made and can later change from
        ''' Ready to Failed if a write fails.
        ''' </summary>
        Private NotInheritable Class ValueBinding
            Friend SourcePath As String
            Friend Target As DRAVOLIOViewModelBindingTarget
            Friend Mode As DRAVOLIOViewModelBindingMode
            Friend Status As DRAVOLIOViewModelBindingStatus
        End Class

        ''' <summary>
        ''' Only public instance properties can be sources; static and non-public properties are not
        ''' found.
        ''' </summary>
        Private Const SourceFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public

        Private ReadOnly _source As DRAVOLIOViewModelBindingSource
        Private ReadOnly _bindings As New List(Of ValueBinding)()
        Private ReadOnly _commandLeases As New List(Of DRAVOLIOViewModelCommandBindingLease)()
        ''' <summary>
        ''' Failed command bindings keep no record, so this count is their only trace. It adds to
        ''' the snapshot total but never to the ready count.
        ''' </summary>
        Private _failedCommandBindings As Integer
        Private _disposed As Boolean

        Private Sub New(source As DRAVOLIOViewModelBindingSource)
            _source = source
        End Sub

        ''' <summary>A Nothing view model throws ArgumentNullException.</summary>
        Friend Shared Function Create(viewModel As Object, sourceName As String) As DRAVOLIOViewModelBinder
            Return New DRAVOLIOViewModelBinder(New DRAVOLIOViewModelBindingSource(viewModel, sourceName))
        End Function

        ''' <summary>
        ''' The four Bind methods all share BindValue and differ only in name.
        ''' </summary>
        Friend Function BindText(sourcePath As String, target As DRAVOLIOViewModelBindingTarget, mode As DRAVOLIOViewModelBindingMode) As DRAVOLIOViewModelBindingStatus
            Return BindValue(sourcePath, target, mode)
        End Function

        Friend Function BindEnabled(sourcePath As String, target As DRAVOLIOViewModelBindingTarget, mode As DRAVOLIOViewModelBindingMode) As DRAVOLIOViewModelBindingStatus
            Return BindValue(sourcePath, target, mode)
        End Function

        Friend Function BindSelection(sourcePath As String, target As DRAVOLIOViewModelBindingTarget, mode As DRAVOLIOViewModelBindingMode) As DRAVOLIOViewModelBindingStatus
            Return BindValue(sourcePath, target, mode)
        End Function

        Friend Function BindList(sourcePath As String, target As DRAVOLIOViewModelBindingTarget, mode As DRAVOLIOViewModelBindingMode) As DRAVOLIOViewModelBindingStatus
            Return BindValue(sourcePath, target, mode)
        End Function

        ''' <summary>
        ''' Registers commandId in the registry; running it invokes the view model method
        ''' executeMemberName, and canExecuteMemberName (blank: always) decides whether it can run.
        ''' </summary>
        Friend Function BindCommand(registry As DRAVOLIOCommandRegistry,
                                    commandId As String,
                                    text As String,
                                    executeMemberName As String,
                                    canExecuteMemberName As String,
                                    shortcut As DRAVOLIOCommandShortcutGesture,
                                    category As String,
                                    description As String) As DRAVOLIOViewModelBindingStatus
            ThrowIfDisposed()
            If registry Is Nothing Then
                _failedCommandBindings += 1
                Return DRAVOLIOViewModelBindingStatus.MissingCommandRegistry
            End If
            If String.IsNullOrWhiteSpace(executeMemberName) Then
                _failedCommandBindings += 1
                Return DRAVOLIOViewModelBindingStatus.MissingSourcePath
            End If

            Try
                ' The lease is added only after Register returns, so a throwing constructor or
                ' Register leaves no lease to release and is counted as a failure instead.
                Dim lease As New DRAVOLIOViewModelCommandBindingLease(registry, _source, commandId, executeMemberName, canExecuteMemberName)
                registry.Register(commandId, text, AddressOf lease.Execute, AddressOf lease.CanExecute, shortcut, category, description)
                _commandLeases.Add(lease)
                Return DRAVOLIOViewModelBindingStatus.Ready
            Catch ex As Exception
                _failedCommandBindings += 1
                Return DRAVOLIOViewModelBindingStatus.Failed
            End Try
        End Function

        ''' <summary>
        ''' Reads every ready TwoWay target and writes its value into the view model property.
        ''' Returns how many values were written. Throws ObjectDisposedException after Dispose.
        ''' </summary>
        Friend Function PushTargetValuesToSource() As Integer
            ThrowIfDisposed()
            Dim pushed As Integer = 0
            For Each binding As ValueBinding In _bindings
                ' Only Ready TwoWay bindings are pushed; failed or one-way bindings are skipped
                ' silently.
                If binding.Status <> DRAVOLIOViewModelBindingStatus.Ready OrElse binding.Mode <> DRAVOLIOViewModelBindingMode.TwoWay Then Continue For

                Dim value As Object = Nothing
                Dim failure As String = Nothing
                ' A failed read skips the binding without changing its status; the failure text is
                ' discarded.
                If Not binding.Target.TryRead(value, failure) Then Continue For

                Dim prop As PropertyInfo = FindSourceProperty(binding.SourcePath)
                If prop Is Nothing OrElse Not prop.CanWrite Then Continue For
                Try
                    ' Example: a target value "42" written to an Integer? property is converted to
                    ' Integer 42 using the current culture. A conversion that throws is caught
                    ' below.
                    prop.SetValue(_source.ViewModel, ConvertTo(value, prop.PropertyType), Nothing)
                    pushed += 1
                Catch ex As Exception
                    ' Marking it Failed makes every later push skip this binding.
                    binding.Status = DRAVOLIOViewModelBindingStatus.Failed
                End Try
            Next
            Return pushed
        End Function

        ''' <summary>
        ''' There is no disposed check here. After Dispose, the lists are empty, so the total counts
        ''' only failed command bindings.
        ''' </summary>
        Friend Function CreateSnapshot() As DRAVOLIOViewModelBindingSnapshot
            ' Example: two ready value bindings, one lease and one failed command give 4 in total
            ' and 3 ready, so ReadyForSimpleApplicationBinding is False.
            Dim ready As Integer = _bindings.Where(Function(b) b.Status = DRAVOLIOViewModelBindingStatus.Ready).Count() + _commandLeases.Count
            Return New DRAVOLIOViewModelBindingSnapshot(_source.SourceName,
                                                       _bindings.Count + _commandLeases.Count + _failedCommandBindings,
                                                       ready,
                                                       _commandLeases.Count)
        End Function

        Private Function BindValue(sourcePath As String, target As DRAVOLIOViewModelBindingTarget, mode As DRAVOLIOViewModelBindingMode) As DRAVOLIOViewModelBindingStatus
            ThrowIfDisposed()
            ' The path is trimmed and Nothing becomes empty. The binding is kept even when it is
            ' not ready, so it still counts in the snapshot.
            Dim binding As New ValueBinding With {.SourcePath = If(sourcePath, String.Empty).Trim(), .Target = target, .Mode = mode}
            binding.Status = ResolveStatus(binding)
            _bindings.Add(binding)

            If binding.Status = DRAVOLIOViewModelBindingStatus.Ready Then
                Dim failure As String = Nothing
                Try
                    ' The first value goes from source to target whatever the mode, so a TwoWay
                    ' binding starts from the view model's value.
                    Dim value As Object = FindSourceProperty(binding.SourcePath).GetValue(_source.ViewModel, Nothing)
                    ' A false TryWrite marks the binding Failed; the failure text is not kept.
                    If Not target.TryWrite(value, failure) Then binding.Status = DRAVOLIOViewModelBindingStatus.Failed
                Catch ex As Exception
                    binding.Status = DRAVOLIOViewModelBindingStatus.Failed
                End Try
            End If

            Return binding.Status
        End Function

        ''' <summary>
        ''' The order of the checks decides which status is reported: source path problems come
        ''' before target problems. Only TwoWay needs a readable target.
        ''' </summary>
        Private Function ResolveStatus(binding As ValueBinding) As DRAVOLIOViewModelBindingStatus
            If binding.SourcePath.Length = 0 Then Return DRAVOLIOViewModelBindingStatus.MissingSourcePath
            Dim prop As PropertyInfo = FindSourceProperty(binding.SourcePath)
            If prop Is Nothing OrElse Not prop.CanRead Then Return DRAVOLIOViewModelBindingStatus.MissingSourcePath
            If binding.Target Is Nothing Then Return DRAVOLIOViewModelBindingStatus.MissingTarget
            If Not binding.Target.CanWrite Then Return DRAVOLIOViewModelBindingStatus.MissingTargetWriter
            If binding.Mode = DRAVOLIOViewModelBindingMode.TwoWay AndAlso Not binding.Target.CanRead Then Return DRAVOLIOViewModelBindingStatus.MissingTargetReader
            Return DRAVOLIOViewModelBindingStatus.Ready
        End Function

        Private Function FindSourceProperty(path As String) As PropertyInfo
            If String.IsNullOrEmpty(path) Then Return Nothing
            ' The path is a single property name; a dotted path finds nothing.
            Return _source.ViewModel.GetType().GetProperty(path, SourceFlags)
        End Function

        Private Shared Function ConvertTo(value As Object, targetType As Type) As Object
            ' Nothing, or a value the property type already accepts, passes through unchanged. For
            ' a Nullable type, the value is converted to its underlying type.
            If value Is Nothing OrElse targetType.IsInstanceOfType(value) Then Return value
            Dim underlying As Type = If(Nullable.GetUnderlyingType(targetType), targetType)
            Return Convert.ChangeType(value, underlying, Globalization.CultureInfo.CurrentCulture)
        End Function

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOViewModelBinder))
        End Sub

        ''' <summary>Releases every command lease from its registry and drops all bindings.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second Dispose does nothing. Every other public method except CreateSnapshot then
            ' throws ObjectDisposedException.
            If _disposed Then Return
            _disposed = True
            ' Each lease is released from its registry before the lists are cleared.
            For Each lease In _commandLeases
                lease.Release()
            Next
            _commandLeases.Clear()
            _bindings.Clear()
        End Sub

    End Class

End Namespace
