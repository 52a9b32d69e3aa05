Namespace Motion

''' <summary>
''' Named motion tokens drawn from the token catalog.
''' </summary>
Friend NotInheritable Class DRAVOLIOMotion

    ''' <summary>
    ''' The menu button closes with the same morph token it opens with.
    ''' </summary>
    Friend Shared ReadOnly MenuButtonMorphCloseMotion As DRAVOLIOMotionToken =
        DRAVOLIOMotionTokenCatalog.GetToken(DRAVOLIOMotionTokenId.MenuButtonMorph)

    Private Sub New()
    End Sub

End Class

End Namespace
