Namespace CommandActions

    ''' <summary>
    ''' One registered command: id (trimmed, required), text, handlers, optional shortcut, category
    ''' and description. A command without a CanExecute handler can always run.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandDefinition

        ''' <summary>
        ''' The handlers are kept private so that WithShortcut can pass them on unchanged to the new
        ''' instance.
        ''' </summary>
        Private ReadOnly _execute As Action(Of DRAVOLIOCommandExecutionContext)
        Private ReadOnly _canExecute As Func(Of DRAVOLIOCommandExecutionContext, Boolean)

        Friend ReadOnly Property CommandId As String
        Friend ReadOnly Property Text As String
        Friend ReadOnly Property Shortcut As DRAVOLIOCommandShortcutGesture
        Friend ReadOnly Property Category As String
        Friend ReadOnly Property Description As String

        Friend Sub New(commandId As String,
                       text As String,
                       execute As Action(Of DRAVOLIOCommandExecutionContext),
                       canExecute As Func(Of DRAVOLIOCommandExecutionContext, Boolean),
                       shortcut As DRAVOLIOCommandShortcutGesture,
                       category As String,
                       description As String)
            Dim id = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            ' The id is checked after normalizing, so a blank or whitespace id throws here rather
            ' than entering the registry.
            If id.Length = 0 Then Throw New ArgumentException("Command id is required.", NameOf(commandId))
            If execute Is Nothing Then Throw New ArgumentNullException(NameOf(execute))
            Me.CommandId = id
            ' A blank text falls back to the id, so every command has a non-empty label.
            Me.Text = If(String.IsNullOrWhiteSpace(text), id, text)
            _execute = execute
            _canExecute = canExecute
            ' A null shortcut becomes Empty, so HasShortcut and ToCatalogEntry can read Shortcut
            ' without a null check.
            Me.Shortcut = If(shortcut, DRAVOLIOCommandShortcutGesture.Empty)
            Me.Category = If(category, String.Empty)
            Me.Description = If(description, String.Empty)
        End Sub

        Friend ReadOnly Property HasShortcut As Boolean
            Get
                Return Not Shortcut.IsEmpty
            End Get
        End Property

        Friend Function CanExecute(context As DRAVOLIOCommandExecutionContext) As Boolean
            ' Without a CanExecute handler the command is always enabled.
            If _canExecute Is Nothing Then Return True
            Return _canExecute(context)
        End Function

        Friend Sub Execute(context As DRAVOLIOCommandExecutionContext)
            ' Execute does not call CanExecute itself, so the caller decides whether to check
            ' first.
            _execute(context)
        End Sub

        Friend Function WithShortcut(shortcut As DRAVOLIOCommandShortcutGesture) As DRAVOLIOCommandDefinition
            ' A new definition is returned and the constructor checks run again; the original
            ' stays unchanged, and passing Nothing gives a definition without a shortcut.
            Return New DRAVOLIOCommandDefinition(CommandId, Text, _execute, _canExecute, shortcut, Category, Description)
        End Function

        Friend Function ToCatalogEntry() As DRAVOLIOCommandCatalogEntry
            ' The shortcut text is empty when there is no shortcut, and the last flag records
            ' whether a CanExecute handler was supplied.
            Return New DRAVOLIOCommandCatalogEntry(CommandId, Text, Category, Description,
                                                  If(HasShortcut, Shortcut.DisplayText, String.Empty),
                                                  True, _canExecute IsNot Nothing)
        End Function

    End Class

End Namespace
