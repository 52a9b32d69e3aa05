' Declares the label's public text variant, text role and horizontal alignment; Title, Primary and
' Left are the zero defaults.
Option Strict On
Option Explicit On
Option Infer Off


Namespace Controls
    Public Enum DRAVOLIOLabelVariant
        Title
        Heading
        Subtitle
        Body
        Caption
        Micro
        Button
        TopBarTitle
    End Enum

    Public Enum DRAVOLIOLabelTextRole
        Primary
        Secondary
        Muted
        Disabled
        Inverse
        OnBrandPrimary
        OnBrandPrimaryStrong
    End Enum

    Public Enum DRAVOLIOHorizontalAlignment
        Left
        Center
        Right
    End Enum
End Namespace
