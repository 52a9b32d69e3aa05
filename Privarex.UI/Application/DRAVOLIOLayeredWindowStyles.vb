Namespace Application

    ' EX style constants applied to the layered child form via Form.CreateParams.
    ' WS_EX_LAYERED: hosts the form's pixels inside a UpdateLayeredWindow bitmap.
    ' WS_EX_TOOLWINDOW: hides taskbar/alt-tab presence — child of ManagerForm so
    ' a separate taskbar button would be redundant per Q5 outcome (no extra entry).
    Friend NotInheritable Class DRAVOLIOLayeredWindowStyles

        Friend Const WS_EX_LAYERED As Integer = &H80000
        Friend Const WS_EX_TOOLWINDOW As Integer = &H80

        ''' <summary>
        ''' Private constructor so the class is never instantiated; it only carries constants.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

End Namespace
