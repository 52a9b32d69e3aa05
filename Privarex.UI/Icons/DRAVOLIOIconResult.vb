Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SkiaSharp

Namespace Icons

    ''' <summary>
    ''' What a resolver found: a loaded image (shell icon or thumbnail), a built-in DRAVOLIO icon
    ''' kind, or nothing.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public NotInheritable Class DRAVOLIOIconResult

        Private Shared ReadOnly _none As New DRAVOLIOIconResult(Nothing, DRAVOLIOIconImageRole.Icon, DRAVOLIOIconKind.None)

        Private Sub New(image As SKImage, role As DRAVOLIOIconImageRole, iconKind As DRAVOLIOIconKind)
            Me.Image = image
            Me.Role = role
            Me.IconKind = iconKind
        End Sub

        ''' <summary>The result without an icon.</summary>
        Public Shared Function None() As DRAVOLIOIconResult
            Return _none
        End Function

        ''' <summary>A loaded image; Nothing gives <see cref="None"/>.</summary>
        Public Shared Function FromImage(image As SKImage, role As DRAVOLIOIconImageRole) As DRAVOLIOIconResult
            If image Is Nothing Then Return _none
            Return New DRAVOLIOIconResult(image, role, DRAVOLIOIconKind.None)
        End Function

        ''' <summary>A built-in vector icon; <see cref="DRAVOLIOIconKind.None"/> gives <see cref="None"/>.</summary>
        Public Shared Function FromDravolioIcon(kind As DRAVOLIOIconKind) As DRAVOLIOIconResult
            If kind = DRAVOLIOIconKind.None Then Return _none
            Return New DRAVOLIOIconResult(Nothing, DRAVOLIOIconImageRole.Icon, kind)
        End Function

        ''' <summary>The loaded image, owned by whoever caches the result.</summary>
        Public ReadOnly Property Image As SKImage
        Public ReadOnly Property Role As DRAVOLIOIconImageRole
        ''' <summary>The built-in icon to draw when there is no image.</summary>
        Public ReadOnly Property IconKind As DRAVOLIOIconKind

        Public ReadOnly Property HasSkImage As Boolean
            Get
                Return Image IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property HasIcon As Boolean
            Get
                Return HasSkImage OrElse IconKind <> DRAVOLIOIconKind.None
            End Get
        End Property

    End Class

End Namespace
