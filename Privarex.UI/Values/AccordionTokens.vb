Imports System.ComponentModel

Namespace Values

    ''' <summary>
    ''' Semantic dimensions and spacing for accordion-specific surfaces.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class AccordionTokens

        ''' <summary>
        ''' This class holds constants only, and the private constructor prevents instances. DIP
        ''' values scale by DPI / 96, so 240 DIP is 360 pixels at 144 DPI.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>Minimum DIP width used when a rail has not been explicitly sized.</summary>
        Friend Const MinWidthDip As Single = 240.0F

        ''' <summary>DIP height reserved for the empty-state message.</summary>
        Friend Const EmptyHeightDip As Single = 42.0F

        ''' <summary>DIP gap between collapsible sections.</summary>
        Friend Const SectionGapDip As Single = 8.0F
    End Class

End Namespace
