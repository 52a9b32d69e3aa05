' Maps typography roles to DRAVOLIOTypography text styles. IsSupported accepts exactly the eight
' roles that ResolveTextStyle handles, so a caller that checks IsSupported first will not hit the
' NotSupportedException. Several roles share the Body style, so different roles do not guarantee
' different text styles.
Imports Privarex.UI.Values

Namespace Architecture

    Friend NotInheritable Class DRAVOLIOTypographyContractRegistry

        Private Sub New()
        End Sub

        ''' <summary>
        ''' This list must stay in step with the cases in ResolveTextStyle. A role added to one
        ''' Select but not the other would pass this check and then throw during resolution.
        ''' </summary>
        Friend Shared Function IsSupported(role As DRAVOLIOTypographyRole) As Boolean
            Select Case role
                Case _
                    DRAVOLIOTypographyRole.Title,
                    DRAVOLIOTypographyRole.Header,
                    DRAVOLIOTypographyRole.Body,
                    DRAVOLIOTypographyRole.Caption,
                    DRAVOLIOTypographyRole.Button,
                    DRAVOLIOTypographyRole.Code,
                    DRAVOLIOTypographyRole.Menu,
                    DRAVOLIOTypographyRole.None
                    Return True

                Case Else
                    Return False
            End Select
        End Function

        Friend Shared Function ResolveTextStyle(role As DRAVOLIOTypographyRole) As DRAVOLIOTypography.DRAVOLIOTextStyle
            Select Case role

                Case DRAVOLIOTypographyRole.Body
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Body

                Case DRAVOLIOTypographyRole.Caption
                    ' Role and style names differ here: Caption resolves to Small, and Header
                    ' resolves to TopBarTitle.
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Small

                Case DRAVOLIOTypographyRole.Button
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Button

                Case DRAVOLIOTypographyRole.Menu
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Body

                Case DRAVOLIOTypographyRole.Title
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Title

                Case DRAVOLIOTypographyRole.Header
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.TopBarTitle

                Case DRAVOLIOTypographyRole.Code
                    ' Code has no separate style and renders with Body, the same as Menu and None.
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Body

                Case DRAVOLIOTypographyRole.None
                    Return DRAVOLIOTypography.DRAVOLIOTextStyle.Body

                Case Else
                    ' This is reached only by a role value outside the eight listed, for example
                    ' an undefined integer cast to the enum.
                    Throw New NotSupportedException("Unsupported typography role: " & role.ToString())

            End Select
        End Function

    End Class

End Namespace
