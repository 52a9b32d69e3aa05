Namespace Motion

''' <summary>
''' Built-in semantic motion tokens used by runtime motion players.
''' </summary>
Friend NotInheritable Class DRAVOLIOMotionTokenCatalog

    ''' <summary>
    ''' Built once when the type initializes and never changed afterwards.
    ''' </summary>
    Private Shared ReadOnly s_tokens As IReadOnlyDictionary(Of DRAVOLIOMotionTokenId, DRAVOLIOMotionToken) =
        CreateTokens()

    ''' <summary>
    ''' The private constructor and NotInheritable together keep the class from being instantiated
    ''' or derived from, so it is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' An unknown id falls back to the None token (0 ms, Linear), so callers never receive null.
    ''' </summary>
    Friend Shared Function GetToken(id As DRAVOLIOMotionTokenId) As DRAVOLIOMotionToken
        ' TryGetValue fills this ByRef variable, and its value is read only when the lookup
        ' returns True.
        Dim token As DRAVOLIOMotionToken = Nothing
        ' Any id without an entry in the map makes this return False, and control falls through to
        ' the None fallback below.
        If s_tokens.TryGetValue(id, token) Then
            Return token
        End If

        ' This fallback works only because CreateTokens always adds a None entry.
        Return s_tokens(DRAVOLIOMotionTokenId.None)
    End Function

    ''' <summary>
    ''' AsReadOnly wraps the new copy, so a caller cannot add to or remove from the catalog through
    ''' the returned collection.
    ''' </summary>
    Friend Shared Function GetTokens() As IReadOnlyCollection(Of DRAVOLIOMotionToken)
        ' Returns a new list on each call. The order follows dictionary enumeration and is not
        ' guaranteed.
        Return New List(Of DRAVOLIOMotionToken)(s_tokens.Values).AsReadOnly()
    End Function

    ''' <summary>
    ''' Called only once, from the shared field initializer, so the catalog is complete before
    ''' GetToken or GetTokens can read it.
    ''' </summary>
    Private Shared Function CreateTokens() As IReadOnlyDictionary(Of DRAVOLIOMotionTokenId, DRAVOLIOMotionToken)
        Dim map As New Dictionary(Of DRAVOLIOMotionTokenId, DRAVOLIOMotionToken)()

        ' Must stay in the map because GetToken falls back to it. Its zero duration means no
        ' animation.
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.None, DRAVOLIOMotionPurpose.None, 0, DRAVOLIOMotionEasing.Linear, True))
        ' The arguments are id, purpose, duration in milliseconds (as the None token's 0 ms
        ' shows), easing, and a Boolean flag. Each enter/exit pair is longer on the way in:
        ' HoverEnter takes 120 ms and HoverExit takes 100 ms.
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.HoverEnter, DRAVOLIOMotionPurpose.HoverFeedback, 120, DRAVOLIOMotionEasing.Standard, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.HoverExit, DRAVOLIOMotionPurpose.HoverFeedback, 100, DRAVOLIOMotionEasing.Standard, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.PressDown, DRAVOLIOMotionPurpose.PressFeedback, 80, DRAVOLIOMotionEasing.Decelerate, True))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.PressRelease, DRAVOLIOMotionPurpose.PressFeedback, 120, DRAVOLIOMotionEasing.Standard, True))
        ' The float, disclosure and focus pairs keep the same pattern. Opening or entering uses
        ' Decelerate or Emphasized and takes 180 or 120 ms. Closing or leaving uses Accelerate and
        ' takes 140 or 100 ms.
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.FloatOpen, DRAVOLIOMotionPurpose.FloatTransition, 180, DRAVOLIOMotionEasing.Emphasized, True))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.FloatClose, DRAVOLIOMotionPurpose.FloatTransition, 140, DRAVOLIOMotionEasing.Accelerate, True))
        ' SelectionMove (160 ms) and RowSelectionMove (120 ms) share the SelectionMovement
        ' purpose, so a purpose does not identify a single token.
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.SelectionMove, DRAVOLIOMotionPurpose.SelectionMovement, 160, DRAVOLIOMotionEasing.Standard, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.FocusIn, DRAVOLIOMotionPurpose.FocusTransition, 120, DRAVOLIOMotionEasing.Decelerate, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.FocusOut, DRAVOLIOMotionPurpose.FocusTransition, 100, DRAVOLIOMotionEasing.Accelerate, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.ValueChange, DRAVOLIOMotionPurpose.ValueFeedback, 160, DRAVOLIOMotionEasing.Standard, False))
        ' At 556 ms this is the longest duration in the catalog, more than twice PanelReveal's 200
        ' ms. The Linear easing applies a constant rate across that span.
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.MenuButtonMorph, DRAVOLIOMotionPurpose.ValueFeedback, 556, DRAVOLIOMotionEasing.Linear, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.DisclosureOpen, DRAVOLIOMotionPurpose.DisclosureTransition, 180, DRAVOLIOMotionEasing.Decelerate, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.DisclosureClose, DRAVOLIOMotionPurpose.DisclosureTransition, 140, DRAVOLIOMotionEasing.Accelerate, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.IndicatorMove, DRAVOLIOMotionPurpose.NavigationIndicator, 160, DRAVOLIOMotionEasing.Standard, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.RowSelectionMove, DRAVOLIOMotionPurpose.SelectionMovement, 120, DRAVOLIOMotionEasing.Standard, False))
        ' Besides MenuButtonMorph and None, this is the only Linear token. At 90 ms it is the
        ' shortest non-zero duration after PressDown's 80 ms.
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.ValueScrub, DRAVOLIOMotionPurpose.ValueFeedback, 90, DRAVOLIOMotionEasing.Linear, True))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.ValidationReveal, DRAVOLIOMotionPurpose.ValidationFeedback, 160, DRAVOLIOMotionEasing.Decelerate, True))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.BadgePulse, DRAVOLIOMotionPurpose.ValueFeedback, 180, DRAVOLIOMotionEasing.Emphasized, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.ItemAdd, DRAVOLIOMotionPurpose.ItemMutation, 160, DRAVOLIOMotionEasing.Decelerate, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.ItemRemove, DRAVOLIOMotionPurpose.ItemMutation, 120, DRAVOLIOMotionEasing.Accelerate, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.PanelReveal, DRAVOLIOMotionPurpose.PanelTransition, 200, DRAVOLIOMotionEasing.Emphasized, True))
        ' DragFeedback and DropFeedback both use the DragFeedback purpose. They differ in duration
        ' (100 vs 140 ms) and easing.
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.DragFeedback, DRAVOLIOMotionPurpose.DragFeedback, 100, DRAVOLIOMotionEasing.Decelerate, True))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.DropFeedback, DRAVOLIOMotionPurpose.DragFeedback, 140, DRAVOLIOMotionEasing.Emphasized, True))

        ' The Dictionary is exposed only as IReadOnlyDictionary, and nothing in this class writes
        ' to it after this point.
        Return map
    End Function

    ''' <summary>
    ''' Called only from CreateTokens during type initialization, so no other code writes into the
    ''' map.
    ''' </summary>
    Private Shared Sub AddToken(
            map As Dictionary(Of DRAVOLIOMotionTokenId, DRAVOLIOMotionToken),
            token As DRAVOLIOMotionToken)
        ' Uses the indexer, so a repeated id replaces the earlier token without throwing and the
        ' last one wins.
        map(token.Id) = token
    End Sub

End Class

End Namespace
