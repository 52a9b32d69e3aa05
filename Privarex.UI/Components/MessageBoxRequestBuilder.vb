Imports Privarex.UI.Theming

Namespace Components
''' <summary>
''' Fluent construction of a MessageBoxRequest. Build hands out a new request each time, so one
''' builder can produce several independent requests.
''' </summary>
Friend NotInheritable Class MessageBoxRequestBuilder
    ''' <summary>
    ''' The kind is fixed by Create and has no setter.
    ''' </summary>
    Private ReadOnly _kind As MessageBoxKind
    ''' <summary>
    ''' With* methods turn Nothing into an empty string, so Build never hands out null texts.
    ''' </summary>
    Private _title As String = String.Empty
    Private _message As String = String.Empty
    Private _detail As String = String.Empty
    ''' <summary>
    ''' The buttons stay Nothing until a preset or WithButtonsAndResults sets them, and Build passes
    ''' that Nothing through.
    ''' </summary>
    Private _buttons As IReadOnlyList(Of DRAVOLIOButtonSpec)
    ''' <summary>
    ''' A preset resets this to Nothing. The request then rebuilds the results from the button
    ''' texts.
    ''' </summary>
    Private _results As IReadOnlyList(Of MessageBoxResult)
    Private _defaultResult As MessageBoxResult = MessageBoxResult.None
    Private _escapeResult As MessageBoxResult = MessageBoxResult.None
    Private _allowCloseButton As Boolean

    ''' <summary>
    ''' The constructor is private, so instances are made only through Create.
    ''' </summary>
    Private Sub New(kind As MessageBoxKind)
        _kind = kind
    End Sub

    Friend Shared Function Create(kind As MessageBoxKind) As MessageBoxRequestBuilder
        Return New MessageBoxRequestBuilder(kind)
    End Function

    Friend Function WithTitle(title As String) As MessageBoxRequestBuilder
        _title = If(title, String.Empty)
        Return Me
    End Function

    Friend Function WithMessage(message As String) As MessageBoxRequestBuilder
        _message = If(message, String.Empty)
        Return Me
    End Function

    Friend Function WithDetail(detail As String) As MessageBoxRequestBuilder
        _detail = If(detail, String.Empty)
        Return Me
    End Function

    ''' <summary>
    ''' Each preset call replaces the buttons and drops any explicit results, so the last button
    ''' call wins.
    ''' </summary>
    Friend Function WithButtonsOK() As MessageBoxRequestBuilder
        Return WithPreset(MessageBoxPresets.OK())
    End Function

    Friend Function WithButtonsOKCancel() As MessageBoxRequestBuilder
        Return WithPreset(MessageBoxPresets.OKCancel())
    End Function

    Friend Function WithButtonsYesNo() As MessageBoxRequestBuilder
        Return WithPreset(MessageBoxPresets.YesNo())
    End Function

    Friend Function WithButtonsYesNoCancel() As MessageBoxRequestBuilder
        Return WithPreset(MessageBoxPresets.YesNoCancel())
    End Function

    Friend Function WithDeleteCancel() As MessageBoxRequestBuilder
        Return WithPreset(MessageBoxPresets.DeleteCancel())
    End Function

    ''' <summary>
    ''' Results pair with buttons by index; the two lists are copied.
    ''' </summary>
    Friend Function WithButtonsAndResults(buttons As IEnumerable(Of DRAVOLIOButtonSpec),
                                          results As IEnumerable(Of MessageBoxResult)) As MessageBoxRequestBuilder
        ' Both inputs are copied, so later changes to the caller's collections do not reach the
        ' builder. Lengths are not compared here.
        _buttons = If(buttons Is Nothing, Nothing, New List(Of DRAVOLIOButtonSpec)(buttons))
        _results = If(results Is Nothing, Nothing, New List(Of MessageBoxResult)(results))
        Return Me
    End Function

    Friend Function WithDefaultResult(result As MessageBoxResult) As MessageBoxRequestBuilder
        ' The result given when Enter is pressed.
        _defaultResult = result
        Return Me
    End Function

    Friend Function WithEscapeResult(result As MessageBoxResult) As MessageBoxRequestBuilder
        ' The result given when Escape is pressed.
        _escapeResult = result
        Return Me
    End Function

    Friend Function WithCloseButton(allow As Boolean) As MessageBoxRequestBuilder
        _allowCloseButton = allow
        Return Me
    End Function

    Friend Function Build() As MessageBoxRequest
        ' The lists are copied again on each Build, so requests made by the same builder never
        ' share a list instance.
        Return New MessageBoxRequest() With {
            .Kind = _kind,
            .Title = _title,
            .Message = _message,
            .Detail = _detail,
            .Buttons = If(_buttons Is Nothing, Nothing, New List(Of DRAVOLIOButtonSpec)(_buttons)),
            .ButtonResults = If(_results Is Nothing, Nothing, New List(Of MessageBoxResult)(_results)),
            .DefaultResult = _defaultResult,
            .EscapeResult = _escapeResult,
            .AllowCloseButton = _allowCloseButton
        }
    End Function

    ''' <summary>
    ''' A preset replaces any earlier buttons and drops their explicit results.
    ''' </summary>
    Private Function WithPreset(buttons As IReadOnlyList(Of DRAVOLIOButtonSpec)) As MessageBoxRequestBuilder
        ' The preset list is stored as given; Build copies it later.
        _buttons = buttons
        ' Results set earlier by WithButtonsAndResults are dropped, because they would no longer
        ' pair with the new buttons by index.
        _results = Nothing
        Return Me
    End Function
End Class
End Namespace
