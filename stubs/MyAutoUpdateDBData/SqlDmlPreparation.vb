' Stands in for the outside library MyAutoUpdateDBData: writes the rows of a DataTable to the database
' table of the same name, written from the parts' call sites. A column named "Old" + a key column holds
' that key's value before editing; those pairs name the key columns (else the DataTable's PrimaryKey).
Namespace MyAutoUpdateDBData
    Public NotInheritable Class EnumClass
        Public Enum SqlDMLType
            Insert
            Update
            Del
        End Enum
    End Class

    Public Class SqlDmlPreparation
        Public Property DataSource As DataTable
        Public Property SqlCn As SqlConnection
        Public Property SqlTrans As SqlTransaction
        Public Property SetSqlDMLType As EnumClass.SqlDMLType
        Public Property TableName As String

        ''' <summary>Runs the statement of SetSqlDMLType once for every row of DataSource, on SqlCn within SqlTrans.</summary>
        Public Sub UpdateData()
            Dim plan As New DmlPlan(DataSource, SetSqlDMLType, TableName)
            For Each row As DataRow In DataSource.Rows
                Using cm As New SqlCommand(plan.SqlText, SqlCn, SqlTrans)
                    plan.Bind(cm, row)
                    cm.ExecuteNonQuery()
                End Using
            Next
        End Sub
    End Class

    Public NotInheritable Class AutoGenSqlByDT
        ''' <summary>The statement that SqlDmlPreparation runs for each row of the table.</summary>
        Public Shared Function GetSqlTxtByDataTable(ByVal dt As DataTable, ByVal dmlType As EnumClass.SqlDMLType, Optional ByVal tableName As String = Nothing,
                                                    Optional ByVal sqlCn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing) As String
            Return New DmlPlan(dt, dmlType, If(tableName, dt.TableName)).SqlText
        End Function
    End Class

    Friend Class DmlPlan
        Public ReadOnly SqlText As String
        Private ReadOnly DataCols As New List(Of DataColumn)
        Private ReadOnly KeyCols As New List(Of DataColumn)
        Private ReadOnly Table As DataTable

        Public Sub New(ByVal dt As DataTable, ByVal dmlType As EnumClass.SqlDMLType, ByVal tableName As String)
            Table = dt
            For Each c As DataColumn In dt.Columns
                Dim isOld As Boolean = c.ColumnName.StartsWith("Old", StringComparison.OrdinalIgnoreCase) AndAlso dt.Columns.Contains(c.ColumnName.Substring(3))
                If isOld Then KeyCols.Add(dt.Columns(c.ColumnName.Substring(3))) Else DataCols.Add(c)
            Next
            If KeyCols.Count = 0 Then KeyCols.AddRange(dt.PrimaryKey)
            If dmlType <> EnumClass.SqlDMLType.Insert AndAlso KeyCols.Count = 0 Then Throw New InvalidOperationException("The table " & tableName & " names no key columns.")
            Dim where As String = String.Join(" AND ", KeyCols.Select(Function(k) "[" & k.ColumnName & "]=@Old" & k.Ordinal))
            Select Case dmlType
                Case EnumClass.SqlDMLType.Insert
                    SqlText = "INSERT INTO " & tableName & " (" & String.Join(", ", DataCols.Select(Function(c) "[" & c.ColumnName & "]")) &
                              ") VALUES (" & String.Join(", ", DataCols.Select(Function(c) "@p" & c.Ordinal)) & ")"
                Case EnumClass.SqlDMLType.Update
                    SqlText = "UPDATE " & tableName & " SET " & String.Join(", ", DataCols.Select(Function(c) "[" & c.ColumnName & "]=@p" & c.Ordinal)) & " WHERE " & where
                Case Else
                    SqlText = "DELETE FROM " & tableName & " WHERE " & where
            End Select
        End Sub

        ''' <summary>Binds the row's values; blank text is sent as NULL, and a key's old value falls back to its current one.</summary>
        Public Sub Bind(ByVal cm As SqlCommand, ByVal row As DataRow)
            Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
            For Each c As DataColumn In DataCols
                cm.Parameters.AddWithValue("@p" & c.Ordinal, ValueOf(row(c, version)))
            Next
            For Each k As DataColumn In KeyCols
                Dim oldCol As String = "Old" & k.ColumnName
                Dim old As Object = If(Table.Columns.Contains(oldCol), ValueOf(row(oldCol, version)), DBNull.Value)
                cm.Parameters.AddWithValue("@Old" & k.Ordinal, If(IsDBNull(old), ValueOf(row(k, version)), old))
            Next
        End Sub

        Private Shared Function ValueOf(ByVal v As Object) As Object
            If v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then Return DBNull.Value
            Return v
        End Function
    End Class
End Namespace
