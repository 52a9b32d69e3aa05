' Builds preconfigured DRAVOLIOLabel instances for recurring page text: section, settings, details
' and empty-state text. Each public shared function picks a fixed combination of label variant,
' text role, horizontal alignment and wrapping, then passes it to the private CreateLabel.
' CreateLabel constructs the label and applies every setting in one initializer. No state is kept
' between calls, so the functions can be called in any order, and each call returns a new label.
' Vertical alignment is Center in every recipe.
Imports Privarex.UI.Controls

Namespace Composition
    ''' <summary>
    ''' Several recipes resolve to identical settings. For example, CreateSectionTitle,
    ''' CreateSettingsTitle and CreateDetailsTitle all give Heading, Primary and Left, so editing
    ''' one recipe leaves the others unchanged.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPageLabelRecipeFactory
        ''' <summary>
        ''' Private, so the class serves only as a holder for its shared functions and cannot be
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Heading variant in the Primary role, left aligned. It stays single line because the
        ''' optional multiLine and wordWrap flags keep their False defaults.
        ''' </summary>
        Friend Shared Function CreateSectionTitle(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Heading,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        ''' <summary>
        ''' Body variant in the Secondary role, unwrapped, giving a quieter line under a Heading
        ''' title.
        ''' </summary>
        Friend Shared Function CreateSectionDescription(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Secondary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        Friend Shared Function CreateFormFieldLabel(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        Friend Shared Function CreateSettingsTitle(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Heading,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        Friend Shared Function CreateSettingsDescription(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Secondary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        ''' <summary>
        ''' Same settings as CreateFormFieldLabel: Body, Primary, left aligned and unwrapped.
        ''' </summary>
        Friend Shared Function CreateSettingsRowLabel(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        Friend Shared Function CreateSettingsRowDescription(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Secondary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        Friend Shared Function CreateDetailsTitle(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Heading,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        Friend Shared Function CreateDetailsDescription(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Secondary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        ''' <summary>
        ''' Unlike CreateSettingsRowLabel, which uses Primary, a details row label uses the
        ''' Secondary role. It pairs with CreateDetailsValue, which uses Primary.
        ''' </summary>
        Friend Shared Function CreateDetailsRowLabel(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Secondary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        ''' <summary>
        ''' This is the only recipe that combines Body and Primary with multiLine and wordWrap both
        ''' True, so a long value can span several lines.
        ''' </summary>
        Friend Shared Function CreateDetailsValue(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center,
                multiLine:=True,
                wordWrap:=True)
        End Function

        ''' <summary>
        ''' This is the only recipe that uses the Caption variant and the Muted role, and it also
        ''' enables wrapping.
        ''' </summary>
        Friend Shared Function CreateDetailsRowDescription(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Caption,
                DRAVOLIOLabelTextRole.Muted,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center,
                multiLine:=True,
                wordWrap:=True)
        End Function

        ''' <summary>
        ''' The empty-state recipes are the only ones centered horizontally, and both turn on
        ''' multiLine and wordWrap.
        ''' </summary>
        Friend Shared Function CreateEmptyStateTitle(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Heading,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Center,
                DRAVOLIOVerticalAlignment.Center,
                multiLine:=True,
                wordWrap:=True)
        End Function

        Friend Shared Function CreateEmptyStateMessage(ByVal text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Secondary,
                DRAVOLIOHorizontalAlignment.Center,
                DRAVOLIOVerticalAlignment.Center,
                multiLine:=True,
                wordWrap:=True)
        End Function

        ''' <summary>
        ''' Every public recipe funnels through this function. The two optional flags default to
        ''' False, so a recipe that omits them gets a single-line, unwrapped label.
        ''' </summary>
        Private Shared Function CreateLabel(
                                            ByVal text As String,
                                            ByVal labelVariant As DRAVOLIOLabelVariant,
                                            ByVal role As DRAVOLIOLabelTextRole,
                                            ByVal horizontalAlignment As DRAVOLIOHorizontalAlignment,
                                            ByVal verticalAlignment As DRAVOLIOVerticalAlignment,
                                            Optional ByVal multiLine As Boolean = False,
                                            Optional ByVal wordWrap As Boolean = False) As DRAVOLIOLabel
            ' A Nothing text is replaced with String.Empty before it reaches the constructor. For
            ' example, CreateEmptyStateMessage(Nothing) yields an empty Body, Secondary label
            ' centered both ways, with wrapping on. CompositionLifetimeOwnedInternal is set True
            ' on every label built here.
            Return New DRAVOLIOLabel(If(text, String.Empty)) With {
                .LabelVariant = labelVariant,
                .TextRole = role,
                .HorizontalAlignment = horizontalAlignment,
                .VerticalAlignment = verticalAlignment,
                .MultiLine = multiLine,
                .WordWrap = wordWrap,
               .CompositionLifetimeOwnedInternal = True
           }
        End Function
    End Class
End Namespace
