' A changeable builder for the configuration of a selection panel: titles and text, selection
' mode, size and layout, close behaviour, action buttons and the item list. Each With, Add or
' Clear method changes this instance and returns Me, so calls chain on one shared object and
' nothing is copied. Items sit in a private list shown only through a read-only view. CloneItems
' gives a consumer separate copies made by each item's Clone.
Imports Privarex.UI.Rendering

Namespace Application
Friend NotInheritable Class DRAVOLIOSelectionPanelOptions
    ''' 設定リストの正本。
    Private ReadOnly _items As New List(Of DRAVOLIOSelectionPanelItem)

    ''' <summary>
    ''' Created on first read of Items. AsReadOnly wraps the live list, so this view shows items
    ''' added or cleared later.
    ''' </summary>
    Private _itemsView As IReadOnlyList(Of DRAVOLIOSelectionPanelItem) = Nothing

    Friend Property Name As String
    Friend Property Title As String
    Friend Property Subtitle As String
    Friend Property SelectionMode As DRAVOLIOSelectionPanelSelectionMode
    Friend Property SizePreset As DRAVOLIOSelectionPanelSizePreset
    Friend Property LayoutKind As DRAVOLIOSelectionPanelLayoutKind

    Friend Property ShowCloseButton As Boolean
    Friend Property AllowHeaderDrag As Boolean
    Friend Property CloseOnEscape As Boolean
    Friend Property CloseOnOutsidePointer As Boolean
    Friend Property SwallowOutsidePointer As Boolean

    Friend Property PrimaryButtonText As String
    Friend Property CancelButtonText As String
    Friend Property ShowCancelAction As Boolean
    Friend Property ShowRecommendedAction As Boolean
    Friend Property RecommendedActionText As String
    Friend Property ShowSelectAllAction As Boolean
    Friend Property SelectAllActionText As String
    Friend Property ShowUnselectAction As Boolean
    Friend Property UnselectActionText As String

    Friend Property DescriptionText As String
    Friend Property SurfaceMaterial As String
    Friend Property SelectionSummaryFormat As String
    Friend Property UserState As Object

    ''' <summary>
    ''' Defaults: multiple selection, DialogLarge size and Auto layout. Escape closes the panel, an
    ''' outside pointer does not close it, and outside pointer input is swallowed. Among the
    ''' secondary actions only Cancel is shown. The summary format has two placeholders, {0} and
    ''' {1}.
    ''' </summary>
    Friend Sub New()
        Me.Name = "DRAVOLIOSelectionPanel"
        Me.Title = "Selection"
        Me.Subtitle = String.Empty
        Me.SelectionMode = DRAVOLIOSelectionPanelSelectionMode.Multiple
        Me.SizePreset = DRAVOLIOSelectionPanelSizePreset.DialogLarge
        Me.LayoutKind = DRAVOLIOSelectionPanelLayoutKind.Auto

        Me.ShowCloseButton = True
        Me.AllowHeaderDrag = True
        Me.CloseOnEscape = True
        Me.CloseOnOutsidePointer = False
        Me.SwallowOutsidePointer = True

        Me.PrimaryButtonText = "OK"
        Me.CancelButtonText = "Cancel"
        Me.ShowCancelAction = True
        Me.ShowRecommendedAction = False
        Me.RecommendedActionText = "Recommended"
        Me.ShowSelectAllAction = False
        Me.SelectAllActionText = "Select All"
        Me.ShowUnselectAction = False
        Me.UnselectActionText = "Unselect"

        Me.DescriptionText = String.Empty
        Me.SurfaceMaterial = "auto"
        Me.SelectionSummaryFormat = "{0} of {1} items selected"
    End Sub

    ''' <summary>
    ''' The selection mode is the same as the constructor's default. A Nothing title becomes empty.
    ''' </summary>
    Friend Shared Function CheckList(title As String) As DRAVOLIOSelectionPanelOptions
        Return New DRAVOLIOSelectionPanelOptions With {
            .Title = If(title, String.Empty),
            .SelectionMode = DRAVOLIOSelectionPanelSelectionMode.Multiple
        }
    End Function

    ''' <summary>
    ''' Same as CheckList except that it sets Single selection mode.
    ''' </summary>
    Friend Shared Function SingleChoice(title As String) As DRAVOLIOSelectionPanelOptions
        Return New DRAVOLIOSelectionPanelOptions With {
            .Title = If(title, String.Empty),
            .SelectionMode = DRAVOLIOSelectionPanelSelectionMode.Single
        }
    End Function

    ''' <summary>
    ''' Callers can't change the list through this view, but changes made by the builder methods
    ''' show through it.
    ''' </summary>
    Friend ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOSelectionPanelItem)
        Get
            If _itemsView Is Nothing Then _itemsView = _items.AsReadOnly()
            Return _itemsView
        End Get
    End Property

    Friend Function WithTitle(value As String) As DRAVOLIOSelectionPanelOptions
        Me.Title = If(value, String.Empty)
        Return Me
    End Function

    ''' <summary>
    ''' This also overwrites DescriptionText. If the two texts must differ, call WithDescription
    ''' after WithSubtitle, not before.
    ''' </summary>
    Friend Function WithSubtitle(value As String) As DRAVOLIOSelectionPanelOptions
        Me.Subtitle = If(value, String.Empty)
        Me.DescriptionText = If(value, String.Empty)
        Return Me
    End Function

    Friend Function WithDescription(value As String) As DRAVOLIOSelectionPanelOptions
        Me.DescriptionText = If(value, String.Empty)
        Return Me
    End Function

    Friend Function WithSizePreset(value As DRAVOLIOSelectionPanelSizePreset) As DRAVOLIOSelectionPanelOptions
        Me.SizePreset = value
        Return Me
    End Function

    Friend Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOSelectionPanelOptions
        ' Only the normalized key is stored; the raw argument is not kept.
        Me.SurfaceMaterial = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
        Return Me
    End Function

    Friend Function WithLayout(value As DRAVOLIOSelectionPanelLayoutKind) As DRAVOLIOSelectionPanelOptions
        Me.LayoutKind = value
        Return Me
    End Function

    Friend Function WithCloseButton(value As Boolean) As DRAVOLIOSelectionPanelOptions
        Me.ShowCloseButton = value
        Return Me
    End Function

    Friend Function WithHeaderDrag(value As Boolean) As DRAVOLIOSelectionPanelOptions
        Me.AllowHeaderDrag = value
        Return Me
    End Function

    Friend Function WithPrimaryAction(text As String) As DRAVOLIOSelectionPanelOptions
        Me.PrimaryButtonText = If(text, String.Empty)
        Return Me
    End Function

    Friend Function WithCancelAction(text As String) As DRAVOLIOSelectionPanelOptions
        ' This turns Cancel visibility back on. WithoutCancelAction only hides the action and
        ' keeps its text.
        Me.ShowCancelAction = True
        Me.CancelButtonText = If(text, String.Empty)
        Return Me
    End Function

    Friend Function WithoutCancelAction() As DRAVOLIOSelectionPanelOptions
        Me.ShowCancelAction = False
        Return Me
    End Function

    ''' <summary>
    ''' An explicit Nothing gives empty text, not the default "Recommended"; the same holds for the
    ''' next two methods.
    ''' </summary>
    Friend Function WithRecommendedAction(Optional text As String = "Recommended") As DRAVOLIOSelectionPanelOptions
        Me.ShowRecommendedAction = True
        Me.RecommendedActionText = If(text, String.Empty)
        Return Me
    End Function

    Friend Function WithSelectAllAction(Optional text As String = "Select All") As DRAVOLIOSelectionPanelOptions
        Me.ShowSelectAllAction = True
        Me.SelectAllActionText = If(text, String.Empty)
        Return Me
    End Function

    ''' <summary>
    ''' This sets ShowUnselectAction and UnselectActionText.
    ''' </summary>
    Friend Function WithUnselectAllAction(Optional text As String = "Unselect") As DRAVOLIOSelectionPanelOptions
        Me.ShowUnselectAction = True
        Me.UnselectActionText = If(text, String.Empty)
        Return Me
    End Function

    Friend Function WithSelectionSummaryFormat(value As String) As DRAVOLIOSelectionPanelOptions
        Me.SelectionSummaryFormat = If(value, String.Empty)
        Return Me
    End Function

    Friend Function WithUserState(value As Object) As DRAVOLIOSelectionPanelOptions
        Me.UserState = value
        Return Me
    End Function

    Friend Function AddItem(item As DRAVOLIOSelectionPanelItem) As DRAVOLIOSelectionPanelOptions
        ' A Nothing item is ignored without error. Keys are not checked for duplicates here or in
        ' the other adders.
        If item IsNot Nothing Then _items.Add(item)
        Return Me
    End Function

    Friend Function AddItem(key As String, text As String, Optional selected As Boolean = False, Optional recommended As Boolean = False) As DRAVOLIOSelectionPanelOptions
        ' The item is always added, enabled and visible, with no payload. The key and text go to
        ' the item constructor as they are, even when they are Nothing.
        _items.Add(New DRAVOLIOSelectionPanelItem(key, text, selected, recommended, True, True, Nothing))
        Return Me
    End Function

    Friend Function ClearItems() As DRAVOLIOSelectionPanelOptions
        _items.Clear()
        Return Me
    End Function

    Friend Function WithItems(items As IEnumerable(Of DRAVOLIOSelectionPanelItem)) As DRAVOLIOSelectionPanelOptions
        ' The list is cleared before the Nothing check, so WithItems(Nothing) empties it. Nothing
        ' elements are skipped.
        _items.Clear()
        If items Is Nothing Then Return Me

        For Each item In items
            If item IsNot Nothing Then _items.Add(item)
        Next

        Return Me
    End Function

    Friend Function WithItems(Of T)(items As IEnumerable(Of T),
                                    keySelector As Func(Of T, String),
                                    textSelector As Func(Of T, String),
                                    Optional selectedSelector As Func(Of T, Boolean) = Nothing,
                                    Optional recommendedSelector As Func(Of T, Boolean) = Nothing,
                                    Optional enabledSelector As Func(Of T, Boolean) = Nothing,
                                    Optional visibleSelector As Func(Of T, Boolean) = Nothing) As DRAVOLIOSelectionPanelOptions
        ' The selectors are checked before clearing, so an ArgumentNullException leaves the
        ' current items in place.
        If keySelector Is Nothing Then Throw New ArgumentNullException(NameOf(keySelector))
        If textSelector Is Nothing Then Throw New ArgumentNullException(NameOf(textSelector))
        ' After this point the list is already empty. If a selector or the enumeration throws
        ' partway through, only the items added so far remain.
        _items.Clear()

        If items Is Nothing Then Return Me

        ' Missing optional selectors give the defaults unselected, not recommended, enabled and
        ' visible. With only the key and text selectors, each source item becomes (key, text,
        ' False, False, True, True, item), and the source object is kept as the last argument.
        For Each item In items
            Dim selected As Boolean = False
            Dim recommended As Boolean = False
            Dim enabled As Boolean = True
            Dim visible As Boolean = True

            If selectedSelector IsNot Nothing Then selected = selectedSelector(item)
            If recommendedSelector IsNot Nothing Then recommended = recommendedSelector(item)
            If enabledSelector IsNot Nothing Then enabled = enabledSelector(item)
            If visibleSelector IsNot Nothing Then visible = visibleSelector(item)

            _items.Add(New DRAVOLIOSelectionPanelItem(
                keySelector(item),
                textSelector(item),
                selected,
                recommended,
                enabled,
                visible,
                item))
        Next

        Return Me
    End Function

    ''' <summary>
    ''' This returns a new list of Clone results, so changes a consumer makes to the copies leave
    ''' this builder's items alone. Nothing entries are skipped.
    ''' </summary>
    Friend Function CloneItems() As IReadOnlyList(Of DRAVOLIOSelectionPanelItem)
        Dim clones As New List(Of DRAVOLIOSelectionPanelItem)()

        For Each item In _items
            If item IsNot Nothing Then clones.Add(item.Clone())
        Next

        Return clones
    End Function

End Class
End Namespace
