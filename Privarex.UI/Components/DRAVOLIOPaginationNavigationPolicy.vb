' Holds the pagination rules for keeping page numbers and window sizes in range, mapping
' navigation keys to a target page, and choosing arrow glyphs by reading direction. Every member
' is shared and stateless. ResolveKeyboardPage sends each relative move through
' NormalizeCurrentPage, and the readiness manifest reads the two fixed flags at the end.
Imports System.Windows.Forms
Imports Privarex.UI.Localization

Namespace Components
Friend NotInheritable Class DRAVOLIOPaginationNavigationPolicy
    Private Sub New()
    End Sub

    Friend Shared Function NormalizeTotalPages(value As Integer) As Integer
        If value < 1 Then Return 1
        If value > 999999 Then Return 999999
        Return value
    End Function

    ''' <summary>
    ''' The total is normalized first, so a total of 0 still allows page 1, and page 7 of 5 returns
    ''' 5.
    ''' </summary>
    Friend Shared Function NormalizeCurrentPage(value As Integer, totalPages As Integer) As Integer
        Dim safeTotalPages = NormalizeTotalPages(totalPages)
        If value < 1 Then Return 1
        If value > safeTotalPages Then Return safeTotalPages
        Return value
    End Function

    ''' <summary>
    ''' Yields an odd count from 3 to 9: 2 becomes 3, 4 becomes 5 and 10 becomes 9.
    ''' </summary>
    Friend Shared Function NormalizePageWindow(value As Integer) As Integer
        Dim safeValue = value
        If safeValue < 3 Then safeValue = 3
        If safeValue > 9 Then safeValue = 9
        If safeValue Mod 2 = 0 Then safeValue += 1
        If safeValue > 9 Then safeValue = 9
        Return safeValue
    End Function

    Friend Shared Function ResolveKeyboardPage(keyCode As Keys, currentPage As Integer, totalPages As Integer, isRtl As Boolean) As Integer
        Select Case keyCode
            Case Keys.Left
                ' In right-to-left layouts Left moves forward and Right moves back, matching the
                ' swapped glyphs below.
                Return If(isRtl, NormalizeCurrentPage(currentPage + 1, totalPages), NormalizeCurrentPage(currentPage - 1, totalPages))
            Case Keys.Right
                Return If(isRtl, NormalizeCurrentPage(currentPage - 1, totalPages), NormalizeCurrentPage(currentPage + 1, totalPages))
            Case Keys.Home
                Return 1
            Case Keys.End
                Return NormalizeTotalPages(totalPages)
            Case Keys.PageUp
                ' Jumps ten pages, clamped at the ends, so PageUp from page 5 lands on 1.
                Return NormalizeCurrentPage(currentPage - 10, totalPages)
            Case Keys.PageDown
                Return NormalizeCurrentPage(currentPage + 10, totalPages)
            Case Else
                ' Other keys return currentPage unchanged and unnormalized.
                Return currentPage
        End Select
    End Function

    Friend Shared Function ResolvePreviousText(isRtl As Boolean) As String
        Return If(isRtl, "›", "‹")
    End Function

    Friend Shared Function ResolveNextText(isRtl As Boolean) As String
        Return If(isRtl, "‹", "›")
    End Function

    Friend Shared Function ResolveRightToLeft() As Boolean
        Return DRAVOLIOLocalization.IsCurrentRightToLeft()
    End Function

    Friend Shared ReadOnly Property HasNoDataPagerAdapter As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoVirtualizationOwner As Boolean
        Get
            Return True
        End Get
    End Property
End Class
End Namespace
