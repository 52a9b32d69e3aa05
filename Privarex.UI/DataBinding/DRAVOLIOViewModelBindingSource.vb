Imports System.Reflection
Imports Privarex.UI.CommandActions

Namespace DataBinding
''' <summary>
''' Wraps one view model and reaches its command members by name through reflection. Looked-up
''' members are cached per name, so repeated commands do not search the type again.
''' </summary>
Friend NotInheritable Class DRAVOLIOViewModelBindingSource
    Private Const MemberFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    Private ReadOnly _members As New Dictionary(Of String, MemberInfo)(StringComparer.Ordinal)

    Friend Sub New(viewModel As Object, sourceName As String)
        If viewModel Is Nothing Then Throw New ArgumentNullException(NameOf(viewModel))
        Me.ViewModel = viewModel
        Me.SourceName = (If(sourceName, String.Empty)).Trim()
    End Sub

    Friend ReadOnly Property ViewModel As Object

    Friend ReadOnly Property SourceName As String

    ''' <summary>
    ''' A blank member name means the command can always run. Otherwise the named Boolean method
    ''' (taking the context or nothing) or Boolean property decides; a missing member or one that
    ''' throws reports False.
    ''' </summary>
    Friend Function EvaluateCanExecute(memberName As String, context As DRAVOLIOCommandExecutionContext) As Boolean
        Dim name As String = (If(memberName, String.Empty)).Trim()
        If name.Length = 0 Then Return True

        Try
            Dim member As MemberInfo = ResolveMember(name)
            Dim method As MethodInfo = TryCast(member, MethodInfo)
            If method IsNot Nothing AndAlso method.ReturnType Is GetType(Boolean) Then
                Return CBool(method.Invoke(ViewModel, BuildArguments(method, context)))
            End If
            Dim prop As PropertyInfo = TryCast(member, PropertyInfo)
            If prop IsNot Nothing AndAlso prop.PropertyType Is GetType(Boolean) Then
                Return CBool(prop.GetValue(ViewModel, Nothing))
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Invokes the named method, passing the context when it takes one parameter. Returns False
    ''' with the reason in diagnostics when the member is missing or throws.
    ''' </summary>
    Friend Function TryInvokeCommandAction(memberName As String, context As DRAVOLIOCommandExecutionContext, ByRef diagnostics As String) As Boolean
        diagnostics = String.Empty
        Dim name As String = (If(memberName, String.Empty)).Trim()
        Dim method As MethodInfo = If(name.Length = 0, Nothing, TryCast(ResolveMember(name), MethodInfo))
        If method Is Nothing Then
            diagnostics = "ViewModel '" & SourceName & "' has no command method '" & name & "'."
            Return False
        End If

        Try
            method.Invoke(ViewModel, BuildArguments(method, context))
            Return True
        Catch ex As TargetInvocationException
            diagnostics = If(ex.InnerException, ex).Message
            Return False
        Catch ex As Exception
            diagnostics = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A method with no parameters, or one whose single parameter accepts the context, is
    ''' preferred to a Boolean property of the same name.
    ''' </summary>
    Private Function ResolveMember(name As String) As MemberInfo
        SyncLock _members
            Dim cached As MemberInfo = Nothing
            If _members.TryGetValue(name, cached) Then Return cached

            Dim found As MemberInfo = Nothing
            For Each method As MethodInfo In ViewModel.GetType().GetMethods(MemberFlags)
                If Not String.Equals(method.Name, name, StringComparison.Ordinal) Then Continue For
                Dim parameters As ParameterInfo() = method.GetParameters()
                If parameters.Length = 0 OrElse
                   (parameters.Length = 1 AndAlso parameters(0).ParameterType.IsAssignableFrom(GetType(DRAVOLIOCommandExecutionContext))) Then
                    found = method
                    Exit For
                End If
            Next
            If found Is Nothing Then found = ViewModel.GetType().GetProperty(name, MemberFlags)

            _members(name) = found
            Return found
        End SyncLock
    End Function

    Private Shared Function BuildArguments(method As MethodInfo, context As DRAVOLIOCommandExecutionContext) As Object()
        If method.GetParameters().Length = 0 Then Return Array.Empty(Of Object)()
        Return New Object() {context}
    End Function
End Class
End Namespace
