' Holds one registered page: its trimmed id, title, group and description, plus the action that
' fills a layout builder. It builds the page on demand and keeps that build until it is
' invalidated or one of its controls is found disposed.
Namespace Application
   Friend NotInheritable Class DRAVOLIOApplicationPageRegistration
      Private ReadOnly _pageId As String
      Private ReadOnly _title As String
      Private ReadOnly _groupName As String
      Private ReadOnly _description As String
      Private ReadOnly _buildPage As Action(Of DRAVOLIOApplicationLayoutPageBuilder)
      Private _cachedPage As DRAVOLIOApplicationLayoutPageBuilder

      Friend Sub New(ByVal pageId As String,
                     ByVal title As String,
                     ByVal groupName As String,
                     ByVal description As String,
                     ByVal buildPage As Action(Of DRAVOLIOApplicationLayoutPageBuilder))
         ' Null inputs become empty strings and the others are trimmed, so grouping and lookups
         ' never see null or padded text.
         _pageId = NormalizePageId(pageId)
         _title = NormalizeText(title)
         _groupName = NormalizeText(groupName)
         _description = NormalizeText(description)
         _buildPage = buildPage
      End Sub

      Friend ReadOnly Property PageId() As String
         Get
            Return _pageId
         End Get
      End Property

      Friend ReadOnly Property Title() As String
         Get
            Return _title
         End Get
      End Property

      Friend ReadOnly Property GroupName() As String
         Get
            Return _groupName
         End Get
      End Property

      Friend ReadOnly Property Description() As String
         Get
            Return _description
         End Get
      End Property

      ''' <summary>
      ''' The group and description may be empty. Only the id, the title and the build action are
      ''' required.
      ''' </summary>
      Friend ReadOnly Property IsValid() As Boolean
         Get
            Return _pageId.Length > 0 AndAlso _title.Length > 0 AndAlso _buildPage IsNot Nothing
         End Get
      End Property

      ''' <summary>
      ''' Reuses the cached build unless any of its controls has been disposed. In that case the
      ''' build action runs again on a new builder.
      ''' </summary>
      Friend Function GetOrBuildPage() As DRAVOLIOApplicationLayoutPageBuilder
         If _cachedPage IsNot Nothing AndAlso ContainsDisposedControls(_cachedPage) Then
            _cachedPage = Nothing
         End If

         If _cachedPage Is Nothing Then
            Dim page As DRAVOLIOApplicationLayoutPageBuilder = New DRAVOLIOApplicationLayoutPageBuilder()
            _buildPage.Invoke(page)
            _cachedPage = page
         End If
         Return _cachedPage
      End Function

      Friend Shared Function ContainsDisposedControls(ByVal page As DRAVOLIOApplicationLayoutPageBuilder) As Boolean
         If page Is Nothing Then Return False

         Dim controls As List(Of Controls.DRAVOLIOControlBase) = New List(Of Controls.DRAVOLIOControlBase)()
         ' Collects every control the builder holds and reports True at the first one that is
         ' already disposed.
         page.CollectControls(controls)
         For Each control As Controls.DRAVOLIOControlBase In controls
            If control IsNot Nothing AndAlso control.IsDisposedInternal Then Return True
         Next
         Return False
      End Function

      ''' <summary>
      ''' Only drops the reference, so the next GetOrBuildPage builds afresh.
      ''' </summary>
      Friend Sub InvalidateCachedPage()
         _cachedPage = Nothing
      End Sub

      Friend Shared Function NormalizePageId(ByVal value As String) As String
         Return If(value, String.Empty).Trim()
      End Function

      Friend Shared Function NormalizeText(ByVal value As String) As String
         Return If(value, String.Empty).Trim()
      End Function
   End Class
End Namespace
