Imports Microsoft.VisualBasic
Imports System
Imports System.Data

Public Class DataSetHelper
	
	Public ds As DataSet
	Public Sub New(DataSet As DataSet)
		ds = DataSet
	End Sub
	Public Sub New()
		ds = Nothing
	End Sub
	Private Function ColumnEqual(A As Object, B As Object) As Boolean
		' Compares two values to see if they are equal. Also compares DBNULL.Value.
		' Note: If your DataTable contains object fields, then you must extend this
		' function to handle them in a meaningful way if you intend to group on them.
		If A Is DBNull.Value And B Is DBNull.Value Then
			' both are DBNull.Value
			Return True
		ElseIf A Is DBNull.Value Or B Is DBNull.Value Then
			' only one is DBNull.Value
			Return False
		Else
			' value type standard comparison
			Return (A = B)
		End If
	End Function
	Public Function SelectDistinct(TableName As String, SourceTable As DataTable, FieldName As String) As DataTable
		Dim dt As New DataTable(TableName)
		dt.Columns.Add(FieldName, SourceTable.Columns(FieldName).DataType)
		Dim LastValue As Object = Nothing, dr As DataRow
		For Each dr In SourceTable.[Select]("", FieldName)
			If LastValue Is Nothing OrElse Not (ColumnEqual(LastValue, dr(FieldName))) Then
				LastValue = dr(FieldName)
				dt.Rows.Add(New Object() {LastValue})
			End If
		Next
		If ds IsNot Nothing Then
			ds.Tables.Add(dt)
		End If
		Return dt
	End Function	
End Class
