' A tab entry holding display text, a key and an enabled flag, with fluent methods that change the
' entry and return the same instance.
Namespace Controls
Public NotInheritable Class DRAVOLIOTabItem

    ''' <summary>
    ''' Null text or key is stored as an empty string. The With methods apply the same rule, but the
    ''' auto-properties accept null when set directly.
    ''' </summary>
    Public Sub New(text As String, Optional key As String = "", Optional enabled As Boolean = True)
        Me.Text = If(text Is Nothing, String.Empty, text)
        Me.Key = If(key Is Nothing, String.Empty, key)
        Me.Enabled = enabled
    End Sub

    Public Property Text As String
    Public Property Key As String
    Public Property Enabled As Boolean = True

    Public Shared Function Create(text As String, Optional key As String = "", Optional enabled As Boolean = True) As DRAVOLIOTabItem
        Return New DRAVOLIOTabItem(text, key, enabled)
    End Function

    Public Function WithText(text As String) As DRAVOLIOTabItem
        Me.Text = If(text Is Nothing, String.Empty, text)
        Return Me
    End Function

    Public Function WithKey(key As String) As DRAVOLIOTabItem
        Me.Key = If(key Is Nothing, String.Empty, key)
        Return Me
    End Function

    Public Function EnabledItem(Optional value As Boolean = True) As DRAVOLIOTabItem
        Me.Enabled = value
        Return Me
    End Function

    Public Function DisabledItem() As DRAVOLIOTabItem
        Me.Enabled = False
        Return Me
    End Function

End Class
End Namespace
