Namespace Values
    Partial Public Class DRAVOLIOTypography
        ''' <summary>
        ''' The named text roles of the typography scale, from the smallest to the largest.
        ''' </summary>
        Public Enum DRAVOLIOTextStyle
            Tiny
            Micro
            Overline
            Caption
            CaptionMedium
            Small
            Meta
            TechnicalTags
            Label
            CompactLabel
            Secondary
            Body
            FieldText
            FieldPlaceholder
            SelectionText
            Button
            Header
            SectionTitle
            Heading
            Title
            Headline
            TopBarTitle
        End Enum
    End Class
End Namespace
