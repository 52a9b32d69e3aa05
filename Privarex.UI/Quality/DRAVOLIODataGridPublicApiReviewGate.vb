' Verifies by reflection that DRAVOLIODataView and DRAVOLIODataGrid expose the members callers
' rely on and hide the ones meant to stay internal. Passes checks the view first and checks the
' grid only if the view passes. Each surface method returns False at its first unmet requirement.
' Four small helpers do the lookups, all against public instance members, so a Shared member of
' the same name is neither required nor rejected.
Imports System.Reflection
Imports Privarex.UI.Components
Imports Privarex.UI.Controls

Namespace Quality
    ''' <summary>
    ''' Release check on the public API of DRAVOLIODataView and DRAVOLIODataGrid. Required members must be
    ''' present and internal ones must not be public. Only names are checked, not signatures.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridPublicApiReviewGate
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Return DataViewSurfacePasses() AndAlso DataGridSurfacePasses()
        End Function

        Private Shared Function DataViewSurfacePasses() As Boolean
            Dim dataViewType As Type = GetType(DRAVOLIODataView)

            ' Columns and Rows must be get-only and typed exactly as IReadOnlyList of the column
            ' or row class.
            If Not IsReadOnlyListProperty(dataViewType, "Columns", GetType(DRAVOLIODataGridColumn)) Then
                Return False
            End If

            If Not IsReadOnlyListProperty(dataViewType, "Rows", GetType(DRAVOLIODataGridRow)) Then
                Return False
            End If

            ' The Changed event must exist and use the non-generic EventHandler delegate; a
            ' generic or custom handler type fails.
            If dataViewType.GetEvent("Changed", BindingFlags.Instance Or BindingFlags.Public) Is Nothing Then
                Return False
            End If

            If dataViewType.GetEvent("Changed", BindingFlags.Instance Or BindingFlags.Public).EventHandlerType IsNot GetType(EventHandler) Then
                Return False
            End If

            ' GetMethod given a name alone raises AmbiguousMatchException when that name is
            ' overloaded, so each method required here needs a single public instance overload for
            ' the check to return a value.
            If Not HasPublicMethod(dataViewType, "AddColumn") Then
                Return False
            End If

            If Not HasPublicMethod(dataViewType, "AddRow") Then
                Return False
            End If

            If Not HasPublicMethod(dataViewType, "AddRows") Then
                Return False
            End If

            If Not HasPublicMethod(dataViewType, "ReplaceRows") Then
                Return False
            End If

            If Not HasPublicMethod(dataViewType, "DeferRefresh") Then
                Return False
            End If

            If Not HasPublicMethod(dataViewType, "SetFilterText") Then
                Return False
            End If

            If Not HasPublicMethod(dataViewType, "SortByColumn") Then
                Return False
            End If

            If Not HasPublicMethod(dataViewType, "ClearSort") Then
                Return False
            End If

            If Not HasPublicMethod(dataViewType, "Refresh") Then
                Return False
            End If

            ' These names must not appear as public instance members of any kind: method,
            ' property, field or event.
            If HasPublicMember(dataViewType, "ResetRuntimeSwitch") Then
                Return False
            End If

            If HasPublicMember(dataViewType, "ApplyRuntimeEnvironmentStamp") Then
                Return False
            End If

            If HasPublicMember(dataViewType, "CultureSnapshot") Then
                Return False
            End If

            Return True
        End Function

        Private Shared Function DataGridSurfacePasses() As Boolean
            Dim dataGridType As Type = GetType(DRAVOLIODataGrid)

            ' IsAssignableFrom accepts the interface whether the grid implements it directly or
            ' through a base class.
            If Not GetType(IMASControlRuntimeServicesConsumer).IsAssignableFrom(dataGridType) Then
                Return False
            End If

            If dataGridType.GetEvent("SelectionChanged", BindingFlags.Instance Or BindingFlags.Public) Is Nothing Then
                Return False
            End If

            If dataGridType.GetEvent("SelectionChanged", BindingFlags.Instance Or BindingFlags.Public).EventHandlerType IsNot GetType(EventHandler) Then
                Return False
            End If

            ' CellValueChanged only has to exist; unlike SelectionChanged, its delegate type is
            ' not checked.
            If dataGridType.GetEvent("CellValueChanged", BindingFlags.Instance Or BindingFlags.Public) Is Nothing Then
                Return False
            End If

            ' These properties are checked for existence only, with no test of their type or
            ' whether they can be written.
            If Not HasPublicProperty(dataGridType, "DataView") Then
                Return False
            End If

            If Not HasPublicProperty(dataGridType, "SummaryFooterMode") Then
                Return False
            End If

            If Not HasPublicProperty(dataGridType, "SummaryAutoPreparationRowLimit") Then
                Return False
            End If

            If Not HasPublicMethod(dataGridType, "SetDataView") Then
                Return False
            End If

            If Not HasPublicMethod(dataGridType, "BeginCellEdit") Then
                Return False
            End If

            If Not HasPublicMethod(dataGridType, "CommitCellEdit") Then
                Return False
            End If

            If Not HasPublicMethod(dataGridType, "CancelCellEdit") Then
                Return False
            End If

            If Not HasPublicMethod(dataGridType, "CopySelectionText") Then
                Return False
            End If

            If HasPublicMember(dataGridType, "ResetRuntimeSwitch") Then
                Return False
            End If

            If HasPublicMember(dataGridType, "CreateAccessibilitySnapshot") Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Requires a public instance property that can be read but not written, declared exactly
        ''' as IReadOnlyList(Of itemType); a property declared as List(Of itemType) fails even
        ''' though List implements that interface.
        ''' </summary>
        Private Shared Function IsReadOnlyListProperty(ownerType As Type, propertyName As String, itemType As Type) As Boolean
            Dim property_info As PropertyInfo = ownerType.GetProperty(propertyName, BindingFlags.Instance Or BindingFlags.Public)
            If property_info Is Nothing OrElse Not property_info.CanRead OrElse property_info.CanWrite Then
                Return False
            End If

            Dim propertyType_value As Type = property_info.PropertyType
            If propertyType_value Is Nothing OrElse Not propertyType_value.IsGenericType Then
                Return False
            End If

            If propertyType_value.GetGenericTypeDefinition() IsNot GetType(IReadOnlyList(Of )) Then
                Return False
            End If

            Dim args = propertyType_value.GetGenericArguments()
            Return args IsNot Nothing AndAlso args.Length = 1 AndAlso args(0) Is itemType
        End Function

        Private Shared Function HasPublicProperty(ownerType As Type, propertyName As String) As Boolean
            Return ownerType.GetProperty(propertyName, BindingFlags.Instance Or BindingFlags.Public) IsNot Nothing
        End Function

        Private Shared Function HasPublicMethod(ownerType As Type, methodName As String) As Boolean
            Return ownerType.GetMethod(methodName, BindingFlags.Instance Or BindingFlags.Public) IsNot Nothing
        End Function

        ''' <summary>
        ''' GetMember returns an empty array when nothing matches, so any positive length means a
        ''' public instance member of that name exists.
        ''' </summary>
        Private Shared Function HasPublicMember(ownerType As Type, memberName As String) As Boolean
            Return ownerType.GetMember(memberName, BindingFlags.Instance Or BindingFlags.Public).Length > 0
        End Function
    End Class
End Namespace
