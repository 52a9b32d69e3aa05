Imports Privarex.UI.Theming

Namespace Components
''' <summary>
''' Everything a message box shows and how it answers: texts, buttons with the result each one
''' gives, the results for Enter and Escape, the optional checkbox and company icon. The message
''' box content fills in whatever is left unset when it opens.
''' </summary>
Friend NotInheritable Class MessageBoxRequest
    Friend Property Kind As MessageBoxKind = MessageBoxKind.Information
    Friend Property Title As String = String.Empty
    Friend Property Message As String = String.Empty
    Friend Property Detail As String = String.Empty

    ''' <summary>
    ''' ButtonResults pairs with Buttons by index; a list of another length is rebuilt from the
    ''' button texts.
    ''' </summary>
    Friend Property Buttons As IReadOnlyList(Of DRAVOLIOButtonSpec)
    Friend Property ButtonResults As IReadOnlyList(Of MessageBoxResult)
    Friend Property DefaultResult As MessageBoxResult = MessageBoxResult.None
    Friend Property EscapeResult As MessageBoxResult = MessageBoxResult.None

    Friend Property AllowCloseButton As Boolean
    Friend Property AllowBackdropDismiss As Boolean

    Friend Property ShowCheckBox As Boolean
    Friend Property CheckBoxText As String = String.Empty
    Friend Property CheckBoxChecked As Boolean

    Friend Property CompanyIcon As MessageBoxCompanyIconSpec
    Friend Property MetricsOverride As MessageBoxMetrics
End Class
End Namespace
