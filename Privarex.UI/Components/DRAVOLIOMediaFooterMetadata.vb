' Pairs the footer title with its metadata line; the constructor maps Nothing to empty, but a
' default value keeps both Nothing.
Namespace Components

    Friend Structure DRAVOLIOMediaFooterMetadata

        Friend TitleText As String
        Friend MetadataText As String

        Friend Sub New(titleText As String, metadataText As String)
            Me.TitleText = If(titleText Is Nothing, String.Empty, titleText)
            Me.MetadataText = If(metadataText Is Nothing, String.Empty, metadataText)
        End Sub

    End Structure

End Namespace
