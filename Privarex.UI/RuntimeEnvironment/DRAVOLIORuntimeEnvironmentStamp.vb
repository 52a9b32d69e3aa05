Imports Privarex.UI.Virtualization

Namespace RuntimeEnvironment
    ''' <summary>
    ''' Immutable record of the runtime environment a layout was built for: culture, direction and
    ''' the revisions of theme, DPI, density, font, text direction, localization and RTL. Layout
    ''' caches compare stamps with SameAs to decide whether they are still valid.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORuntimeEnvironmentStamp

        ''' <summary>
        ''' Invariant culture, left-to-right, every revision 0.
        ''' </summary>
        Friend Shared ReadOnly Empty As New DRAVOLIORuntimeEnvironmentStamp(String.Empty, False, 0, 0, 0, 0, 0, 0, 0)

        ''' <summary>
        ''' Negative revisions are stored as 0.
        ''' </summary>
        Friend Sub New(cultureName As String,
                       isRightToLeft As Boolean,
                       themeRevision As Integer,
                       dpiRevision As Integer,
                       densityRevision As Integer,
                       fontRevision As Integer,
                       textDirectionRevision As Integer,
                       localizationRevision As Integer,
                       rtlRevision As Integer)
            Me.CultureName = If(cultureName, String.Empty)
            Me.IsRightToLeft = isRightToLeft
            Me.ThemeRevision = Math.Max(0, themeRevision)
            Me.DpiRevision = Math.Max(0, dpiRevision)
            Me.DensityRevision = Math.Max(0, densityRevision)
            Me.FontRevision = Math.Max(0, fontRevision)
            Me.TextDirectionRevision = Math.Max(0, textDirectionRevision)
            Me.LocalizationRevision = Math.Max(0, localizationRevision)
            Me.RtlRevision = Math.Max(0, rtlRevision)
        End Sub

        Friend ReadOnly Property CultureName As String
        Friend ReadOnly Property IsRightToLeft As Boolean
        Friend ReadOnly Property ThemeRevision As Integer
        Friend ReadOnly Property DpiRevision As Integer
        Friend ReadOnly Property DensityRevision As Integer
        Friend ReadOnly Property FontRevision As Integer
        Friend ReadOnly Property TextDirectionRevision As Integer
        Friend ReadOnly Property LocalizationRevision As Integer
        Friend ReadOnly Property RtlRevision As Integer

        ''' <summary>
        ''' True when every field matches; culture names compare without regard to case.
        ''' </summary>
        Friend Function SameAs(other As DRAVOLIORuntimeEnvironmentStamp) As Boolean
            If other Is Nothing Then Return False
            If Object.ReferenceEquals(Me, other) Then Return True
            Return IsRightToLeft = other.IsRightToLeft AndAlso
                   ThemeRevision = other.ThemeRevision AndAlso
                   DpiRevision = other.DpiRevision AndAlso
                   DensityRevision = other.DensityRevision AndAlso
                   FontRevision = other.FontRevision AndAlso
                   TextDirectionRevision = other.TextDirectionRevision AndAlso
                   LocalizationRevision = other.LocalizationRevision AndAlso
                   RtlRevision = other.RtlRevision AndAlso
                   String.Equals(CultureName, other.CultureName, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The virtualization view of this stamp, with the item and control-size revisions and the
        ''' viewport extent of one consumer added.
        ''' </summary>
        Friend Function ToVirtualizationStamp(itemCollectionRevision As Integer,
                                              controlSizeRevision As Integer,
                                              viewportExtentPx As Single) As DRAVOLIOVirtualizationEnvironmentStamp
            Return New DRAVOLIOVirtualizationEnvironmentStamp(
                ThemeRevision,
                DpiRevision,
                DensityRevision,
                FontRevision,
                LocalizationRevision,
                RtlRevision,
                itemCollectionRevision,
                controlSizeRevision,
                viewportExtentPx)
        End Function

    End Class
End Namespace
