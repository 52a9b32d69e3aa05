Imports Privarex.UI.FileSystem

Namespace Components
''' <summary>
''' Provides data for an event that reports the <see cref="DRAVOLIOFilePickerResult"/> of a closed file picker dialog.
''' </summary>
Public NotInheritable Class DRAVOLIOFilePickerResultEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Gets the result details of the file picker after the 
    ''' dialog instance is closed.
    ''' </summary>
    Public ReadOnly Property Result As DRAVOLIOFilePickerResult

    ''' <summary>
    ''' Creates a new instance of <see cref="DRAVOLIOFilePickerResultEventArgs"/> 
    ''' that holds the specified <see cref="DRAVOLIOFilePickerResult"/> instance.
    ''' </summary>
    Friend Sub New(ByVal result As DRAVOLIOFilePickerResult)
        ' Rejecting Nothing here means event handlers can read Result without a null check.
        If result Is Nothing Then
            Throw New ArgumentNullException(NameOf(result))
        End If

        ' The read-only property's backing field is set only here, so Result never changes after
        ' construction.
        Me._Result = result
    End Sub

End Class
End Namespace
