Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace Icons

    ''' <summary>
    ''' One icon request: the shell object (path, display name, kind) and the wanted size in DIP at
    ''' a DPI. Immutable, so a resolver may keep it for a background load.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public NotInheritable Class DRAVOLIOIconRequest

        Public Sub New(path As String, displayName As String, kind As DRAVOLIOIconObjectKind, sizeDip As Single, dpi As Single)
            Me.Path = If(path, String.Empty)
            Me.DisplayName = If(displayName, String.Empty)
            Me.Kind = kind
            Me.SizeDip = sizeDip
            Me.Dpi = dpi
            ' The extension comes from the path, or from the display name when there is no path
            ' (a list item named "report.pdf").
            Me.Extension = ResolveExtension(If(String.IsNullOrWhiteSpace(Me.Path), Me.DisplayName, Me.Path))
        End Sub

        Public ReadOnly Property Path As String
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property Kind As DRAVOLIOIconObjectKind
        Public ReadOnly Property SizeDip As Single
        Public ReadOnly Property Dpi As Single

        ''' <summary>The extension with its dot (".pdf"), or empty.</summary>
        Public ReadOnly Property Extension As String

        Private Shared Function ResolveExtension(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return String.Empty

            Try
                Return If(System.IO.Path.GetExtension(value.Trim()), String.Empty)
            Catch ex As ArgumentException
                ' Invalid path characters: there is no usable extension.
                Return String.Empty
            End Try
        End Function

    End Class

End Namespace
