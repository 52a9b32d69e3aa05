Imports System

Namespace DataBinding

    '#<explain-tag>
    ''' <summary>
    ''' Describes observable item data for Privarex UI list controls.
    ''' </summary>
    Friend Interface IMASItemsSource
        '#</explain-tag>

        Event Changed As EventHandler(Of DRAVOLIOItemsSourceChangedEventArgs)

        ReadOnly Property Count As Integer

        ReadOnly Property Revision As Integer

        ''' <summary>
        ''' Items are addressed by position. GetStableKey returns a string key for the same index.
        ''' </summary>
        Function GetItem(index As Integer) As Object

        Function GetStableKey(index As Integer) As String

        ''' <summary>
        ''' Snapshot returns the source state as an DRAVOLIOItemsSourceSnapshot.
        ''' </summary>
        Function Snapshot() As DRAVOLIOItemsSourceSnapshot

    End Interface

End Namespace
