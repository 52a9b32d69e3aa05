Imports System
Imports System.ComponentModel

Namespace Icons

    '#<explain-tag>
    ''' <summary>
    ''' Describes an icon invalidation source for application contracts.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASIconInvalidationSource
        '#</explain-tag>

        Event IconChanged As EventHandler

    End Interface

End Namespace
