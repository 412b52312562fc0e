Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' Builds the food package DataSet (table "FoodItems": 14 fixed columns, then F1..Fn) and keeps it
    ''' in the data files as {"FIs": n, "Rows": [{column: value}]}, its column types and the Total
    ''' expression rebuilt on reading.
    ''' </summary>
    Public Class FoodPackageDataSet
        Inherits JsonConverter

#Region " Schema "

        ''' <summary>
        ''' The fixed columns, in the order the presenter reads them by index (0 CategoryID, 2 ItemID,
        ''' 5 Total, 6 CVV, 12 Direct; F1 at 14).
        ''' </summary>
        Public Shared ReadOnly FixedColumns As String() = {"CategoryID", "CategoryDescription", "ItemID", "ItemDescription", "Month", "Total", "CVV", "CanDirect", "UOM", "ContainerSizeCd", "MedDocID", "MedDocNr", "Direct", "ContainerDuplicationNr"}
        ''' <summary>
        ''' FixedTypes pairs with FixedColumns by index, so both arrays must keep the same length
        ''' and order; Create reads them together.
        ''' </summary>
        Private Shared ReadOnly FixedTypes As Type() = {GetType(Guid), GetType(String), GetType(Guid), GetType(String), GetType(String), GetType(Decimal), GetType(Boolean), GetType(Boolean), GetType(String), GetType(String), GetType(Guid), GetType(Object), GetType(Boolean), GetType(Int64)}

        ''' <summary>
        ''' fiCount sets how many F columns follow the 14 fixed ones; with 0 or a negative count the
        ''' loop adds no F columns.
        ''' </summary>
        Public Shared Function Create(ByVal fiCount As Integer) As DataSet
            Dim ds As New DataSet("RxFoodPackage")
            Dim table As DataTable = ds.Tables.Add("FoodItems")
            For i As Integer = 0 To FixedColumns.Length - 1
                table.Columns.Add(FixedColumns(i), FixedTypes(i))
            Next
            For fi As Integer = 1 To fiCount
                table.Columns.Add("F" & fi, GetType(Decimal))
            Next
            ' This runs after the F columns are added because SetTotalExpression sums the columns
            ' present at that moment. Called earlier, it would set Total to "0".
            SetTotalExpression(table)
            Return ds
        End Function

        ''' <summary>
        ''' Total is the sum of the F columns, "0" when there are none.
        ''' </summary>
        Public Shared Sub SetTotalExpression(ByVal table As DataTable)
            Dim parts As New List(Of String)
            ' Every column from index 14 on is treated as an F column. Example: with F1 and F2 the
            ' expression is "ISNULL(F1, 0) + ISNULL(F2, 0)", so an empty cell counts as 0 rather
            ' than emptying Total.
            For i As Integer = FixedColumns.Length To table.Columns.Count - 1
                parts.Add("ISNULL(" & table.Columns(i).ColumnName & ", 0)")
            Next
            table.Columns("Total").Expression = If(parts.Count = 0, "0", String.Join(" + ", parts))
        End Sub

#End Region

#Region " JsonConverter "

        Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
            ' Only the exact DataSet type matches, not derived types.
            Return objectType Is GetType(DataSet)
        End Function

        Public Overrides Sub WriteJson(ByVal writer As JsonWriter, ByVal value As Object, ByVal serializer As JsonSerializer)
            Dim table As DataTable = CType(value, DataSet).Tables(0)
            Dim rows As New JArray
            For Each row As DataRow In table.Rows
                ' Deleted rows are skipped because their current values cannot be read.
                If row.RowState = DataRowState.Deleted Then Continue For
                Dim item As New JObject
                For Each col As DataColumn In table.Columns
                    ' Total is left out because it is an expression column and cannot be assigned
                    ' on reading. Null cells are left out too, and a new row leaves them DBNull.
                    If col.ColumnName <> "Total" AndAlso Not row.IsNull(col) Then item.Add(col.ColumnName, JToken.FromObject(row(col)))
                Next
                rows.Add(item)
            Next
            ' FIs is the number of F columns; for example, 17 columns gives 3. ReadJson passes it
            ' to Create to rebuild the same schema.
            Dim result As New JObject From {{"FIs", table.Columns.Count - FixedColumns.Length}, {"Rows", rows}}
            result.WriteTo(writer)
        End Sub

        Public Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As JsonSerializer) As Object
            If reader.TokenType = JsonToken.Null Then Return Nothing
            Dim source As JObject = JObject.Load(reader)
            Dim ds As DataSet = Create(source.Value(Of Integer)("FIs"))
            Dim table As DataTable = ds.Tables(0)
            ' Each stored property must name a column of the rebuilt schema. Values are converted
            ' to the column's type, such as a Guid string to Guid, while the Object-typed MedDocNr
            ' column gets the JSON value's text.
            For Each item As JObject In source("Rows")
                Dim row As DataRow = table.NewRow()
                For Each prop As JProperty In item.Properties()
                    Dim col As DataColumn = table.Columns(prop.Name)
                    row(col) = If(col.DataType Is GetType(Object), CObj(prop.Value.ToString()), prop.Value.ToObject(col.DataType))
                Next
                table.Rows.Add(row)
            Next
            ' Loaded rows become Unchanged, so only later edits show as changes.
            ds.AcceptChanges()
            Return ds
        End Function

#End Region

    End Class

End Namespace
