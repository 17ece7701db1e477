' Builds DataTable schema copies, DataView copies and filter-expression fragments for
' DataView.RowFilter and DataTable.Select. Clone_Table_Schema uses the ColumnProperties flags and
' Has_Flag to decide which column settings to copy. Select_Equal quotes its value through
' Select_Constant, which escapes strings through Select_Escape. No rows, constraints or keys are
' copied by any method here.
Imports System.Text.RegularExpressions

Public Class DataUtils
    ''' <summary>
    ''' A property is copied only if its flag is set in Clone and not set in No_Clone. Each new
    ''' column starts with DataColumn defaults. For example, Clone=All and No_Clone=Expression gives
    ''' computed columns with the same name and type as plain columns. If ColumnName is left out,
    ''' the columns keep the default names that Columns.Add() assigns, such as Column1 and Column2.
    ''' </summary>
    Public Shared Function Clone_Table_Schema(ByVal Src_Table As DataTable, Optional ByVal Clone As ColumnProperties = ColumnProperties.All, Optional ByVal No_Clone As ColumnProperties = 0) As DataTable

        Dim Dest_Table = New DataTable

        For Each src_column As DataColumn In Src_Table.Columns
            Dim dest_column = Dest_Table.Columns.Add()

            If (Has_Flag(Clone, ColumnProperties.AllowDBNull) And Not Has_Flag(No_Clone, ColumnProperties.AllowDBNull)) Then dest_column.AllowDBNull() = src_column.AllowDBNull
            If (Has_Flag(Clone, ColumnProperties.AutoIncrementStep) And Not Has_Flag(No_Clone, ColumnProperties.AutoIncrementStep)) Then dest_column.AutoIncrementStep() = src_column.AutoIncrementStep
            If (Has_Flag(Clone, ColumnProperties.Caption) And Not Has_Flag(No_Clone, ColumnProperties.Caption)) Then dest_column.Caption() = src_column.Caption
            If (Has_Flag(Clone, ColumnProperties.ColumnMapping) And Not Has_Flag(No_Clone, ColumnProperties.ColumnMapping)) Then dest_column.ColumnMapping() = src_column.ColumnMapping
            If (Has_Flag(Clone, ColumnProperties.ColumnName) And Not Has_Flag(No_Clone, ColumnProperties.ColumnName)) Then dest_column.ColumnName() = src_column.ColumnName

            ' DataType is copied before DefaultValue and Expression, so those settings are applied
            ' to a column that already has the source type.
            If (Has_Flag(Clone, ColumnProperties.DataType) And Not Has_Flag(No_Clone, ColumnProperties.DataType)) Then dest_column.DataType() = src_column.DataType
            If (Has_Flag(Clone, ColumnProperties.DefaultValue) And Not Has_Flag(No_Clone, ColumnProperties.DefaultValue)) Then dest_column.DefaultValue() = src_column.DefaultValue
            If (Has_Flag(Clone, ColumnProperties.Expression) And Not Has_Flag(No_Clone, ColumnProperties.Expression)) Then dest_column.Expression() = src_column.Expression
            If (Has_Flag(Clone, ColumnProperties.MaxLength) And Not Has_Flag(No_Clone, ColumnProperties.MaxLength)) Then dest_column.MaxLength() = src_column.MaxLength

            If (Has_Flag(Clone, ColumnProperties.Namespace) And Not Has_Flag(No_Clone, ColumnProperties.Namespace)) Then dest_column.Namespace() = src_column.Namespace
            If (Has_Flag(Clone, ColumnProperties.Prefix) And Not Has_Flag(No_Clone, ColumnProperties.Prefix)) Then dest_column.Prefix() = src_column.Prefix
            If (Has_Flag(Clone, ColumnProperties.ReadOnly) And Not Has_Flag(No_Clone, ColumnProperties.ReadOnly)) Then dest_column.ReadOnly() = src_column.ReadOnly
            If (Has_Flag(Clone, ColumnProperties.Unique) And Not Has_Flag(No_Clone, ColumnProperties.Unique)) Then dest_column.Unique() = src_column.Unique
        Next

        Return Dest_Table
    End Function

    ''' <summary>
    ''' The new view reads the same table object, not a copy, so row changes show through both
    ''' views. Only the filter and sort settings are carried over.
    ''' </summary>
    Public Shared Function Clone_View(ByVal view As DataView) As DataView
        Dim new_view As New DataView(view.Table)
        new_view.RowFilter = view.RowFilter
        new_view.RowStateFilter = view.RowStateFilter
        new_view.Sort = view.Sort
        new_view.ApplyDefaultSort = view.ApplyDefaultSort
        Return new_view
    End Function

    <Flags()> _
    Public Enum ColumnProperties
        ''' <summary>
        ''' &amp;H3FFF is the OR of the fourteen single-bit members below, bits &amp;H1 through
        ''' &amp;H2000.
        ''' </summary>
        All = &H3FFF

        AllowDBNull = &H1
        AutoIncrementStep = &H2
        AutoIncrementSeed = &H4
        Caption = &H8
        ColumnMapping = &H10
        ColumnName = &H20
        DataType = &H40
        DefaultValue = &H80
        Expression = &H100
        MaxLength = &H200
        [Namespace] = &H400
        Prefix = &H800
        [ReadOnly] = &H1000
        Unique = &H2000
    End Enum
#Region "SQL Select presentation"
    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted literal in a filter
    ''' expression. For example, O'Brien becomes O''Brien.
    ''' </summary>
    Public Shared Function Select_Escape(ByVal value As String) As String
        Return Regex.Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Integer types are emitted bare. Decimal and Double use the invariant culture, so 1.5 is
    ''' written with a '.' even where the current culture uses a comma. Any other type, such as
    ''' Single, Byte or DateTime, becomes a quoted, escaped string of its ToString. A Nothing value
    ''' throws NullReferenceException at the first GetType call.
    ''' </summary>
    Public Shared Function Select_Constant(ByVal value As Object) As String
        If value.GetType Is GetType(Int16) Then
            Return value.ToString
        ElseIf value.GetType Is GetType(Int32) Then
            Return value.ToString
        ElseIf value.GetType Is GetType(Int64) Then
            Return value.ToString
        ElseIf value.GetType Is GetType(UInt16) Then
            Return value.ToString
        ElseIf value.GetType Is GetType(UInt32) Then
            Return value.ToString
        ElseIf value.GetType Is GetType(UInt64) Then
            Return value.ToString
        ElseIf value.GetType Is GetType(Decimal) Then
            Return CDec(value).ToString(System.Globalization.CultureInfo.InvariantCulture)
        ElseIf value.GetType Is GetType(Double) Then
            Return CDbl(value).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Else
            Return "'" & Select_Escape(value.ToString) & "'"
        End If
    End Function

    ''' <summary>
    ''' Example: Select_Equal("Id", 5) gives Id=5, and Select_Equal("Name", "O'Brien") gives
    ''' Name='O''Brien'. The column name is inserted as given.
    ''' </summary>
    Public Shared Function Select_Equal(ByVal col As String, ByVal value As Object) As String
        Return col & "=" & Select_Constant(value)
    End Function
#End Region

    ''' <summary>
    ''' True only when every bit of Flag is set in Flags. With the default No_Clone of 0, the test
    ''' is false for any single flag, so nothing is excluded.
    ''' </summary>
    Private Shared Function Has_Flag(ByVal Flags As ColumnProperties, ByVal Flag As ColumnProperties) As Boolean
        Return (Flags And Flag) = Flag
    End Function

End Class
