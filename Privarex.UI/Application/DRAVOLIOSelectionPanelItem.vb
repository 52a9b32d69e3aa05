Namespace Application
''' <summary>
''' One choice in a selection panel: its key and text, whether it starts selected, is recommended,
''' enabled or shown, and the source object it was made from.
''' </summary>
Friend NotInheritable Class DRAVOLIOSelectionPanelItem
    Friend Property Key As String
    Friend Property Text As String
    Friend Property Selected As Boolean
    Friend Property Recommended As Boolean
    Friend Property Enabled As Boolean
    Friend Property Visible As Boolean
    Friend Property Tag As Object

    Friend Sub New(key As String, text As String, selected As Boolean, recommended As Boolean, enabled As Boolean, visible As Boolean, tag As Object)
        Me.Key = If(key, String.Empty)
        Me.Text = If(text, String.Empty)
        Me.Selected = selected
        Me.Recommended = recommended
        Me.Enabled = enabled
        Me.Visible = visible
        Me.Tag = tag
    End Sub

    ''' <summary>
    ''' The copy shares the Tag object.
    ''' </summary>
    Friend Function Clone() As DRAVOLIOSelectionPanelItem
        Return New DRAVOLIOSelectionPanelItem(Key, Text, Selected, Recommended, Enabled, Visible, Tag)
    End Function
End Class
End Namespace
