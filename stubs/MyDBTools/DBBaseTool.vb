' Stands in for the outside library MyDBTools (DBBaseTool, DBCreateTempDT, DBSqlBulkCopy, MyDB),
' written from the parts' call sites.
Imports MyDBTools.DBBaseTool

Namespace MyDBTools.DBBaseTool
    ''' <summary>The parameters handed to the DBSQLTool calls.</summary>
    Public Class ParameterCollection
        Inherits List(Of SqlParameter)
    End Class
End Namespace

Namespace MyDBTools
    ''' <summary>Temporary tables that hold a numbered copy of a query's rows, for paging.</summary>
    Public NotInheritable Class DBCreateTempDT
        ''' <summary>A table name made of the prefix and the current time, unique per call.</summary>
        Public Shared Function GetTempTableNameByDateTime(ByVal prefix As String) As String
            Static lastStamp As String, seq As Integer
            Dim stamp As String = Now.ToString("yyyyMMddHHmmssfff")
            SyncLock GetType(DBCreateTempDT)
                If stamp = lastStamp Then seq += 1 Else seq = 0
                lastStamp = stamp
                Return prefix & stamp & If(seq = 0, "", "_" & seq)
            End SyncLock
        End Function

        ''' <summary>
        ''' Copies the rows of the query into a new temporary table named after the prefix, adding the row number DataNo
        ''' (in the order the query returns them) when withDataNo is True. Returns the table's name.
        ''' </summary>
        Public Shared Function GetSqlTempDTName(ByVal sqlTxt As String, ByVal prefix As String, ByVal withDataNo As Boolean, ByVal orderTxt As String,
                                                ByRef sqlParams As ParameterCollection, ByRef sqlCn As SqlConnection, ByRef sqlTrans As SqlTransaction) As String
            Dim name As String = GetTempTableNameByDateTime(prefix)
            Dim numbering As String = If(withDataNo, "ROW_NUMBER() OVER (ORDER BY (SELECT 1)) AS DataNo, ", "")
            DBSQLTool.GetDBExec("SELECT " & numbering & "T.* INTO " & name & " FROM (" & sqlTxt & ") T", sqlParams, sqlCn, sqlTrans)
            Return name
        End Function

        Public Shared Sub DropSqlTempTable(ByVal tableName As String, ByRef sqlCn As SqlConnection, ByRef sqlTrans As SqlTransaction)
            DBSQLTool.GetDBExec("DROP TABLE " & tableName, Nothing, sqlCn, sqlTrans)
        End Sub
    End Class

    ''' <summary>Writes the rows of a DataTable into a new table of the default database.</summary>
    Public NotInheritable Class DBSqlBulkCopy
        Public Shared Sub InsertData(ByVal dt As DataTable, ByVal tableName As String)
            Dim cn As SqlConnection = DBSQLTool.NewCn()
            cn.Open()
            Try
                Dim cols As New List(Of String), vals As New List(Of String)
                For Each c As DataColumn In dt.Columns
                    cols.Add("[" & c.ColumnName & "] " & SqlTypeOf(c.DataType))
                    vals.Add("@p" & vals.Count)
                Next
                DBSQLTool.GetDBExec("CREATE TABLE " & tableName & " (" & String.Join(", ", cols) & ")", Nothing, cn)
                Dim insert As String = "INSERT INTO " & tableName & " VALUES (" & String.Join(", ", vals) & ")"
                For Each r As DataRow In dt.Rows
                    Dim pc As New ParameterCollection
                    For i As Integer = 0 To dt.Columns.Count - 1
                        pc.Add(New SqlParameter(vals(i), r(i)))
                    Next
                    DBSQLTool.GetDBExec(insert, pc, cn)
                Next
            Finally
                cn.Close()
            End Try
        End Sub

        Private Shared Function SqlTypeOf(ByVal t As Type) As String
            Select Case Type.GetTypeCode(t)
                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Byte, TypeCode.Boolean : Return "int"
                Case TypeCode.Int64 : Return "bigint"
                Case TypeCode.Decimal : Return "decimal(18,4)"
                Case TypeCode.Double, TypeCode.Single : Return "float"
                Case TypeCode.DateTime : Return "datetime"
                Case Else : Return "nvarchar(max)"
            End Select
        End Function
    End Class

    ''' <summary>Debug output of the SQL the parts build.</summary>
    Public Class MyDB
        Public Sub DebugOutCmd(ByVal tag As String, ByVal sqlTxt As String)
            Debug.WriteLine(tag & ": " & sqlTxt)
        End Sub
    End Class
End Namespace
