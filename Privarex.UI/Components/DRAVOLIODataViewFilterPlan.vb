' Represents a parsed filter as an ordered, read-only list of tokens. Each token is either scoped
' to one column or applies generally, and each carries an operator that is either a text Contains
' or a comparison. The plan drops null tokens and tokens with a blank value when it is built, so
' IsActive and the lookup helpers only see tokens that carry a value.
Imports System.Collections.ObjectModel

Namespace Components
    Friend NotInheritable Class DRAVOLIODataViewFilterToken
        Private _ColumnKey As String
        Private _ValueText As String
        Private _OperatorKind As DRAVOLIODataViewFilterOperator
        Private _IsColumnScoped As Boolean
        Friend Sub New(ByVal columnKey As String, ByVal valueText As String, ByVal operatorKind As DRAVOLIODataViewFilterOperator, ByVal isColumnScoped As Boolean)
            ' A null key or value becomes an empty string, so later comparisons never meet
            ' Nothing.
            _ColumnKey = If(columnKey, String.Empty)
            _ValueText = If(valueText, String.Empty)
            _OperatorKind = operatorKind
            _IsColumnScoped = isColumnScoped
        End Sub

        Friend ReadOnly Property ColumnKey As String
            Get
                Return _ColumnKey
            End Get
        End Property

        Friend ReadOnly Property ValueText As String
            Get
                Return _ValueText
            End Get
        End Property


        Friend ReadOnly Property OperatorKind As DRAVOLIODataViewFilterOperator
            Get
                Return _OperatorKind
            End Get
        End Property

        Friend ReadOnly Property IsColumnScoped As Boolean
            Get
                Return _IsColumnScoped
            End Get
        End Property

        Friend ReadOnly Property IsComparison As Boolean
            Get
                ' Any operator other than Contains (the text search) makes this a comparison token.
                Return OperatorKind <> DRAVOLIODataViewFilterOperator.Contains
            End Get
        End Property
    End Class

    Friend NotInheritable Class DRAVOLIODataViewFilterPlan
        ''' <summary>
        ''' Shared inactive plan with no tokens.
        ''' </summary>
        Friend Shared ReadOnly Empty As New DRAVOLIODataViewFilterPlan(Array.Empty(Of DRAVOLIODataViewFilterToken)())
        Private ReadOnly _tokens As IReadOnlyList(Of DRAVOLIODataViewFilterToken)

#Region "Description: Initializes filter plan"
        ''' <summary>
        ''' Copies the tokens into a private list, so later changes to the caller's sequence don't
        ''' alter the plan. A token whose ValueText is empty or whitespace is dropped, so a plan
        ''' built only from such tokens is inactive.
        ''' </summary>
        Friend Sub New(ByVal tokens As IEnumerable(Of DRAVOLIODataViewFilterToken))
            Dim copied As New List(Of DRAVOLIODataViewFilterToken)()

            If tokens IsNot Nothing Then
                For Each token In tokens
                    If token Is Nothing Then Continue For
                    If String.IsNullOrWhiteSpace(token.ValueText) Then Continue For
                    copied.Add(token)
                Next
            End If

            _tokens = New ReadOnlyCollection(Of DRAVOLIODataViewFilterToken)(copied)
        End Sub
#End Region


#Region "Description: Gets filter tokens"
        Friend ReadOnly Property Tokens As IReadOnlyList(Of DRAVOLIODataViewFilterToken)
            Get
                Return _tokens
            End Get
        End Property
#End Region


#Region "Description: Gets whether plan is active"
        Friend ReadOnly Property IsActive As Boolean
            Get
                Return _tokens.Count > 0
            End Get
        End Property
#End Region


#Region "Description: Gets whether general token exists"
        ''' <summary>
        ''' True when any token applies across all columns rather than to a single column.
        ''' </summary>
        Friend ReadOnly Property HasGeneralToken As Boolean
            Get
                For Each token In _tokens
                    If token Is Nothing Then Continue For
                    If Not token.IsColumnScoped Then Return True
                Next

                Return False
            End Get
        End Property
#End Region


#Region "Description: Checks token for one column"
        ''' <summary>
        ''' The requested key is normalized, but token keys are compared as stored, ignoring case. A
        ''' key that normalizes to empty never matches.
        ''' </summary>
        Friend Function HasColumnToken(ByVal columnKey As String) As Boolean
            Dim key = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
            If key.Length = 0 Then Return False

            For Each token In _tokens
                If token Is Nothing Then Continue For
                If Not token.IsColumnScoped Then Continue For
                If String.Equals(token.ColumnKey, key, StringComparison.OrdinalIgnoreCase) Then Return True
            Next

            Return False
        End Function
#End Region


    End Class

End Namespace
