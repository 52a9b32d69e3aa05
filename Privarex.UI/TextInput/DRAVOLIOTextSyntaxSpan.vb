Imports SkiaSharp

Namespace TextInput
    ''' <summary>
    ''' A run of text drawn in its own colour by the syntax highlighting renderers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextSyntaxSpan
        Friend Sub New(start As Integer, length As Integer, color As SKColor)
            Me.Start = Math.Max(0, start)
            Me.Length = Math.Max(0, length)
            Me.Color = color
        End Sub

        Friend ReadOnly Property Start As Integer
        Friend ReadOnly Property Length As Integer
        Friend ReadOnly Property Color As SKColor
    End Class
End Namespace
