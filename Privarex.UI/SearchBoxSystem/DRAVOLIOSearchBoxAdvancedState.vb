Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace SearchBoxSystem
    ''' <summary>
    ''' Suggestions, recent searches and filter tokens behind an advanced search box. Texts are
    ''' trimmed and compared ignoring case; the Add and Clear methods report whether anything
    ''' changed, so the owner repaints only then.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSearchBoxAdvancedState
        Private Const DefaultMaxRecentSearches As Integer = 10

        Private ReadOnly _suggestions As New List(Of String)()
        Private ReadOnly _recentSearches As New List(Of String)()
        Private ReadOnly _filterTokens As New List(Of String)()
        Private _maxRecentSearches As Integer = DefaultMaxRecentSearches

        ''' <summary>
        ''' At least 1. Lowering it drops the oldest recent searches at once.
        ''' </summary>
        Friend Property MaxRecentSearches As Integer
            Get
                Return _maxRecentSearches
            End Get
            Set(value As Integer)
                _maxRecentSearches = Math.Max(1, value)
                TrimRecentSearches()
            End Set
        End Property

        Friend ReadOnly Property SuggestionCount As Integer
            Get
                Return _suggestions.Count
            End Get
        End Property

        Friend ReadOnly Property RecentSearchCount As Integer
            Get
                Return _recentSearches.Count
            End Get
        End Property

        Friend ReadOnly Property FilterTokenCount As Integer
            Get
                Return _filterTokens.Count
            End Get
        End Property

        ''' <summary>
        ''' Replaces the suggestions; blanks and repeats are dropped, order is kept.
        ''' </summary>
        Friend Sub SetSuggestions(values As IEnumerable(Of String))
            _suggestions.Clear()
            If values Is Nothing Then Return

            For Each value As String In values
                AddSuggestion(value)
            Next
        End Sub

        Friend Function AddSuggestion(value As String) As Boolean
            Dim text As String = Normalize(value)
            If text.Length = 0 OrElse IndexOfText(_suggestions, text) >= 0 Then Return False

            _suggestions.Add(text)
            Return True
        End Function

        Friend Function ClearSuggestions() As Boolean
            If _suggestions.Count = 0 Then Return False
            _suggestions.Clear()
            Return True
        End Function

        ''' <summary>
        ''' The newest search goes first; searching again for an earlier text moves it to the
        ''' front. The list keeps at most MaxRecentSearches entries.
        ''' </summary>
        Friend Function AddRecentSearch(value As String) As Boolean
            Dim text As String = Normalize(value)
            If text.Length = 0 Then Return False

            Dim existing As Integer = IndexOfText(_recentSearches, text)
            If existing = 0 AndAlso String.Equals(_recentSearches(0), text, StringComparison.Ordinal) Then Return False
            If existing >= 0 Then _recentSearches.RemoveAt(existing)

            _recentSearches.Insert(0, text)
            TrimRecentSearches()
            Return True
        End Function

        Friend Function ClearRecentSearches() As Boolean
            If _recentSearches.Count = 0 Then Return False
            _recentSearches.Clear()
            Return True
        End Function

        ''' <summary>
        ''' Adds a "column:value" token for the DataView filter parser; a value with spaces is
        ''' quoted. False when either part is blank or the token is already present.
        ''' </summary>
        Friend Function AddColumnFilter(columnKey As String, valueText As String) As Boolean
            Dim key As String = Normalize(columnKey)
            Dim value As String = Normalize(valueText).Replace("""", String.Empty)
            If key.Length = 0 OrElse value.Length = 0 Then Return False

            If value.IndexOf(" "c) >= 0 OrElse value.IndexOf(ControlChars.Tab) >= 0 Then
                value = """" & value & """"
            End If

            Return AddFilterToken(key & ":" & value)
        End Function

        ''' <summary>
        ''' Adds a raw filter expression such as "qty&gt;=5", kept as typed (trimmed).
        ''' </summary>
        Friend Function AddFilterExpression(expressionText As String) As Boolean
            Return AddFilterToken(Normalize(expressionText))
        End Function

        Friend Function ClearFilterTokens() As Boolean
            If _filterTokens.Count = 0 Then Return False
            _filterTokens.Clear()
            Return True
        End Function

        ''' <summary>
        ''' The typed text followed by every filter token, separated by spaces, as the DataView
        ''' filter text.
        ''' </summary>
        Friend Function BuildEffectiveSearchText(text As String) As String
            Dim parts As New List(Of String)()
            Dim typed As String = Normalize(text)
            If typed.Length > 0 Then parts.Add(typed)
            parts.AddRange(_filterTokens)
            Return String.Join(" ", parts)
        End Function

        ''' <summary>
        ''' Rows for the suggestion popup: with empty text the recent searches and then the
        ''' suggestions; otherwise the suggestions, then the recent searches, that contain the
        ''' text. No repeats, at most limit rows.
        ''' </summary>
        Friend Function BuildSuggestionPopupItems(text As String, limit As Integer) As IReadOnlyList(Of String)
            Dim query As String = Normalize(text)
            Dim items As New List(Of String)()
            Dim sources As List(Of String)() = If(query.Length = 0,
                                                  New List(Of String)() {_recentSearches, _suggestions},
                                                  New List(Of String)() {_suggestions, _recentSearches})

            For Each source As List(Of String) In sources
                For Each candidate As String In source
                    If items.Count >= limit Then Return items.AsReadOnly()
                    If query.Length > 0 AndAlso candidate.IndexOf(query, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                    If IndexOfText(items, candidate) >= 0 Then Continue For
                    items.Add(candidate)
                Next
            Next

            Return items.AsReadOnly()
        End Function

        ''' <summary>
        ''' Ready only when suggestions, recent searches and filter tokens are all in use and the
        ''' owner reports its grid and binding routes and no second search path. The first gap
        ''' found is the status.
        ''' </summary>
        Friend Function CreateReadinessManifest(hasDataGridRoute As Boolean,
                                                hasBindingRoute As Boolean,
                                                isSingleSearchPath As Boolean) As DRAVOLIOSearchBoxAdvancedReadinessManifest
            Dim status As DRAVOLIOSearchBoxAdvancedReadinessStatus = DRAVOLIOSearchBoxAdvancedReadinessStatus.Ready

            If _suggestions.Count = 0 Then
                status = DRAVOLIOSearchBoxAdvancedReadinessStatus.MissingSuggestionRoute
            ElseIf _recentSearches.Count = 0 Then
                status = DRAVOLIOSearchBoxAdvancedReadinessStatus.MissingRecentSearchRoute
            ElseIf _filterTokens.Count = 0 Then
                status = DRAVOLIOSearchBoxAdvancedReadinessStatus.MissingFilterRoute
            ElseIf Not hasDataGridRoute Then
                status = DRAVOLIOSearchBoxAdvancedReadinessStatus.MissingDataGridRoute
            ElseIf Not hasBindingRoute Then
                status = DRAVOLIOSearchBoxAdvancedReadinessStatus.MissingBindingRoute
            ElseIf Not isSingleSearchPath Then
                status = DRAVOLIOSearchBoxAdvancedReadinessStatus.ParallelSearchPathDetected
            End If

            Return New DRAVOLIOSearchBoxAdvancedReadinessManifest(status)
        End Function

        Private Function AddFilterToken(token As String) As Boolean
            If token.Length = 0 OrElse IndexOfText(_filterTokens, token) >= 0 Then Return False
            _filterTokens.Add(token)
            Return True
        End Function

        Private Sub TrimRecentSearches()
            While _recentSearches.Count > _maxRecentSearches
                _recentSearches.RemoveAt(_recentSearches.Count - 1)
            End While
        End Sub

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        Private Shared Function IndexOfText(list As List(Of String), text As String) As Integer
            Return list.FindIndex(Function(item) String.Equals(item, text, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class
End Namespace
