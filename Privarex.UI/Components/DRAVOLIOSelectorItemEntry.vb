' Validates and normalizes one selector entry at construction: id and label are trimmed and must
' be non-empty, and a negative count becomes zero.
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Immutable data record for a single item inside <see cref="SelectorDropdown"/>
    ''' and <see cref="Internal.SelectorItem.SelectorItem"/>.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSelectorItemEntry

        ''' <summary>
        ''' Stored trimmed; uniqueness is not checked here, but SelectorItem rejects ids that repeat
        ''' when case is ignored.
        ''' </summary>
        Public ReadOnly Property Id As String
        Public ReadOnly Property Label As String
        Public ReadOnly Property Count As Integer
        Public ReadOnly Property Glyph As DRAVOLIOSelectorItemGlyphKind
        Public ReadOnly Property Accent As SKColor
        Public ReadOnly Property Tag As Object

        Public Sub New(id As String,
                       label As String,
                       count As Integer,
                       glyph As DRAVOLIOSelectorItemGlyphKind,
                       accent As SKColor,
                       Optional tag As Object = Nothing)
            ' Null is treated as empty, so a null or whitespace-only id trims to length 0 and is
            ' rejected below.
            Dim resolvedId = (If(id, String.Empty)).Trim()
            Dim resolvedLabel = (If(label, String.Empty)).Trim()

            If resolvedId.Length = 0 Then
                Throw New ArgumentException("Selector item id cannot be empty.", NameOf(id))
            End If
            If resolvedLabel.Length = 0 Then
                Throw New ArgumentException("Selector item label cannot be empty.", NameOf(label))
            End If

            Me.Id = resolvedId
            Me.Label = resolvedLabel
            ' A negative count, for example -3, is stored as 0, while 5 stays 5.
            Me.Count = Math.Max(0, count)
            Me.Glyph = glyph
            Me.Accent = accent
            Me.Tag = tag
        End Sub

    End Class

End Namespace
