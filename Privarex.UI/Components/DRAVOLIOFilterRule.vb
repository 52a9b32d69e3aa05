' Holds one filter rule as a mutable object with a field name, an operator, value text and an
' enabled flag. Values given to the parameterized constructor, Create and the With methods are
' routed through DRAVOLIOFilterBuilderPolicy. The With methods change the current instance and
' return it so calls can be chained. Clone gives a separate instance, and ToString hands the
' summary text to the policy class.
Option Strict On
Option Explicit On

Namespace Components

    ''' <summary>
    ''' Represents a single filter rule used by the filter composition model.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFilterRule

        Private _FieldName As String

        ''' <summary>
        ''' The property setters store values exactly as given. Only the parameterized constructor
        ''' and the With methods pass them through DRAVOLIOFilterBuilderPolicy.
        ''' </summary>
        Public Property FieldName As String
            Get
                Return _FieldName
            End Get
            Set(ByVal value As String)
                _FieldName = value
            End Set
        End Property

        Private _FilterOperator As DRAVOLIOFilterOperator

        Public Property FilterOperator As DRAVOLIOFilterOperator
            Get
                Return _FilterOperator
            End Get
            Set(ByVal value As DRAVOLIOFilterOperator)
                _FilterOperator = value
            End Set
        End Property

        Private _ValueText As String

        Public Property ValueText As String
            Get
                Return _ValueText
            End Get
            Set(ByVal value As String)
                _ValueText = value
            End Set
        End Property

        Private _IsEnabled As Boolean

        Public Property IsEnabled As Boolean
            Get
                Return _IsEnabled
            End Get
            Set(ByVal value As Boolean)
                _IsEnabled = value
            End Set
        End Property

        ''' <summary>
        ''' Assigns defaults straight to the properties, so "Field", Equals, an empty value and an
        ''' enabled state are stored without policy normalization.
        ''' </summary>
        Public Sub New()
            FieldName = "Field"
            FilterOperator = DRAVOLIOFilterOperator.Equals
            ValueText = String.Empty
            IsEnabled = True
        End Sub

        ''' <summary>
        ''' Each argument is normalized on its own, and isEnabled is stored as given. An omitted
        ''' valueText arrives as Nothing, and NormalizeValueText decides what is stored for it.
        ''' </summary>
        Public Sub New(ByVal fieldName As String,
                       ByVal filterOperator As DRAVOLIOFilterOperator,
                       Optional ByVal valueText As String = Nothing,
                       Optional ByVal isEnabled As Boolean = True)
            Me.FieldName = DRAVOLIOFilterBuilderPolicy.NormalizeFieldName(fieldName)
            Me.FilterOperator = DRAVOLIOFilterBuilderPolicy.NormalizeOperator(filterOperator)
            Me.ValueText = DRAVOLIOFilterBuilderPolicy.NormalizeValueText(valueText)
            Me.IsEnabled = isEnabled
        End Sub

        ''' <summary>
        ''' Always creates an enabled rule, the same as calling the constructor with isEnabled set
        ''' to True.
        ''' </summary>
        Public Shared Function Create(ByVal fieldName As String,
                                      ByVal filterOperator As DRAVOLIOFilterOperator,
                                      Optional ByVal valueText As String = Nothing) As DRAVOLIOFilterRule

            Return New DRAVOLIOFilterRule(fieldName, filterOperator, valueText, True)

        End Function

        ''' <summary>
        ''' Passes the current values back through the constructor, so the copy holds normalized
        ''' values even when the original's properties were set directly.
        ''' </summary>
        Public Function Clone() As DRAVOLIOFilterRule

            Return New DRAVOLIOFilterRule(FieldName, FilterOperator, ValueText, IsEnabled)

        End Function

        ''' <summary>
        ''' Changes this instance instead of a copy, so every holder of the reference sees the
        ''' change; call Clone first to keep the original.
        ''' </summary>
        Public Function WithEnabled(ByVal value As Boolean) As DRAVOLIOFilterRule

            IsEnabled = value
            Return Me

        End Function

        Public Function WithValue(ByVal value As String) As DRAVOLIOFilterRule

            ValueText = DRAVOLIOFilterBuilderPolicy.NormalizeValueText(value)
            Return Me

        End Function

        Public Function WithOperator(ByVal value As DRAVOLIOFilterOperator) As DRAVOLIOFilterRule

            FilterOperator = DRAVOLIOFilterBuilderPolicy.NormalizeOperator(value)
            Return Me

        End Function

        ''' <summary>
        ''' The summary format comes entirely from BuildRuleSummary, which receives the whole rule.
        ''' </summary>
        Public Overrides Function ToString() As String

            Return DRAVOLIOFilterBuilderPolicy.BuildRuleSummary(Me)

        End Function

    End Class

End Namespace
