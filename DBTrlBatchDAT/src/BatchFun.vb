' Issues batch numbers and writes review state and totals for cashMain2 header records and their
' cashDtl2 lines, all through shared methods that run SQL via DBSQLTool. GetNewCsmBatchNo derives
' the next number from the year's stored maximum. ChkCsmBatchNo keeps calling it until
' ChkExistCsmBatchNo reports the number as free. ReLoadCashDtl2Data brings a record's lines in
' line with the approved payment rows of its batch. Every method passes its optional connection
' and transaction on to the database calls, so a caller can run several of them in one
' transaction.
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports MyWebTools.ConfigTool
Imports ToolsFun.MsDbFun
Imports MyExtensionsTools.ExtenNum
Imports System.Text
Imports MyDBTools
Imports DB.TrlBatch.DAT.DataModule
Imports ToolsFun.WebDateFun


Public Class BatchFun

    ''' <summary>
    ''' Returns the next batch number for a year as a string: the stored maximum plus one, or with
    ''' parWithYearFlag the year followed by a sequence part padded to the BatchNumLen setting. A
    ''' year with no stored numbers is seeded from BatchNumStartValue, or else from 1.
    ''' </summary>
    Public Shared Function GetNewCsmBatchNo(ByVal parCsmYear As Integer, Optional ByVal parWithYearFlag As Boolean = False,
                                            Optional ByRef Conn As SqlClient.SqlConnection = Nothing,
                                            Optional ByRef Transaction As SqlClient.SqlTransaction = Nothing) As String
        ' The cast to int requires every csmBatchNo of the year to be numeric text.
        Dim strSQL = "SELECT MAX(CAST(csmBatchNo As int)) From cashMain2 A WHERE  csmYear=" & parCsmYear
        ' Appending "" turns a null maximum (no rows for the year) into an empty string, which
        ' selects the seeding branch.
        Dim strRecID As String = DBSQLTool.GetDBVal(strSQL, , Conn, Transaction) & ""

        Dim intLen As Integer = ToMyInteger(GetAppSettingVal("BatchNumLen"))
        Dim strNewBatchNum As String

        If strRecID = "" Then
            strRecID = GetAppSettingVal("BatchNumStartValue").ToString
            If strRecID = "" Then
                If intLen > 0 Then
                    ' Builds intLen-1 zeros followed by 1, e.g. intLen 4 gives "0001", and with
                    ' year 113 the result "1130001"; an unset length gives "1".
                    strNewBatchNum = Right(String.Join("", Enumerable.Repeat("0", intLen - 1).ToArray()) & "1", intLen)
                Else
                    strNewBatchNum = "1"
                End If

                If parWithYearFlag Then
                    strRecID = parCsmYear & strNewBatchNum
                Else
                    strRecID = strNewBatchNum
                End If
            Else
                If parWithYearFlag Then
                    ' Because + binds tighter than &, the start value is incremented before being
                    ' appended: start 500 and year 113 give "113501", so the first number issued
                    ' is one above the setting.
                    strRecID = parCsmYear & strRecID + 1
                Else
                    strRecID = strRecID + 1
                End If
            End If
        Else
            If parWithYearFlag Then
                ' The year is read back from the first three characters of the stored maximum, not
                ' from parCsmYear, so this branch relies on three-digit years.
                Dim intYear = CInt(Strings.Left(strRecID, 3))
                Dim iNum As Integer = ((CDbl(Strings.Right(strRecID, Len(strRecID) - 3))) + 1)
                '將iNum 依intLen 翻成字串如 0123
                If intLen > 0 Then
                    ' Example: maximum 1130042 with intLen 4 gives iNum 43, padded "0043", result
                    ' "1130043"; a number wider than intLen keeps only its rightmost intLen
                    ' digits.
                    strNewBatchNum = Right(String.Join("", Enumerable.Repeat("0", intLen).ToArray()) & iNum, intLen)
                Else
                    strNewBatchNum = iNum
                End If

                strRecID = intYear & strNewBatchNum
            Else
                Return (CDbl(strRecID) + 1)
            End If
        End If
        Return strRecID
    End Function
    ''' <summary>
    ''' Replaces parCsmBatchNo through the ByRef argument until ChkExistCsmBatchNo returns Nothing,
    ''' and returns the number of replacements as a string ("0" if the first number was free).
    ''' </summary>
    Public Shared Function ChkCsmBatchNo(ByRef parCsmBatchNo As String, ByVal parCsmYear As Integer, Optional parCsmNo As Integer = 0,
                                        Optional AutoSaveFlag As Boolean = True, Optional ByVal parWithYearFlag As Boolean = False,
                                        Optional ByRef parCn As SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As String
        Dim intCount As Integer = 0
        ' An empty or Nothing number makes ChkExistCsmBatchNo return "" rather than Nothing, so
        ' such a number is always replaced at least once.
        While ChkExistCsmBatchNo(parCsmBatchNo, parCsmNo, parCsmYear, parCn, parTrans) IsNot Nothing
            intCount += 1
            ' The exception is raised on the 101st pass, after 100 generated numbers were all
            ' taken.
            If intCount > 100 Then
                Throw New Exception("無法自動編立" & parCsmYear & "年度(" & parCsmNo & ")差旅批號!!(" & parCsmBatchNo & ")")
            End If

            Dim pCsmBatchNo As String = parCsmBatchNo
            parCsmBatchNo = GetNewCsmBatchNo(parCsmYear, parWithYearFlag, parCn, parTrans)
            ' With AutoSaveFlag each new number is written to the record at once, so the next
            ' GetNewCsmBatchNo in the same transaction sees it in its MAX query.
            If AutoSaveFlag Then
                Dim strSQL = "UPDATE cashMain2 SET csmBatchNo=@parCsmBatchNo WHERE csmYear=" & parCsmYear & " AND csmNo=" & parCsmNo
                Dim Params As New DBBaseTool.ParameterCollection
                Params.Add(GetSqlParameter("@parCsmBatchNo", parCsmBatchNo, SqlDbType.VarChar))
                DBSQLTool.GetDBVal(strSQL, Params, parCn, parTrans)
            End If
        End While
        Return intCount
    End Function

    ''' <summary>
    ''' Looks the batch number up in cashMain2 for a year via ChkExistNo; callers treat any
    ''' non-Nothing result as taken. A zero or negative year is first replaced by GetWorkCYear's
    ''' result.
    ''' </summary>
    Public Shared Function ChkExistCsmBatchNo(ByVal parCsmBatchNo As String, Optional ByVal Not_CsmNo As Integer = 0, Optional ByVal parCsmYear As Integer = 0,
                                               Optional ByRef parCn As SqlClient.SqlConnection = Nothing, Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As Object
        If parCsmBatchNo = Nothing Then Return ""
        Dim strSrcNotExistSQL1 As String
        Dim strSrcNotExistSQL2 As String

        If parCsmYear <= 0 Then
            parCsmYear = GetWorkCYear(parCsmYear, 0)
        End If

        ' When a csmNo is given, this clause matches the batch number that record holds now, and
        ' goes to ChkExistNo together with that csmNo.
        If Not_CsmNo > 0 Then
            strSrcNotExistSQL1 = " csmBatchNo IN (SELECT csmBatchNo FROM cashMain2 WHERE csmYear=" & parCsmYear &
                                " AND csmNo=" & Not_CsmNo & ")"
        End If

        Return ChkExistNo("cashMain2", "csmBatchNo", parCsmBatchNo,
                       "csmYear", parCsmYear & "", strSrcNotExistSQL2,
                       "csmNo", Not_CsmNo & "", strSrcNotExistSQL1, parCn, parTrans)
    End Function

    Public Shared Sub UpdateCashMain2AccPassFlag(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                                          ByVal parCsmPassFlag As String, ByVal parCsmPassDate As String,
                                          ByVal parCsmPassUser As String, ByVal parCsmPassDTime As String,
                                          ByVal parCsmPassMemo As String,
                            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                            Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim CmdText As String = ""
        CmdText = " Update cashMain2 Set 
         csmPassDate  =@parCsmPassDate  
       , csmPassDTime =@parCsmPassDTime 
       , csmPassFlag  =@parCsmPassFlag  
       , csmPassMemo  =@parCsmPassMemo	
       , csmPassUser  =@parCsmPassUser	
   Where csmYear=@parCsmYear And csmNo=@parCsmNo 
"

        Dim Params As New DBBaseTool.ParameterCollection
        Params.Add(DataModule.cashMain2.TableDBParameter.csmYear(parCsmYear))
        Params.Add(DataModule.cashMain2.TableDBParameter.csmNo(parCsmNo))
        Params.Add(DataModule.cashMain2.TableDBParameter.csmPassFlag(parCsmPassFlag))
        Params.Add(DataModule.cashMain2.TableDBParameter.csmPassDate(parCsmPassDate))
        Params.Add(DataModule.cashMain2.TableDBParameter.csmPassUser(parCsmPassUser))
        Params.Add(DataModule.cashMain2.TableDBParameter.csmPassDTime(parCsmPassDTime))
        Params.Add(DataModule.cashMain2.TableDBParameter.csmPassMemo(parCsmPassMemo))

        Try
            Call DBSQLTool.GetDBExec(CmdText, Params, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Sets pass flag, reject flag and reject cause of one cashDtl2 line keyed by year, record
    ''' number and line number.
    ''' </summary>
    Public Shared Sub UpdateCashDtl2AccPassFlag(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsdNo As Integer,
                                          ByVal parCsmPassFlag As String, ByVal parCsmRejectFlag As String, ByVal parCsmRejectCause As String,
                            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                            Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim CmdText As String = ""
        CmdText = " Update cashDtl2 Set 
         csmPassFlag =@parCsmPassFlag  
       , csmRejectFlag =@parCsmRejectFlag  
       , csmRejectCause =@parCsmRejectCause	
   Where csmYear=@parCsmYear And csmNo=@parCsmNo And csdNo=@parCsdNo 
"

        Dim Params As New DBBaseTool.ParameterCollection
        Params.Add(GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
        Params.Add(GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
        Params.Add(GetSqlParameter("@parCsdNo", parCsdNo, SqlDbType.SmallInt))
        Params.Add(GetSqlParameter("@parCsmPassFlag", parCsmPassFlag, SqlDbType.VarChar))
        Params.Add(GetSqlParameter("@parCsmRejectFlag", parCsmRejectFlag, SqlDbType.VarChar))
        Params.Add(GetSqlParameter("@parCsmRejectCause", parCsmRejectCause, SqlDbType.NVarChar))

        Try
            Call DBSQLTool.GetDBExec(CmdText, Params, parSqlCn, parSqlTrans)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Runs the single-line update once per row of parDT, which must carry csmYear, csmNo, csdNo,
    ''' csmPassFlag, csmRejectFlag and csmRejectCause columns.
    ''' </summary>
    Public Shared Sub UpdateCashDtl2AccPassFlag(ByRef parDT As DataTable,
                            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing,
                            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing,
                            Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim CmdText As String = ""
        CmdText = " Update cashDtl2 Set 
         csmPassFlag =@parCsmPassFlag  
       , csmRejectFlag =@parCsmRejectFlag  
       , csmRejectCause =@parCsmRejectCause	
   Where csmYear=@parCsmYear And csmNo=@parCsmNo And csdNo=@parCsdNo 
"

        Try
            ' An empty table issues nothing; on a failing row the loop stops, and earlier rows
            ' stay written unless the caller rolls back the transaction passed in.
            For Each dr As DataRow In parDT.Rows
                Dim Params As New DBBaseTool.ParameterCollection
                Params.Add(GetSqlParameter("@parCsmYear", dr!csmYear, SqlDbType.SmallInt))
                Params.Add(GetSqlParameter("@parCsmNo", dr!csmNo, SqlDbType.Int))
                Params.Add(GetSqlParameter("@parCsdNo", dr!csdNo, SqlDbType.SmallInt))
                Params.Add(GetSqlParameter("@parCsmPassFlag", dr!csmPassFlag, SqlDbType.VarChar))
                Params.Add(GetSqlParameter("@parCsmRejectFlag", dr!csmRejectFlag, SqlDbType.VarChar))
                Params.Add(GetSqlParameter("@parCsmRejectCause", dr!csmRejectCause, SqlDbType.NVarChar))
                Call DBSQLTool.GetDBExec(CmdText, Params, parSqlCn, parSqlTrans)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Recomputes a record's line count and money from its cashDtl2 lines, counting only lines
    ''' whose csmRejectFlag is null or '0'.
    ''' </summary>
    Public Shared Sub UpdteCashMain2DataCntAndMoney(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                            Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing,
                            Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Example: lines of 100, 200 and 50 with the 50 line rejected give csmCnt 2 and csmMoney
        ' 300; with every line rejected Count gives 0 but Sum gives NULL.
        Dim CmdText As String = " Update cashMain2 Set 
   csmCnt=(Select Count(*) From cashDtl2 CD Where CD.csmYear=cashMain2.csmYear And CD.csmNo=cashMain2.csmNo And IsNull(CD.csmRejectFlag, '0') ='0' )
   , csmMoney=(Select Sum(csdMoney) From cashDtl2 CD Where CD.csmYear=cashMain2.csmYear And CD.csmNo=cashMain2.csmNo  And IsNull(CD.csmRejectFlag, '0') ='0' )
 Where csmYear=@parCsmYear And csmNo=@parCsmNo
"

        Dim Params As New DBBaseTool.ParameterCollection
        Params.Add(GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
        Params.Add(GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))

        Call DBSQLTool.GetDBExec(CmdText, Params, parSqlCn, parSqlTrans)
    End Sub
    ''' <summary>
    ''' Reconciles one record's cashDtl2 lines with approved actPayVisa rows whose acpGroupNo equals
    ''' parCsmBatchNo: unmatched source rows are inserted, lines with changed money updated, lines
    ''' whose source is gone deleted.
    ''' </summary>
    Public Shared Sub ReLoadCashDtl2Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmBatchNo As String,
                            Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing,
                            Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        Dim strSql As New StringBuilder

        With strSql
            .Append(" Select * 
")
            .Append("FROM cashDtl2 C2
")
            .Append(" Full JOIN 
")
            .Append("   (
")
            .Append("       SELECT 
")
            .Append("       PT.acpTrlEmpID, PT.acpTrlEmpName
")
            .Append("       , PV.acvOutlayYear, PV.acvPlanCode, PV.acvOutlayCode
")
            .Append("       , ISNULL(PN.plnAliasNo, PN.plnPlanCode) +' ' + PN.plnPlanName AS PlanName
")
            .Append("       , PV.acvOutlayCode +' ' + O.oulOutlayName AS OulName
")
            .Append("       , M.acmWordNum, PV.acvMoney, ISNULL(PV.acvMemo, M.acmMemo) AS acvMemo
")
            ' ActKeys, compared with csmSourKeys, joins thirteen parts with ':' including two
            ' fixed '0' parts; ISNULL fills every part, so ActKeys is never empty when a source
            ' row is present.
            .Append("       , LTrim(IsNulL(PV.acmYear, 0)   ) + ':' +
")
            .Append("         LTrim(IsNulL(PV.acmNo	 , 0)) + ':' +
")
            .Append("         LTrim(IsNulL(PV.acvNo	 , 0)) + ':' +
")
            .Append("         LTrim(IsNulL(PV.acmNo1	 , 0)) + ':' +
")
            .Append("         LTrim(IsNulL(PV.acvNo1	 , 0)) + ':' +
")
            .Append("         LTrim(IsNulL(PV.acmNo2	 , 0)) + ':' +
")
            .Append("         LTrim(IsNulL(PV.acvNo2	 , 0)) + ':' +
")
            .Append("         LTrim(IsNulL(PV.acpPayYear, 0)) + ':' +
")
            .Append("         LTrim(IsNulL(PV.acpPayNo	 , 0)) + ':' +
")
            .Append("         LTrim(IsNulL(PV.acvSubNo	 , 0)) + ':' +
")
            .Append("                                     '0' + ':' +
")
            .Append("                                     '0' + ':' +
")
            .Append("         --LTrim(IsNulL(PV.acpPayNo1 , 0)) + ':' +
")
            .Append("         --LTrim(IsNulL(PV.acvSubNo1 , 0)) + ':' +
")
            .Append("         LTrim(IsNulL(PV.acmNoPrv	 , 0))          
")
            .Append("         AS ActKeys                               
")
            .Append("       , PV.acmNo1, PV.acpPayNo, PV.acmYear 
")
            .Append("       , M.acmWorkUserNo, M.acmWorkUnitNo, PV.acvBgtDepCode 
")
            .Append("       FROM actPayVisa PV
")
            .Append("       	JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv, PV.acmNo)
")
            .Append("       	AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo
")
            .Append("       JOIN actMain M ON P.acmYear=M.acmYear AND M.acmNo=P.acmNo
")
            .Append("       LEFT JOIN actPayTrl PT ON PT.acmYear=PV.acmYear AND PT.acmNo=ISNULL(PV.acmNoPrv, PV.acmNo)
")
            .Append("       AND PV.acpPayYear=PT.acpPayYear AND PV.acpPayNo=PT.acpPayNo
")
            .Append("       LEFT JOIN codPlanCode PN ON PN.codCodeVer=PV.acvOutlayYear AND PN.plnPlanCode=PV.acvPlanCode
")
            .Append("       LEFT JOIN codOutlayCode O ON O.codCodeVer=PV.acvOutlayYear AND O.oulOutlayCode=PV.acvOutlayCode
")
            .Append("       LEFT JOIN basPayBank PB ON PT.acpTrlEmpCode= PB.payCode
")
            ' Takes only 'Trl1' vouchers of the year with acpProdVisaKind null or '0' and a ready
            ' flag, or else pass flag, of '1'.
            .Append("       WHERE PV.acmYear=@parCsmYear 
")
            .Append("           AND M.acmKidNum='Trl1' AND ISNULL(P.acpProdVisaKind, '0') = '0' 
")
            .Append("           AND IsNull(ISNULL(P.acpReadyFlag , P.acpPassFlag),'0') = '1'
")
            .Append("           AND P.acpGroupNo =@parCsmBatchNo 
")
            .Append("  ) DS 
")
            .Append("  ON C2.csmSourKeys =DS.actKeys
")

            .Append("   Where 1=1 
")
            ' Keeps unmatched source rows and this record's lines only, so source rows matched by
            ' another record's line drop out.
            .Append("   And (C2.csmNo IS Null Or (C2.csmYear=@parCsmYear 
")
            .Append("   And C2.csmNo=@parCsmNo)) 
")
            ' Leaves only rows needing work; matched lines whose csdMoney equals acvMoney are
            ' untouched.
            .Append("   And (C2.csmNo IS Null Or C2.csdMoney <> DS.acvMoney Or IsNull(actKeys, '') ='' )
")
        End With

        Dim Pars As New MyDBTools.DBBaseTool.ParameterCollection
        Pars.Add(DataModule.cashDtl2.TableDBParameter.csmYear(parCsmYear))
        Pars.Add(DataModule.cashDtl2.TableDBParameter.csmNo(parCsmNo))
        Pars.Add(DataModule.cashMain2.TableDBParameter.csmBatchNo(parCsmBatchNo))
        Dim DT = DBSQLTool.GetDBTable(strSql.ToString, Pars, parSqlCn, parSqlTrans)

        Dim iMaxCsdNo As Integer = 0        '請款單的各從檔編號，需檢查已轉檔資料和原始資料是否有不同
        Dim iMaxOrderFlag As Integer = 0

        If DT.Rows.Count > 0 Then
            ' The highest csdNo is read from all stored lines of the batch, and csmOrderFlag from the
            ' returned rows. Val of an empty value gives 0, so numbering starts at 1.
            iMaxCsdNo = Val(DBSQLTool.GetDBVal("SELECT MAX(CAST(csdNo As int)) FROM cashDtl2 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", Pars, parSqlCn, parSqlTrans) & "")

            ' DataView puts null csmOrderFlag values last in descending order, so row 0 holds the
            ' highest stored flag whenever an existing line was returned.
            DT.DefaultView.Sort = " csmOrderFlag Desc "
            iMaxOrderFlag = Val(DT.DefaultView(0)("csmOrderFlag") & "")
        End If

        '以下依據csmNo IS Null Or csdMoney <> DS.acvMoney 先新增不存在的轉檔資料
        DT.DefaultView.RowFilter = " IsNull(csmNo,0) =0 "
        '若原始資料有再次新增資料的情況，則自動產生新的從檔編號(csdNo)
        For vLIdx = 0 To DT.DefaultView.Count - 1
            iMaxCsdNo = iMaxCsdNo + 1

            '新增
            Call DAL.CashDtl2.InsertData(parCsmYear, parCsmNo, iMaxCsdNo, iMaxOrderFlag,
                                        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                        DT.DefaultView(vLIdx)("actKeys"),
                                        CDbl(DT.DefaultView(vLIdx)("acvMoney")),
                                        Nothing, (parSqlCn), (parSqlTrans))
        Next

        '此時，只對已經存在的轉檔資料做 update. actKeys 有值時，會去更新轉檔資料，但是如果
        '如果isnull(actKeys,'')='' 代表原始資料已被刪除，此時不能做update,應為delete
        DT.DefaultView.RowFilter = " IsNull(csmNo,0) > 0 And IsNull(actKeys, '') <> '' "
        If DT.DefaultView.Count > 0 Then
            For vLIdx = 0 To DT.DefaultView.Count - 1
                ' A changed line keeps its stored flags and causes and takes acvMoney and ActKeys
                ' from the source; csdNo, year and record number are passed again as the row's
                ' key.
                Call DAL.CashDtl2.UpdateData(parCsmYear, parCsmNo, DT.DefaultView(vLIdx)("csdNo") & "",
                                       Val(DT.DefaultView(vLIdx)("csmOrderFlag") & ""),
                                       DT.DefaultView(vLIdx)("csmPassFlag") & "",
                                       DT.DefaultView(vLIdx)("csmUnitPassFlag") & "",
                                       DT.DefaultView(vLIdx)("csmRejectCause") & "",
                                       DT.DefaultView(vLIdx)("csmUnitRejectCause") & "",
                                       DT.DefaultView(vLIdx)("csmRejectFlag") & "",
                                       DT.DefaultView(vLIdx)("csmUnitRejectFlag") & "",
                                       DT.DefaultView(vLIdx)("actKeys") & "",
                                       DT.DefaultView(vLIdx)("acvMoney") & "",
                                       parCsmYear, parCsmNo, DT.DefaultView(vLIdx)("csdNo") & "",
                                       Nothing, (parSqlCn), (parSqlTrans))      '更新請款單檔
            Next
        End If

        '刪除原始資料已被刪除資料
        DT.DefaultView.RowFilter = " IsNull(actKeys, '') ='' "
        ' Orphaned lines have an empty ActKeys because only the cashDtl2 side of the join exists;
        ' the update filter excludes them, so they are removed here.
        For vLIdx = 0 To DT.DefaultView.Count - 1
            iMaxCsdNo = Val(DT.DefaultView(vLIdx)("csdNo") & "")

            ' A row without csdNo yields 0 and is skipped.
            If iMaxCsdNo > 0 Then
                '刪除
                Call DAL.CashDtl2.DeleteData(parCsmYear, parCsmNo,
                                             iMaxCsdNo,
                                             Nothing, (parSqlCn), (parSqlTrans))
            End If
        Next
    End Sub
End Class
