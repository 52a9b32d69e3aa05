' Turns a clicked button into a MessageBoxResult in three steps. An explicit ButtonResults entry
' at the button's index wins; otherwise the button text is matched; otherwise the default-flag and
' first-position fallbacks apply.
Namespace Components
Friend NotInheritable Class MessageBoxResultResolver
    Private Sub New()
    End Sub

    Friend Shared Function Resolve(request As MessageBoxRequest, spec As DRAVOLIOButtonSpec, buttonIndex As Integer) As MessageBoxResult
        ' A null request, a null list, an out-of-range index or a None entry all fall through to
        ' text matching.
        If request IsNot Nothing AndAlso request.ButtonResults IsNot Nothing Then
            If buttonIndex >= 0 AndAlso buttonIndex < request.ButtonResults.Count Then
                Dim explicitResult = request.ButtonResults(buttonIndex)
                If explicitResult <> MessageBoxResult.None Then Return explicitResult
            End If
        End If

        If spec Is Nothing Then Return MessageBoxResult.None

        ' The text is trimmed and upper-cased invariantly, so " ok " and "Ok" both match OK.
        Dim text = (If(spec.Text, String.Empty)).Trim().ToUpperInvariant()

        Select Case text
            Case "OK" : Return MessageBoxResult.OK
            Case "ACCEPT" : Return MessageBoxResult.OK
            Case "CANCEL" : Return MessageBoxResult.Cancel
            Case "YES" : Return MessageBoxResult.Yes
            Case "NO" : Return MessageBoxResult.No
            Case "RETRY" : Return MessageBoxResult.Retry
            Case "ABORT" : Return MessageBoxResult.Abort
            Case "IGNORE" : Return MessageBoxResult.Ignore
            Case "CLOSE" : Return MessageBoxResult.Close
            Case "DELETE" : Return MessageBoxResult.OK
        End Select

        ' Unmatched text, for example "Save", still gives OK when the button is the default or
        ' sits at index 0; otherwise the result is None.
        If spec.IsDefault Then Return MessageBoxResult.OK
        If buttonIndex = 0 Then Return MessageBoxResult.OK
        Return MessageBoxResult.None
    End Function
End Class
End Namespace
