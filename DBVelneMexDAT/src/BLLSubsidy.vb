Imports System.EventArgs
Imports System.Data.SqlClient
Imports MyToolFun.SQLDBTool
Imports ToolsFun.MsDbFun

''' <summary>
''' Runs subsidy-category queries built by DALSubsidy, either on a connection it opens itself or on
''' one a caller passes in.
''' </summary>
Public Class BLLSubsidy
    Dim objCn As SqlConnection
    Dim objTrans As SqlTransaction
    Dim objCm As SqlCommand
    Dim objOwnCn As Boolean

    ''' <summary>
    ''' Opens its own connection and records ownership, so GetSelectData closes it after each query.
    ''' </summary>
    Sub New()
        objCn = NewConn()
        objOwnCn = True
    End Sub
    ''' <summary>
    ''' Uses a caller's connection and optional transaction and command; objOwnCn keeps its Boolean
    ''' default of False, so the caller stays responsible for closing the connection.
    ''' </summary>
    Sub New(ByVal parCn As SqlConnection, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parCm As SqlCommand = Nothing)
        objCn = parCn
        objTrans = parTrans
        objCm = parCm
    End Sub


    Public Function GetSelectData(Optional ByVal parCodCodeVer As Integer = Nothing, _
                        Optional ByVal parSubCatCode As String = Nothing, _
                               Optional ByVal parSelectTxt As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, _
                               Optional ByVal parOrderTxt As String = Nothing, _
                               Optional ByRef parSqlCm As SqlCommand = Nothing, _
                               Optional ByRef parCn As SqlConnection = Nothing, _
                               Optional ByRef parTrans As SqlTransaction = Nothing) As DataTable
        Try
            Dim pc As New ParameterCollection
            Dim sp As SqlParameter
            ' Only a positive version and a non-empty subcategory code add parameters, matching
            ' the And clauses DALSubsidy.GetSelectSql appends for the same arguments.
            If parCodCodeVer > 0 Then
                sp = New SqlParameter("@parCodCodeVer", SqlDbType.SmallInt, 0)
                sp.Value = parCodCodeVer
                pc.Add(sp)
            End If
            If parSubCatCode <> Nothing Then
                sp = New SqlParameter("@parSubCatCode", SqlDbType.VarChar, 0)
                sp.Value = parSubCatCode
                pc.Add(sp)
            End If
            Dim cm As SqlCommand = CreateSqlCommand(DALSubsidy.GetSelectSql(parCodCodeVer, parSubCatCode, parSelectTxt, parWhereTxt, parOrderTxt), pc)
            Return GetDbTable(cm)
        Catch ex As System.Exception
            Throw ex
        Finally
            ' Closing is limited to connections this instance opened.
            If objOwnCn Then CloseConn(objCn)
        End Try
    End Function


End Class
