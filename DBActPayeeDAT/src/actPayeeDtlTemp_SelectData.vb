' Reads the rows of the prefix+"Select" work table together with the plan, outlay and payee-kind
' names looked up from code tables. GetSelectSql assembles the query text from optional select,
' where and order fragments. GetSelectDT binds the key parameters under the same conditions, runs
' the query and names the resulting DataTable after the Select table. AutoUpdateDataToDBSrv uses
' that name to write the table back.
Imports MyDBTools.DBBaseTool 
Imports MyDBTools.DBSQLTool


Partial Public Class actPayeeDtlTemp

    Public Shared Function GetSelectSql(ByVal parTableName As String _
                                      , Optional ByVal paraceYear As Int32 = Nothing _
                                      , Optional ByVal paraceNo As Int32 = Nothing _
                                      , Optional ByVal paracdNo As Int32 = Nothing _
                                      , Optional ByVal parSelectTxt As String = Nothing _
                                      , Optional ByVal parWhereTxt As String = Nothing _
                                      , Optional ByVal parOrderTxt As String = Nothing) As String

        Dim retSql As String
        ' In VB a string compared with Nothing is treated as empty, so both Nothing and "" fall
        ' back to the default select list.
        If parSelectTxt <> Nothing Then
            ' A custom select list must end before From, because From and the joins are always
            ' appended after it.
            retSql = parSelectTxt
        Else
            retSql = " Select PD.*, PN.plnPlanName As acvPlanName, O.oulOutlayName As acvOutlayName, K.pekName As acnSubKindName "
        End If
        retSql &= "  From " & parTableName & "Select PD " & vbCrLf
        ' The code tables are versioned by acvOutlayYear. Left joins keep a detail row even when
        ' no matching plan, outlay or kind code exists; the looked-up name is then null.
        retSql &= "      Left Join codPlanCode PN On PN.codCodeVer=PD.acvOutlayYear And PN.plnPlanCode=PD.acvPlanCode " & vbCrLf
        retSql &= "      Left Join codOutlayCode O ON O.codCodeVer=PD.acvOutlayYear And O.oulOutlayCode=PD.acvOutlayCode " & vbCrLf
        retSql &= "      Left Join codActPayeeKind K On K.pekCode=PD.acnSubKind " & vbCrLf
        retSql &= "  Where 1=1 " & vbCrLf
        ' aceYear is always filtered, even when it is 0, so GetSelectDT must always bind
        ' @paraceYear.
        retSql &= " And aceYear =  @paraceYear"
        ' These filters use <> Nothing, meaning any nonzero value, so a negative key still adds a
        ' filter, unlike the >0 tests in SelectData.
        If paraceNo <> Nothing Then retSql &= " And aceNo =  @paraceNo"
        If paracdNo <> Nothing Then retSql &= " And acdNo =  @paracdNo"

        ' The extra where text is appended with no separator, so it must begin with its own space
        ' and And. Any placeholders it uses have to arrive through parParams.
        If parWhereTxt <> Nothing Then retSql &= parWhereTxt

        ' Without parOrderTxt the query sorts by its first selected column (Order By 1).
        retSql &= "  Order By  "
        If parOrderTxt <> Nothing Then
            retSql &= parOrderTxt
        Else
            retSql &= "  1  "
        End If

        Return retSql
    End Function

    Public Shared Function GetSelectDT(ByVal parTableName As String, _
                                       ByVal parAceYear As Int32, _
                                       Optional ByVal parAceNo As Int32 = Nothing, _
                                       Optional ByVal parAcdNo As Int32 = Nothing, _
                                       Optional ByVal parSelectTxt As String = Nothing, _
                                       Optional ByVal parWhereTxt As String = Nothing, _
                                       Optional ByVal parOrderTxt As String = Nothing, _
                                       Optional ByRef parParams As ParameterCollection = Nothing, _
                                       Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                       Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                       Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing) As DataTable

        Dim retDT As DataTable
        ' A caller's collection is extended in place with the key parameters, so its own
        ' parameters for parWhereTxt travel with them.
        Dim myDBParams As ParameterCollection = parParams
        If myDBParams Is Nothing Then myDBParams = New ParameterCollection
        myDBParams.Add(DataModule.actPayeeDtl.TableDBParameter.aceYear(parAceYear))
        ' aceNo and acdNo are added under the same nonzero tests GetSelectSql uses, so each bound
        ' parameter has a matching placeholder.
        If parAceNo <> Nothing Then myDBParams.Add(DataModule.actPayeeDtl.TableDBParameter.aceNo(parAceNo))
        If parAcdNo <> Nothing Then myDBParams.Add(DataModule.actPayeeDtl.TableDBParameter.acdNo(parAcdNo))

        Try

            Dim theSql As String = GetSelectSql(parTableName, parAceYear, parAceNo, parAcdNo, parSelectTxt, parWhereTxt, parOrderTxt)
            Dim mySelCm As SqlClient.SqlCommand = CreateSqlCommand(theSql, myDBParams, parSqlCm, parSqlCn, parSqlTrans)
            retDT = GetDBTable(mySelCm)
            ' Naming the table after the Select work table lets AutoUpdateDataToDBSrv take
            ' parDT.TableName as its write target without further setup.
            retDT.TableName = parTableName & "Select"
            Return retDT
        Catch ex As Exception
            Throw ex

        End Try

    End Function

End Class
