Imports DB.VelvaVio.DAT.DataModule
Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports DB.VelvaVio.DAT.DataModule.actMain1Ass

Namespace Global.DB.VelvaVio.DAT.DAL
''' <summary>
''' Shared data access for actMain1Ass (the inspection members of a case line). Each write can run
''' on the caller's connection and transaction or open its own.
''' </summary>
Public Class ActMain1Ass

    ''' <summary>
    ''' Each key condition starts with And, so the Where 1=1 prefix lets any condition line be added
    ''' or removed on its own. Both statements filter on the same four columns (acmYear, acmNo,
    ''' acmNo1, assNo), so the Update and the Delete match the same rows.
    ''' </summary>
    Private Shared Function GetDeleteSql() As String
        Dim sql As String

        ' The row is first stamped with the deleting user and time, then removed in the same
        ' batch; both statements bind the same four key parameters.
        sql = "" & _
        " Update actMain1Ass Set " & vbCrLf & _
        "assModifyDTime = @parassModifyDTime" & vbCrLf & _
        ", assModifyUser = @parassModifyUser" & vbCrLf & _
        " Where 1=1 " & vbCrLf & _
        " And acmYear = @paracmYear" & vbCrLf & _
        " And acmNo = @paracmNo" & vbCrLf & _
        " And acmNo1 = @paracmNo1" & vbCrLf & _
        " And assNo = @parassNo" & vbCrLf & _
        "; " & vbCrLf & _
        " Delete From actMain1Ass" & vbCrLf & _
        " Where 1=1 " & vbCrLf & _
        " And acmYear = @paracmYear" & vbCrLf & _
        " And acmNo = @paracmNo" & vbCrLf & _
        " And acmNo1 = @paracmNo1" & vbCrLf & _
        " And assNo = @parassNo" & vbCrLf & _
        "; "

        Return sql
    End Function

    ''' <summary>
    ''' The column list and the Values list pair up by position. A new column needs an entry in both
    ''' at the same place, plus a matching parameter added in InsertData. The eleven columns here
    ''' match the eleven parameters InsertData adds.
    ''' </summary>
    Private Shared Function GetInsertSql() As String
        Dim sql As String

        sql = "" & _
        " Insert Into actMain1Ass ( " & vbCrLf & _
        "acmYear , acmNo , acmNo1 , assNo" & vbCrLf & _
        " , acmMoney , assMoney , assWorkUnitNo , assWorkUserNo" & vbCrLf & _
        " , assMemo , assModifyDTime , assModifyUser" & vbCrLf & _
        "                                  ) Values (" & vbCrLf & _
        "@paracmYear , @paracmNo , @paracmNo1 , @parassNo" & vbCrLf & _
        " , @paracmMoney , @parassMoney , @parassWorkUnitNo , @parassWorkUserNo" & vbCrLf & _
        " , @parassMemo , @parassModifyDTime , @parassModifyUser" & vbCrLf & _
        "                            )"

        Return sql
    End Function


    ''' <summary>
    ''' Returns "Y" on success and rethrows any failure. The Double amounts default to Nothing,
    ''' which Visual Basic turns into 0, so leaving out parAcmMoney binds 0, not a database null.
    ''' The connection arguments are ByRef so that the command, connection and transaction passed
    ''' through CheckConnection are the ones run, committed and released below.
    ''' </summary>
    Public Shared Function InsertData(ByVal parAcmYear As Integer _
                                    , ByVal parAcmNo As Integer _
                                    , ByVal parAcmNo1 As Integer _
                                    , ByVal parAssNo As Integer _
                                    , Optional ByVal parAcmMoney As Double = Nothing _
                                    , Optional ByVal parAssMoney As Double = Nothing _
                                    , Optional ByVal parAssWorkUnitNo As String = Nothing _
                                    , Optional ByVal parAssWorkUserNo As String = Nothing _
                                    , Optional ByVal parAssMemo As String = Nothing _
                                    , Optional ByVal parAssModifyDTime As String = Nothing _
                                    , Optional ByVal parAssModifyUser As String = Nothing _
                                    , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                    ) As String

        Dim paramCollection As New ParameterCollection
        Dim ifCnOpen As Boolean

        ' The parameters are collected first because CheckConnection takes the collection together
        ' with the SQL text.
        paramCollection.Add(TableDBParameter.acmYear(parAcmYear))
        paramCollection.Add(TableDBParameter.acmNo(parAcmNo))
        paramCollection.Add(TableDBParameter.acmNo1(parAcmNo1))
        paramCollection.Add(TableDBParameter.assNo(parAssNo))
        paramCollection.Add(TableDBParameter.acmMoney(parAcmMoney))
        paramCollection.Add(TableDBParameter.assMoney(parAssMoney))
        paramCollection.Add(TableDBParameter.assWorkUnitNo(parAssWorkUnitNo))
        paramCollection.Add(TableDBParameter.assWorkUserNo(parAssWorkUserNo))
        paramCollection.Add(TableDBParameter.assMemo(parAssMemo))
        paramCollection.Add(TableDBParameter.assModifyDTime(parAssModifyDTime))
        paramCollection.Add(TableDBParameter.assModifyUser(parAssModifyUser))

        ' When CheckConnection returns True, this method owns the connection and transaction and
        ' commits, rolls back and releases them itself; otherwise the caller does.
        ifCnOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paramCollection, ActMain1Ass.GetInsertSql())

        Try
            ' The value GetDBVal returns is discarded. Only an exception marks the insert as
            ' failed, and it sends control to the rollback below.
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)

            If ifCnOpen = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If ifCnOpen = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Finally runs after both the commit and the rethrow. A connection this method opened
            ' is therefore closed on every path, while one the caller supplied stays open for the
            ' caller's later work.
            If ifCnOpen = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Declared As Object, but returns the String "Y" on success and rethrows on failure. The
    ''' modify time and user are bound only for the Update half of the batch.
    ''' </summary>
    Public Shared Function DeleteData(ByVal parAcmYear As Integer _
                                , ByVal parAcmNo As Integer _
                                , ByVal parAcmNo1 As Integer _
                                , ByVal parAssNo As Integer _
                                , Optional ByVal parAssModifyDTime As String = Nothing _
                                , Optional ByVal parAssModifyUser As String = Nothing _
                                    , Optional ByRef parSqlCm As SqlCommand = Nothing _
                                    , Optional ByRef parSqlCn As SqlConnection = Nothing _
                                    , Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                                    ) As Object

        Dim paramCollection As New ParameterCollection
        Dim ifCnOpen As Boolean

        paramCollection.Add(TableDBParameter.acmYear(parAcmYear))
        paramCollection.Add(TableDBParameter.acmNo(parAcmNo))
        paramCollection.Add(TableDBParameter.acmNo1(parAcmNo1))
        paramCollection.Add(TableDBParameter.assNo(parAssNo))
        paramCollection.Add(TableDBParameter.assModifyDTime(parAssModifyDTime))
        ' Only the Update statement reads these two values. The four key parameters above are
        ' shared by both statements.
        paramCollection.Add(TableDBParameter.assModifyUser(parAssModifyUser))

        ' The same ownership rule as in InsertData applies. When this returns True, this method
        ' commits or rolls back the Update and the Delete together.
        ifCnOpen = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, paramCollection, ActMain1Ass.GetDeleteSql())

        Try
            ' Both statements go to the server in one execution. If the Delete fails after the
            ' Update succeeded, the rollback below also undoes the stamp when this method owns the
            ' transaction. With the caller's transaction, that choice is left to the caller.
            MyDBTools.DBSQLTool.GetDBVal(parSqlCm)

            If ifCnOpen = True Then
                parSqlTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If ifCnOpen = True Then
                parSqlTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Only the command and connection that this call opened are released here.
            If ifCnOpen = True Then
                parSqlCm.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try

    End Function

End Class
End Namespace
