' Writes a DataTable's edits back to the database table named by its TableName, using
' SqlDmlPreparation with the requested DML type. When CheckConnection reports that it began a
' transaction, this method owns that transaction and the connection: it commits on success, rolls
' back on any exception and closes both afterwards. Otherwise the caller keeps control of them.
Imports MyDBTools
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyAutoUpdateDBData


Partial Public Class actPayeeDtlTemp


    ''' <summary>
    ''' 將將輸入好之資料更新至DB
    ''' </summary>
    ''' <param name="parDT"></param>
    ''' <param name="parSqlDMLType"></param>
    Public Shared Sub AutoUpdateDataToDBSrv(ByRef parDT As DataTable, ByVal parSqlDMLType As EnumClass.SqlDMLType,
    Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' A True result means the transaction was started for this call. Only then do the commit,
        ' rollback, close and dispose below run, leaving a caller-supplied transaction untouched.
        Dim isBeginTrans = DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)

        Try
            Dim actPayeeDtlTmpDMLPre As New MyAutoUpdateDBData.SqlDmlPreparation
            With actPayeeDtlTmpDMLPre
                .DataSource = parDT
                .SqlCn = parSqlCn
                .SqlTrans = parSqlTrans
                .SetSqlDMLType = parSqlDMLType
                ' The target table comes from the DataTable itself, so a table returned by
                ' GetSelectDT is written to the prefix+"Select" table.
                .TableName = parDT.TableName
                .UpdateData()
            End With

            If isBeginTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If isBeginTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If isBeginTrans Then
                Call DBSQLTool.CloseCn(parSqlCn)
                Call parSqlTrans.Dispose()
            End If
        End Try
    End Sub

End Class
