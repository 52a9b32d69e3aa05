Imports System.ComponentModel

Namespace Icons

    '#<explain-tag>
    ''' <summary>
    ''' Describes DRAVOLIO icon lookup for application contracts.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public Interface IMASIconResolver
        '#</explain-tag>

        Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult

    End Interface

End Namespace
