Namespace Components
''' <summary>
''' Carries only the index and label of the filter to remove. Handlers receive a copy, never the
''' filter model itself.
''' </summary>
Public NotInheritable Class DRAVOLIOAppliedFilterRemoveRequestedEventArgs
    Inherits EventArgs

    Private _Index As Integer
    Private _DisplayText As String

    ''' <summary>
    ''' Initializes a new <see cref="DRAVOLIOAppliedFilterRemoveRequestedEventArgs"/> instance.
    ''' </summary>
    ''' <param name="index">Index of the applied filter being removed.</param>
    ''' <param name="displayText">Display text copied from the applied filter row.</param>
    Friend Sub New(index As Integer, displayText As String)
        ' The index is stored as given, with no range check here.
        _Index = index
        ' A null label becomes an empty string, so DisplayText never returns Nothing.
        _DisplayText = If(displayText, String.Empty)
    End Sub

    ''' <summary>
    ''' Gets the index of the applied filter being removed.
    ''' </summary>
    ''' <value>Zero-based applied-filter index snapshot; no host value is recalculated by this event.</value>
    Public ReadOnly Property Index() As Integer
        Get
            Return _Index
        End Get
    End Property

    ''' <summary>
    ''' Gets the display text copied from the applied filter row.
    ''' </summary>
    ''' <value>Safe snapshot label; no filter model object is exposed by this event.</value>
    Public ReadOnly Property DisplayText() As String
        Get
            Return _DisplayText
        End Get
    End Property

End Class
End Namespace
