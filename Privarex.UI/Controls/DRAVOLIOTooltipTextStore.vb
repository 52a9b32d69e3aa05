Imports Privarex.UI.Diagnostics

Namespace Controls
    ''' <summary>
    ''' Holds static tooltip text plus an optional provider callback; the provider takes precedence.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipTextStore
        ''' <summary>
        ''' Queried on every ResolveText call; while it is Nothing, only the static text is
        ''' returned.
        ''' </summary>
        Private _provider As DRAVOLIOTooltip.TooltipTextProvider = Nothing
        ''' <summary>
        ''' Kept in normalized form, so the fallback in ResolveText normalizes it a second time.
        ''' </summary>
        Private _staticText As String = String.Empty

        Friend Sub SetStaticText(text As String)
            _staticText = Normalize(text)
        End Sub

        Friend Sub AttachProvider(provider As DRAVOLIOTooltip.TooltipTextProvider)
            _provider = provider
        End Sub

        ''' <summary>
        ''' Unlike Clear, this leaves the static text in place as the fallback.
        ''' </summary>
        Friend Sub ClearProvider()
            _provider = Nothing
        End Sub

        Friend Sub Clear()
            _provider = Nothing
            _staticText = String.Empty
        End Sub

        Friend Function ResolveText() As String
            Dim resolved = String.Empty
            If _provider IsNot Nothing Then
                Try
                    resolved = _provider()
                Catch ex As Exception
                    ' Once the silencer returns, the result is reset to empty, so a failing
                    ' provider shows the static text instead.
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOTooltipTextStore.ResolveText.Provider", "ResolveText")
                    resolved = String.Empty
                End Try
            End If

            ' Blank provider output also falls back to the static text, and both paths are
            ' normalized.
            If String.IsNullOrWhiteSpace(resolved) Then
                resolved = _staticText
            End If
            Return Normalize(resolved)
        End Function

        ''' <summary>
        ''' Shared by the setter and the resolver so both paths apply the same visual policy rules.
        ''' </summary>
        Private Shared Function Normalize(text As String) As String
            Return DRAVOLIOTooltipVisualPolicy.NormalizeText(text)
        End Function
    End Class
End Namespace
