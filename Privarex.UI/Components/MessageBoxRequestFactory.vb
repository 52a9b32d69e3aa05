' Builds ready-made MessageBoxRequest objects for common dialogs by chaining
' MessageBoxRequestBuilder calls from a kind through title, message, detail, buttons and close
' button to Build. The four notice methods differ only in kind and default title, and each offers
' a single OK button. The question, delete and discard methods pick a button set from the builder.
' Only ConfirmCreateMissingIconsLibrary passes explicit results plus default and escape results;
' MessageBoxResultResolver reads those by button index before any text matching.
Imports System.Collections.Generic
Imports Privarex.UI.Theming

Namespace Components
Friend NotInheritable Class MessageBoxRequestFactory
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Title and detail are optional and follow message, so Info("Saved") alone is a complete call
    ''' titled Information.
    ''' </summary>
    Friend Shared Function Info(message As String,
                     Optional title As String = "Information",
                     Optional detail As String = "") As MessageBoxRequest
        Return MessageBoxRequestBuilder.Create(MessageBoxKind.Information) _
            .WithTitle(title) _
            .WithMessage(message) _
            .WithDetail(detail) _
            .WithButtonsOK() _
            .WithCloseButton(True) _
            .Build()
    End Function

    Friend Shared Function Success(message As String,
                        Optional title As String = "Success",
                        Optional detail As String = "") As MessageBoxRequest
        Return MessageBoxRequestBuilder.Create(MessageBoxKind.Success) _
            .WithTitle(title) _
            .WithMessage(message) _
            .WithDetail(detail) _
            .WithButtonsOK() _
            .WithCloseButton(True) _
            .Build()
    End Function

    Friend Shared Function Warning(message As String,
                        Optional title As String = "Warning",
                        Optional detail As String = "") As MessageBoxRequest
        Return MessageBoxRequestBuilder.Create(MessageBoxKind.Warning) _
            .WithTitle(title) _
            .WithMessage(message) _
            .WithDetail(detail) _
            .WithButtonsOK() _
            .WithCloseButton(True) _
            .Build()
    End Function

    Friend Shared Function [Error](message As String,
                    Optional title As String = "Error",
                    Optional detail As String = "") As MessageBoxRequest
        Return MessageBoxRequestBuilder.Create(MessageBoxKind.Error) _
            .WithTitle(title) _
            .WithMessage(message) _
            .WithDetail(detail) _
            .WithButtonsOK() _
            .WithCloseButton(True) _
            .Build()
    End Function

    ''' <summary>
    ''' Unlike the notice methods, title here is the first and required parameter, so positional
    ''' calls must pass title before message.
    ''' </summary>
    Friend Shared Function Question(title As String,
                         message As String,
                         Optional detail As String = "") As MessageBoxRequest
        Return MessageBoxRequestBuilder.Create(MessageBoxKind.Question) _
            .WithTitle(title) _
            .WithMessage(message) _
            .WithDetail(detail) _
            .WithButtonsYesNo() _
            .WithCloseButton(True) _
            .Build()
    End Function

    ''' <summary>
    ''' Same as Question but adds a third Cancel button; the kind is still Question.
    ''' </summary>
    Friend Shared Function QuestionYesNoCancel(title As String,
                    message As String,
                    Optional detail As String = "") As MessageBoxRequest
        Return MessageBoxRequestBuilder.Create(MessageBoxKind.Question) _
            .WithTitle(title) _
            .WithMessage(message) _
            .WithDetail(detail) _
            .WithButtonsYesNoCancel() _
            .WithCloseButton(True) _
            .Build()
    End Function

    Friend Shared Function ConfirmDelete(itemName As String) As MessageBoxRequest
        ' A null, empty or whitespace-only name collapses to "this item"; otherwise the
        ' surrounding spaces are trimmed, so "  Report.txt " yields "Are you sure you want to
        ' delete Report.txt?".
        Dim safe = If(itemName, String.Empty).Trim()
        If safe.Length = 0 Then safe = "this item"

        ' Uses the Delete kind with a Delete/Cancel pair; when no explicit result is stored for a
        ' button, MessageBoxResultResolver maps the text Delete to OK.
        Return MessageBoxRequestBuilder.Create(MessageBoxKind.Delete) _
            .WithTitle("Delete item") _
            .WithMessage($"Are you sure you want to delete {safe}?") _
            .WithDetail("This action cannot be undone.") _
            .WithDeleteCancel() _
            .WithCloseButton(True) _
            .Build()
    End Function

    Friend Shared Function ConfirmDiscardChanges() As MessageBoxRequest
        ' Uses the Warning kind with Yes/No/Cancel, so the caller gets three distinct answers
        ' rather than a plain confirm.
        Return MessageBoxRequestBuilder.Create(MessageBoxKind.Warning) _
            .WithTitle("Discard changes") _
            .WithMessage("You have unsaved changes.") _
            .WithDetail("If you continue, your changes will be lost.") _
            .WithButtonsYesNoCancel() _
            .WithCloseButton(True) _
            .Build()
    End Function

    ''' <summary>
    ''' The results line up with the buttons by index: Accept at 0 gives OK and Cancel at 1 gives
    ''' Cancel. That keeps the mapping fixed even if the labels change. The default result is OK and
    ''' the escape result is Cancel.
    ''' </summary>
    Friend Shared Function ConfirmCreateMissingIconsLibrary() As MessageBoxRequest
        ' Choosing Accept signals the caller that library creation may take a long time.
        Return MessageBoxRequestBuilder.Create(MessageBoxKind.Warning) _
            .WithTitle("Icons library not found") _
            .WithMessage("The icons library file was not found.") _
            .WithDetail("The application can create it now, but this may take some time. Choose Accept to continue or Cancel to close the application.") _
            .WithButtonsAndResults(
                New List(Of DRAVOLIOButtonSpec)(
                    {New DRAVOLIOButtonSpec("Accept", DRAVOLIOButtonPersonality.Tal, DRAVOLIOButtonIntent.Primary, True, False, True),
                     New DRAVOLIOButtonSpec("Cancel", DRAVOLIOButtonPersonality.Tal, DRAVOLIOButtonIntent.Subtle, False, False, True)}),
                New List(Of MessageBoxResult)({MessageBoxResult.OK, MessageBoxResult.Cancel}) _
            ) _
            .WithDefaultResult(MessageBoxResult.OK) _
            .WithEscapeResult(MessageBoxResult.Cancel) _
            .WithCloseButton(True) _
            .Build()
    End Function
End Class
End Namespace
