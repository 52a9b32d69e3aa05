' Computes drop-zone geometry, text, extension filtering and colours for a file drop component,
' and builds a readiness manifest from the policy's constant flags. ResolveLayout takes a drop
' rectangle and a DPI scale, and splits the padded content into a primary area and an optional
' preview list at the bottom. The Normalize helpers trim, default and cap text, paths and
' extensions. NormalizeExtensions produces the dotted lowercase list that IsExtensionAllowed and
' BuildAllowedExtensionsText then read with case-insensitive matching. The colour resolvers fall
' back from the theme context to fixed values, and
' DRAVOLIOFileDropZoneReadinessManifest.CreateDefault reads the policy's Has functions to pick a
' status.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' Holds only shared members, and the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileDropZonePolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Result of ResolveLayout. The first early exit returns it fully defaulted. Later exits
        ''' keep ContentRect and PrimaryRect equal to the padded content, with no preview and zero
        ''' capacity.
        ''' </summary>
        Friend Structure FileDropZoneLayout
            Friend ContentRect As SKRect
            Friend PrimaryRect As SKRect
            Friend PreviewRect As SKRect
            ''' <summary>
            ''' Number of preview rows actually placed: between 1 and 4 when HasPreview is true,
            ''' otherwise 0.
            ''' </summary>
            Friend RowCapacity As Integer
            ''' <summary>
            ''' Set first from the size of the drop rect. When a preview is placed, it is recomputed
            ''' from the height of the primary area.
            ''' </summary>
            Friend IsCompact As Boolean
            Friend HasPreview As Boolean
        End Structure

        ''' <summary>
        ''' Caps used by NormalizeText. A truncated string gains an ellipsis, so a result can be one
        ''' character longer than these values.
        ''' </summary>
        Friend Const MaxTitleLength As Integer = 80
        Friend Const MaxDescriptionLength As Integer = 180
        Friend Const MaxButtonLength As Integer = 32

        ''' <summary>
        ''' Example at dpi 1 with a 600x400 rect at the origin and 3 rows: the rect is not compact
        ''' and the padding is 18, giving content from 18 to 582 by 18 to 382. The list gets 3 rows
        ''' in a rect 560 wide, from x 20 to 580 and y 302 to 382, and the primary rect ends at y
        ''' 290.
        ''' </summary>
        Friend Shared Function ResolveLayout(ByVal dropRect As SKRect, ByVal rowCount As Integer, ByVal dpi As Single) As FileDropZoneLayout
            Dim layout As New FileDropZoneLayout()
            If dropRect.Width <= 1.0F OrElse dropRect.Height <= 1.0F Then Return layout

            ' Clamps the DPI so that a zero or negative scale cannot collapse every scaled
            ' threshold to zero.
            Dim scale = Math.Max(0.01F, dpi)
            Dim isCompact = dropRect.Width < 300.0F * scale OrElse dropRect.Height < 210.0F * scale
            Dim padding = If(isCompact, 12.0F * scale, 18.0F * scale)
            Dim content = Inset(dropRect, padding)
            layout.ContentRect = content
            layout.PrimaryRect = content
            layout.PreviewRect = SKRect.Empty
            layout.RowCapacity = 0
            layout.IsCompact = isCompact
            layout.HasPreview = False

            ' Compact drops, empty row lists, and padding that consumed the whole rect (Inset
            ' returns Empty) all end here with no preview.
            If rowCount <= 0 OrElse isCompact OrElse content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return layout

            Dim rowHeight = 24.0F * scale
            Dim rowGap = 4.0F * scale
            Dim previewGap = 12.0F * scale
            Dim minButtonWidth = 136.0F * scale
            ' Reserves minButtonWidth vertically for the primary area, plus the gap before the
            ' list. The list gets only what remains.
            Dim availableListHeight = content.Height - minButtonWidth - previewGap
            If availableListHeight < rowHeight Then Return layout

            ' n rows need n*rowHeight+(n-1)*rowGap, so adding one gap to the available height
            ' turns the row count into a plain division. Example at scale 1 with 216 available:
            ' (216+4)/28 = 7.86, so 7.
            Dim capacity = Math.Max(1, CInt(Math.Floor((availableListHeight + rowGap) / (rowHeight + rowGap))))
            ' Never more than four rows, and never more rows than the caller has.
            Dim visibleRows = Math.Min(4, Math.Min(rowCount, capacity))
            If visibleRows <= 0 Then Return layout

            ' Rows plus the gaps between them. For example, 3 rows at scale 1 give 72+8 = 80.
            Dim previewHeight = visibleRows * rowHeight + Math.Max(0, visibleRows - 1) * rowGap
            ' The list is centred horizontally, capped at 560 scaled units, and its bottom sits on
            ' the content bottom.
            Dim previewWidth = Math.Min(content.Width, 560.0F * scale)
            Dim left = content.MidX - previewWidth * 0.5F
            Dim top = content.Bottom - previewHeight
            Dim previewRect = New SKRect(left, top, left + previewWidth, content.Bottom)
            ' The primary area takes everything above the list, minus the preview gap.
            Dim primaryRect = New SKRect(content.Left, content.Top, content.Right, previewRect.Top - previewGap)
            ' If this leaves less than 72% of minButtonWidth in height, the preview is dropped.
            ' The layout already built, with the full content as primary, is returned instead.
            If primaryRect.Height < minButtonWidth * 0.72F Then Return layout

            layout.PrimaryRect = primaryRect
            layout.PreviewRect = previewRect
            layout.RowCapacity = visibleRows
            ' Recomputed so that a preview which squeezes the primary area under 160 scaled units
            ' marks the layout compact. In the 600x400 example the primary height is 290-18 = 272,
            ' so it stays false.
            layout.IsCompact = primaryRect.Height < 160.0F * scale
            layout.HasPreview = True
            Return layout
        End Function

        Friend Shared Function NormalizeTitle(ByVal value As String) As String
            Return NormalizeText(value, "Drop files here", MaxTitleLength)
        End Function

        Friend Shared Function NormalizeDescription(ByVal value As String) As String
            Return NormalizeText(value, "Add application-owned files with AcceptDroppedFile(...) or open your own picker from BrowseRequested.", MaxDescriptionLength)
        End Function

        Friend Shared Function NormalizeBrowseText(ByVal value As String) As String
            Return NormalizeText(value, "Browse files", MaxButtonLength)
        End Function

        Friend Shared Function NormalizeText(ByVal value As String,
                                             ByVal fallback As String,
                                             ByVal maxLength As Integer) As String
            ' Never yields null: Nothing becomes empty, and empty text then takes the fallback.
            Dim text = If(value, String.Empty).Trim()
            If text.Length = 0 Then text = fallback
            ' Example: an 85-character title keeps its first 80 characters, drops trailing spaces
            ' from that cut, and ends with an ellipsis. The fallback also passes through this cap.
            If text.Length > maxLength Then text = text.Substring(0, maxLength).TrimEnd() & "…"
            Return text
        End Function

        ''' <summary>
        ''' Blank and null paths both map to empty, which FileName and IsExtensionAllowed treat as
        ''' no file.
        ''' </summary>
        Friend Shared Function NormalizeFilePath(ByVal path As String) As String
            If String.IsNullOrWhiteSpace(path) Then Return String.Empty
            Return path.Trim()
        End Function

        ''' <summary>
        ''' Gives a lowercase, dot-prefixed form, so " JPG " and ".jpg" both become ".jpg". Both "*"
        ''' and ".*" become the single wildcard "*".
        ''' </summary>
        Friend Shared Function NormalizeExtension(ByVal [extension] As String) As String
            Dim value = If([extension], String.Empty).Trim().ToLowerInvariant()
            If value.Length = 0 Then Return String.Empty
            If String.Equals(value, "*", StringComparison.Ordinal) OrElse String.Equals(value, ".*", StringComparison.Ordinal) Then Return "*"
            If Not value.StartsWith(".", StringComparison.Ordinal) Then value = "." & value
            Return value
        End Function

        ''' <summary>
        ''' Drops blanks and case-insensitive duplicates while keeping the order in which items are
        ''' first seen. Null input yields an empty list rather than Nothing.
        ''' </summary>
        Friend Shared Function NormalizeExtensions(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()
            If values Is Nothing Then Return result
            For Each value In values
                Dim item = NormalizeExtension(value)
                If item.Length = 0 OrElse ContainsText(result, item) Then Continue For
                result.Add(item)
            Next
            Return result
        End Function

        ''' <summary>
        ''' A missing or empty list, or one holding "*", accepts every path. Otherwise the path's
        ''' extension is normalized and matched case-insensitively against the list entries as
        ''' stored, so the entries must already be in dotted form, as NormalizeExtensions produces.
        ''' A path with no extension is rejected.
        ''' </summary>
        Friend Shared Function IsExtensionAllowed(ByVal path As String,
                                                  ByVal allowedExtensions As IReadOnlyList(Of String)) As Boolean
            If allowedExtensions Is Nothing OrElse allowedExtensions.Count = 0 Then Return True
            If ContainsText(allowedExtensions, "*") Then Return True

            Dim fileExtension = NormalizeExtension(System.IO.Path.GetExtension(NormalizeFilePath(path)))
            If fileExtension.Length = 0 Then Return False
            Return ContainsText(allowedExtensions, fileExtension)
        End Function

        ''' <summary>
        ''' Returns the last path segment. When that segment is blank, as for a path ending in a
        ''' separator, or GetFileName throws, the trimmed full path is returned instead, so a
        ''' non-blank path never yields empty.
        ''' </summary>
        Friend Shared Function FileName(ByVal path As String) As String
            Dim normalized = NormalizeFilePath(path)
            If normalized.Length = 0 Then Return String.Empty
            Try
                Dim name = System.IO.Path.GetFileName(normalized)
                If Not String.IsNullOrWhiteSpace(name) Then Return name
            Catch ex As Exception
                ' The exception goes to the silencer, and execution falls through to returning the
                ' trimmed path.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOFileDropZonePolicy.FileName", NameOf(FileName))
            End Try
            Return normalized
        End Function

        ''' <summary>
        ''' Labels an empty or wildcard list as all types, matching the acceptance rule in
        ''' IsExtensionAllowed. Otherwise the entries are joined with commas in list order.
        ''' </summary>
        Friend Shared Function BuildAllowedExtensionsText(ByVal allowedExtensions As IReadOnlyList(Of String)) As String
            If allowedExtensions Is Nothing OrElse allowedExtensions.Count = 0 Then Return "All file types"
            If ContainsText(allowedExtensions, "*") Then Return "All file types"
            Return String.Join(", ", allowedExtensions)
        End Function

        ''' <summary>
        ''' Prefers the brand primary colour, then the semantic info colour, then a fixed opaque RGB
        ''' value when the context or both themes are missing.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return New SKColor(64, 132, 246)
        End Function

        Friend Shared Function ResolveTextColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            ' Both branches apply alpha 230, so the opacity is the same whichever source supplies
            ' the colour.
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(230)
            Return Color.Text.Primary.WithAlpha(230)
        End Function

        ''' <summary>
        ''' Both branches apply alpha 168, so muted text keeps the same opacity with or without a
        ''' text theme.
        ''' </summary>
        Friend Shared Function ResolveMutedTextColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(168)
            Return Color.Text.Secondary.WithAlpha(168)
        End Function

        ''' <summary>
        ''' Both branches use alpha 214, whether the colour comes from the semantic danger colour or
        ''' the fixed fallback.
        ''' </summary>
        Friend Shared Function ResolveRejectedColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Danger.WithAlpha(214)
            Return New SKColor(234, 86, 86, 214)
        End Function

        ''' <summary>
        ''' A non-blank rejection reason wins over the count and is returned trimmed. Negative
        ''' counts are clamped to zero. For example, 1 gives "1 file ready" and 5 gives "5 files
        ''' ready", with invariant-culture digits.
        ''' </summary>
        Friend Shared Function BuildSummaryText(ByVal fileCount As Integer, ByVal rejectedReason As String) As String
            If Not String.IsNullOrWhiteSpace(rejectedReason) Then Return rejectedReason.Trim()
            Dim count = Math.Max(0, fileCount)
            If count <= 0 Then Return "No files selected yet"
            Return count.ToString(CultureInfo.InvariantCulture) & If(count = 1, " file ready", " files ready")
        End Function

        ''' <summary>
        ''' Any exception from the localization query is passed to the silencer, and the layout is
        ''' treated as left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFileDropZonePolicy.ResolveRightToLeft", NameOf(ResolveRightToLeft))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Shrinks all four sides, but returns SKRect.Empty if the amount would meet or cross the
        ''' opposite edge. Example: a rect 20 wide with padding 18 needs more than 36, so the result
        ''' is empty, and the size check in ResolveLayout then ends early.
        ''' </summary>
        Private Shared Function Inset(ByVal rect As SKRect, ByVal amount As Single) As SKRect
            If rect.Width <= amount * 2 OrElse rect.Height <= amount * 2 Then
                Return SKRect.Empty
            End If
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        ''' <summary>
        ''' This and the other Has functions return a constant True. CreateDefault reads four of
        ''' them to choose the manifest status.
        ''' </summary>
        Friend Shared Function HasNoFilePickerWrapper() As Boolean
            Return True
        End Function

        Friend Shared Function HasUploadTransportBoundary() As Boolean
            Return True
        End Function

        Friend Shared Function HasHostDragDropBoundary() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoBackgroundTransferPath() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Case-insensitive ordinal search, used for both the extension lists and the wildcard
        ''' check. A null sequence counts as not containing the value.
        ''' </summary>
        Private Shared Function ContainsText(ByVal values As IEnumerable(Of String), ByVal value As String) As Boolean
            If values Is Nothing Then Return False
            For Each s In values
                If String.Equals(s, value, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns a constant True, like the other Has functions.
        ''' </summary>
        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Immutable record of a name, a readiness status and eight capability flags. Every value is
    ''' set once in the constructor and only read through the properties.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileDropZoneReadinessManifest
        Private _Name As String
        Private _Status As DRAVOLIOFileDropZoneReadinessStatus
        Private _HasArchitectureContract As Boolean
        Private _HasApplicationGateway As Boolean
        Private _HasThemeSurfaceRoute As Boolean
        Private _HasSizeLayoutRoute As Boolean
        Private _HasNoFilePickerWrapper As Boolean
        Private _HasUploadTransportBoundary As Boolean
        Private _HasHostDragDropBoundary As Boolean
        Private _HasNoBackgroundTransferPath As Boolean

        Friend Sub New(ByVal name As String,
                       ByVal status As DRAVOLIOFileDropZoneReadinessStatus,
                       ByVal hasArchitectureContract As Boolean,
                       ByVal hasApplicationGateway As Boolean,
                       ByVal hasThemeSurfaceRoute As Boolean,
                       ByVal hasSizeLayoutRoute As Boolean,
                       ByVal hasNoFilePickerWrapper As Boolean,
                       ByVal hasUploadTransportBoundary As Boolean,
                       ByVal hasHostDragDropBoundary As Boolean,
                       ByVal hasNoBackgroundTransferPath As Boolean)
            ' A null name is stored as empty, so Name never returns Nothing.
            _Name = If(name, String.Empty)
            _Status = status
            _HasArchitectureContract = hasArchitectureContract
            _HasApplicationGateway = hasApplicationGateway
            _HasThemeSurfaceRoute = hasThemeSurfaceRoute
            _HasSizeLayoutRoute = hasSizeLayoutRoute
            _HasNoFilePickerWrapper = hasNoFilePickerWrapper
            _HasUploadTransportBoundary = hasUploadTransportBoundary
            _HasHostDragDropBoundary = hasHostDragDropBoundary
            _HasNoBackgroundTransferPath = hasNoBackgroundTransferPath
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Friend ReadOnly Property Status As DRAVOLIOFileDropZoneReadinessStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property HasArchitectureContract As Boolean
            Get
                Return _HasArchitectureContract
            End Get
        End Property

        Friend ReadOnly Property HasApplicationGateway As Boolean
            Get
                Return _HasApplicationGateway
            End Get
        End Property

        Friend ReadOnly Property HasThemeSurfaceRoute As Boolean
            Get
                Return _HasThemeSurfaceRoute
            End Get
        End Property

        Friend ReadOnly Property HasSizeLayoutRoute As Boolean
            Get
                Return _HasSizeLayoutRoute
            End Get
        End Property

        Friend ReadOnly Property HasNoFilePickerWrapper As Boolean
            Get
                Return _HasNoFilePickerWrapper
            End Get
        End Property

        Friend ReadOnly Property HasUploadTransportBoundary As Boolean
            Get
                Return _HasUploadTransportBoundary
            End Get
        End Property

        Friend ReadOnly Property HasHostDragDropBoundary As Boolean
            Get
                Return _HasHostDragDropBoundary
            End Get
        End Property

        Friend ReadOnly Property HasNoBackgroundTransferPath As Boolean
            Get
                Return _HasNoBackgroundTransferPath
            End Get
        End Property

        ''' <summary>
        ''' Both ready states count as ready. The two blocked statuses that CreateDefault can assign
        ''' do not.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOFileDropZoneReadinessStatus.Ready OrElse
                       Status = DRAVOLIOFileDropZoneReadinessStatus.ReadyWithHostDragDropBoundary
            End Get
        End Property

        ''' <summary>
        ''' Starts at Ready. A missing picker flag, then a missing upload or transfer flag, can
        ''' overwrite it, and the uploader block wins when both fail. The status is upgraded to
        ''' ReadyWithHostDragDropBoundary only if it is still Ready. With the policy's constant True
        ''' values the result is ReadyWithHostDragDropBoundary, so IsReady is true.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOFileDropZoneReadinessManifest
            Dim noFilePicker = DRAVOLIOFileDropZonePolicy.HasNoFilePickerWrapper()
            Dim uploadTransport = DRAVOLIOFileDropZonePolicy.HasUploadTransportBoundary()
            Dim hostDragDrop = DRAVOLIOFileDropZonePolicy.HasHostDragDropBoundary()
            Dim noBackgroundTransfer = DRAVOLIOFileDropZonePolicy.HasNoBackgroundTransferPath()
            Dim resolvedStatus = DRAVOLIOFileDropZoneReadinessStatus.Ready
            If Not noFilePicker Then
                resolvedStatus = DRAVOLIOFileDropZoneReadinessStatus.BlockedByFilePickerWrapper
            End If
            If Not uploadTransport OrElse Not noBackgroundTransfer Then
                resolvedStatus = DRAVOLIOFileDropZoneReadinessStatus.BlockedByParallelUploader
            End If
            If hostDragDrop AndAlso resolvedStatus = DRAVOLIOFileDropZoneReadinessStatus.Ready Then
                resolvedStatus = DRAVOLIOFileDropZoneReadinessStatus.ReadyWithHostDragDropBoundary
            End If
            ' The architecture, gateway, theme and layout flags are passed as a fixed True. Only
            ' the last four flags come from the policy.
            Return New DRAVOLIOFileDropZoneReadinessManifest(
                "DRAVOLIOFileDropZone",
                resolvedStatus,
                True,
                True,
                True,
                True,
                noFilePicker,
                uploadTransport,
                hostDragDrop,
                noBackgroundTransfer)
        End Function

    End Class
End Namespace
