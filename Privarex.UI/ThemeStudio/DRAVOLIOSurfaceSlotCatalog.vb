Imports Privarex.UI.Rendering

Namespace ThemeStudio

    ''' <summary>
    ''' The surface slots a designer can style, with their display names and the surface role each
    ''' slot belongs to.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceSlotCatalog

        Private Sub New()
        End Sub

        ''' <summary>Every slot except Unknown, in enum order.</summary>
        Friend Shared Function KnownSlots() As IReadOnlyList(Of DRAVOLIOSurfaceSlot)
            Return [Enum].GetValues(GetType(DRAVOLIOSurfaceSlot)).Cast(Of DRAVOLIOSurfaceSlot)().
                Where(Function(s) s <> DRAVOLIOSurfaceSlot.Unknown).ToList().AsReadOnly()
        End Function

        ''' <summary>
        ''' Header, toolbar, chrome and footer belong to application chrome; overlay and floating
        ''' slots to popups; items, badges and separators to controls; the others to the panel
        ''' shell. Unknown or undefined slots give the fallback.
        ''' </summary>
        Friend Shared Function ResolveRole(slot As DRAVOLIOSurfaceSlot, fallback As DRAVOLIOSurfaceRole) As DRAVOLIOSurfaceRole
            Select Case slot
                Case DRAVOLIOSurfaceSlot.Header, DRAVOLIOSurfaceSlot.Toolbar, DRAVOLIOSurfaceSlot.Chrome, DRAVOLIOSurfaceSlot.Footer
                    Return DRAVOLIOSurfaceRole.ApplicationChrome
                Case DRAVOLIOSurfaceSlot.Overlay, DRAVOLIOSurfaceSlot.Floating
                    Return DRAVOLIOSurfaceRole.Popup
                Case DRAVOLIOSurfaceSlot.Item, DRAVOLIOSurfaceSlot.SelectedItem, DRAVOLIOSurfaceSlot.Badge, DRAVOLIOSurfaceSlot.Separator
                    Return DRAVOLIOSurfaceRole.Control
                Case DRAVOLIOSurfaceSlot.Root, DRAVOLIOSurfaceSlot.Background, DRAVOLIOSurfaceSlot.Body,
                     DRAVOLIOSurfaceSlot.Content, DRAVOLIOSurfaceSlot.Viewport
                    Return DRAVOLIOSurfaceRole.PanelShell
                Case Else
                    Return fallback
            End Select
        End Function

        ''' <summary>
        ''' The slot name split into words ("SelectedItem" gives "Selected item"); an undefined
        ''' value gives its number.
        ''' </summary>
        Friend Shared Function DisplayName(slot As DRAVOLIOSurfaceSlot) As String
            Dim name As String = slot.ToString()
            Dim sb As New System.Text.StringBuilder()
            For i As Integer = 0 To name.Length - 1
                Dim ch As Char = name(i)
                If i > 0 AndAlso Char.IsUpper(ch) Then
                    sb.Append(" "c).Append(Char.ToLowerInvariant(ch))
                Else
                    sb.Append(ch)
                End If
            Next
            Return sb.ToString()
        End Function

    End Class

End Namespace
