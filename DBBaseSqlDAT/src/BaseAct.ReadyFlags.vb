' Recomputes ready flags on the account main, pay and pay-detail tables by comparing each row with
' criteria rows in a stage table named by the caller. It also copies the main ready flag onto
' auto-saved actPay and actMain2 rows. Each flag routine builds one SQL batch of two updates: the
' first clears the flag to '0' for every row of the selected account, and the second sets it to
' '1' where a stage row matches. Running them in that order is what leaves non-matching rows at
' '0'. UpdateAutoSaveDataReadyFlag alone works through a command and transaction from
' DBSQLTool.CheckConnection, committing or rolling back when it owns them. BaseActDT adds a lookup
' that lists the related acmWordNum values of one number as a display string.
Imports System.Data.SqlClient
Imports MyDBTools

Partial Public Class BaseAct

    ''' <summary>
    ''' Members start at 1, so an MDLMethod variable left at its default of 0 equals none of Insert,
    ''' Update or Delete.
    ''' </summary>
    Public Enum MDLMethod
        Insert = 1
        Update = 2
        ''' <summary>
        ''' Delete is bracketed because it is a Visual Basic keyword; callers still write
        ''' MDLMethod.Delete.
        ''' </summary>
        [Delete] = 3
    End Enum


#Region " 設定轉入狀態 "
    ' Stage 檔內有 UseID(key), UseName 欄為萬能欄位 (UseID, UseName)，以acmKidNum 欄為UseID找檔，找到則更新acmReadyFlag='1'，其餘設定為'0' 
    Public Shared Sub UpdateActReadyFlag(ByVal parStageTableName As String, ByVal parVisaTableName As String, _
                                                  ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0, _
                                                  Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)

        '' 先設定全部為 acmReadyFlag='0'
        Dim strSql As String = _
               " Update " & parVisaTableName & " Set acmReadyFlag='0' " & vbCrLf & _
               "               Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & vbCrLf
        ' acmNo1 and acmNo2 narrow the reset only when positive, so passing 0 clears the flag on
        ' every row under acmYear and acmNo whatever its sub-numbers are.
        If parAcmNo1 > 0 Then
            strSql = strSql & " And acmNo1=" & parAcmNo1 & vbCrLf
        End If
        If parAcmNo2 > 0 Then
            strSql = strSql & " And acmNo2=" & parAcmNo2 & vbCrLf
        End If

        '' 更新的檔案為ready'1'
        strSql = strSql & _
            "; Update " & parVisaTableName & " Set acmReadyFlag='1'"
        '' 檢查條件與update相同
        strSql = strSql & _
            "  From " & parStageTableName & " S " & vbCrLf & _
            "               Join " & parVisaTableName & " M On " & vbCrLf & _
            "                       IsNull(IsNull(NullIF(S.acmKidNum,''), M.acmKidNum), '')=IsNull(M.acmKidNum, '') " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmProdLevelKind,''), M.acmProdLevelKind) ,'0')=IsNull(M.acmProdLevelKind,'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmEtcPayment,''),  M.acmEtcPayment),'0')=IsNull(M.acmEtcPayment,'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmProdKind,'') , M.acmProdKind),'0')=IsNull(M.acmProdKind,'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmProdVisaKind,''), M.acmProdVisaKind),'0')=IsNull(M.acmProdVisaKind,'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmCateGrpFlag,''), M.acmCateGrpFlag),'0')=IsNull(M.acmCateGrpFlag,'0')     " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmPrePayFlag,''), M.acmAutoPrePayFlag),'0')=IsNull(M.acmAutoPrePayFlag,'0')     " & vbCrLf & _
            "                   And IsNull(S.acmAccPass,IsNull(M.acmPassFlag,'0'))=IsNull(M.acmPassFlag,'0')" & vbCrLf & _
            "                   And IsNull(S.acmDepPass,IsNull(M.acmUnitPassFlag,'0'))=IsNull(M.acmUnitPassFlag,'0')" & vbCrLf & _
            "                   And IsNull(S.acmSecPass, " & vbCrLf & _
            "                                            IsNull(" & vbCrLf & _
            "                                                    (Select IsNull(acmProdAssFlag,'0')  From actMainProd MP " & vbCrLf & _
            "                                                        Where MP.acmYear=" & parAcmYear & " And MP.acmNo=" & parAcmNo & vbCrLf & _
            "                                                         And MP.acmNo1 = " & parAcmNo1 & vbCrLf & _
            "                                                         And MP.acmNo2 = " & parAcmNo2 & vbCrLf & _
            "                                                   ),'0') " & vbCrLf & _
            "                                            )= " & vbCrLf & _
            "                       IsNull(" & vbCrLf & _
            "                               (Select IsNull(acmProdAssFlag,'0')  From actMainProd MP " & vbCrLf & _
            "                                   Where MP.acmYear=" & parAcmYear & " And MP.acmNo=" & parAcmNo & vbCrLf & _
            "                                    And MP.acmNo1 = " & parAcmNo1 & vbCrLf & _
            "                                    And MP.acmNo2 = " & parAcmNo2 & vbCrLf & _
            "                              ),'0') " & vbCrLf & _
            "               Where M.acmYear=" & parAcmYear & " And M.acmNo=" & parAcmNo & vbCrLf
        ' The set statement repeats the reset's optional filters on alias M, so only rows just
        ' cleared can be raised to '1'. In its join, a stage column that is NULL or '' falls back
        ' to the row's own value and so always matches. For example, S.acmProdKind '' with
        ' M.acmProdKind 'A' compares 'A'='A', while S.acmProdKind 'B' fails. The two pass columns
        ' use IsNull without NullIF, so only NULL is a wildcard there and '' must equal the row
        ' value literally.
        If parAcmNo1 > 0 Then
            strSql = strSql & " And M.acmNo1=" & parAcmNo1 & vbCrLf
        End If
        ' acmSecPass is compared with acmProdAssFlag read from actMainProd by a scalar subquery
        ' keyed on parAcmYear, parAcmNo, parAcmNo1 and parAcmNo2 exactly as given, including 0. No
        ' row yields '0'. More than one row makes SQL Server raise an error, which the Catch below
        ' receives.
        If parAcmNo2 > 0 Then
            strSql = strSql & " And M.acmNo2=" & parAcmNo2 & vbCrLf
        End If

        ' Both statements go in one batch through one execution call, with the reset first so that
        ' only stage-matched rows end up '1'. An empty stage table therefore leaves every selected
        ' row at '0'.
        Try
            ToolsFun.MsDbFun.GetDbExec(strSql, Nothing, Nothing, Nothing, -1)

        Catch ex As Exception
            ' Any exception ends here: its message goes to WebMsgFun.Show and the method returns
            ' normally.
            ToolsFun.WebMsgFun.Show(ex.Message)
        End Try

    End Sub

    ' Stage 檔內有 UseID(key), UseName 欄為萬能欄位 (UseID, UseName)，以acmKidNum, acpPayNo, acpPayNo1 欄為UseID找檔，找到則更新acpReadyFlag='1'，其餘設定為'0' 
    Public Shared Sub UpdatePayReadyFlag(ByVal parStageTableName As String, ByVal parVisaTableName As String, _
                                          ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = 0, _
                                          Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, _
                                          Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)

        '' 先設定全部為 acpReadyFlag='0'

        Dim strSql As String = _
               " Update " & parVisaTableName & " Set acpReadyFlag='0' " & vbCrLf & _
               "               Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & vbCrLf
        ' parAcmNo1 defaults to -1 rather than 0, so acmNo1 = 0 can be selected explicitly, while
        ' -1 or less leaves acmNo1 unfiltered.
        If parAcmNo1 > -1 Then
            strSql = strSql & " And acmNo1=" & parAcmNo1 & vbCrLf
        End If
        ' Pay year, pay number and pay sub-number narrow the reset only when positive, so 0 leaves
        ' each of them unfiltered.
        If parAcpPayYear > 0 Then
            strSql = strSql & " And acpPayYear=" & parAcpPayYear & vbCrLf
        End If
        If parAcpPayNo > 0 Then
            strSql = strSql & " And acpPayNo=" & parAcpPayNo & vbCrLf
        End If
        If parAcpPayNo1 > 0 Then
            strSql = strSql & " And acpPayNo1=" & parAcpPayNo1 & vbCrLf
        End If

        '' 更新的檔案為ready'1'
        strSql = strSql & _
            "; Update " & parVisaTableName & " Set acpReadyFlag='1' "
        '' 檢查條件與update相同
        strSql = strSql & _
            "  From " & parVisaTableName & " P " & vbCrLf & _
            "               Left Join actMain M On M.acmYear=P.acmYear And M.acmNo=P.acmNo " & vbCrLf & _
            "               Left Join actMain1 M1 On M1.acmYear=P.acmYear And M1.acmNo=P.acmNo And M1.acmNo1=P.acmNo1  " & vbCrLf & _
            "               Join " & parStageTableName & " S " & vbCrLf & _
            "                 On IsNull(NullIF(S.acmKidNum,''), IsNull(M1.acmKidNum, IsNull(M.acmKidNum,'')))=IsNull(M1.acmKidNum, IsNull(M.acmKidNum,''))" & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmProdLevelKind,''), IsNull(M.acmProdLevelKind, M.acmProdLevelKind)) ,'0')=IsNull(IsNull(M.acmProdLevelKind, M.acmProdLevelKind),'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmEtcPayment,''),  P.acpEtcPayment)  ,'0')=IsNull(P.acpEtcPayment,'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmProdKind,'') , IsNull(M1.acmProdKind, M.acmProdKind)) ,'0')=IsNull(IsNull(M1.acmProdKind, M.acmProdKind),'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmProdVisaKind,''), P.acpProdVisaKind)   ,'0')=IsNull(P.acpProdVisaKind,'0')  " & vbCrLf & _
            "                   And IsNull(NullIF(S.acmCateGrpFlag,''),IsNull(IsNull(M1.acmCateGrpFlag, M.acmCateGrpFlag),'0'))=IsNull(IsNull(M1.acmCateGrpFlag, M.acmCateGrpFlag),'0')     " & vbCrLf & _
            "                   And IsNull(S.acmAccPass,IsNull(P.acpPassFlag,'0'))=IsNull(P.acpPassFlag,'0')" & vbCrLf & _
            "                   And IsNull(S.acmDepPass,IsNull(P.acpUnitPassFlag,'0'))=IsNull(P.acpUnitPassFlag,'0')" & vbCrLf
        ' In the set step, pay rows (alias P) are left-joined to actMain and actMain1. Kid number,
        ' product kind and category flag prefer the actMain1 value and fall back to actMain;
        ' acmProdLevelKind comes from actMain only, and acmEtcPayment and acmProdVisaKind come
        ' from the pay row. The pre-pay comparison is added only when parAcpPayNo1 is 0, so with a
        ' pay sub-number the stage acmPrePayFlag is not checked.
        If parAcpPayNo1 = 0 Then
            strSql = strSql & _
                 "                   And IsNull(IsNull(NullIF(S.acmPrePayFlag,''), P.acpAutoPrePayFlag),'0')=IsNull(P.acpAutoPrePayFlag,'0')     " & vbCrLf
        End If

        ' The target table appears in From as alias P, so SQL Server updates the P rows that
        ' survive the stage join and this Where, which repeats the reset's filters.
        strSql = strSql & _
           "               Where P.acmYear=" & parAcmYear & " And P.acmNo=" & parAcmNo & vbCrLf
        ' Example: with no actMain1 row the M1 columns are NULL, so a stage acmKidNum of 'K1'
        ' matches a pay row whose actMain has 'K1', while a stage acmKidNum of '' or NULL matches
        ' any kid number.
        If parAcmNo1 > -1 Then
            strSql = strSql & " And P.acmNo1=" & parAcmNo1 & vbCrLf
        End If
        If parAcpPayYear > 0 Then
            strSql = strSql & " And P.acpPayYear=" & parAcpPayYear & vbCrLf
        End If
        If parAcpPayNo > 0 Then
            strSql = strSql & " And P.acpPayNo=" & parAcpPayNo & vbCrLf
        End If
        If parAcpPayNo1 > 0 Then
            strSql = strSql & " And P.acpPayNo1=" & parAcpPayNo1 & vbCrLf
        End If

        ' Same single-batch execution as UpdateActReadyFlag; a failure is shown through WebMsgFun
        ' and not rethrown.
        Try
            ToolsFun.MsDbFun.GetDbExec(strSql, Nothing, Nothing, Nothing, -1)

        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
        End Try

    End Sub

    ' Stage 檔內有 UseID(key), UseName 欄為萬能欄位 (UseID, UseName)，以acmKidNum, acpPayNo, acpPayNo1 欄為UseID找檔，找到則更新acpReadyFlag='1'，其餘設定為'0' 
    Public Shared Sub UpdatePay1ReadyFlag(ByVal parStageTableName As String, ByVal parVisaTableName As String, _
                                          ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcmNo2 As Integer = 0, _
                                          Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNo As Integer = 0, Optional ByVal parAcpPayNo1 As Integer = 0, _
                                          Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)

        '' 先設定全部為 acpReadyFlag='0'

        Dim strSql As String = _
               " Update " & parVisaTableName & " Set acpReadyFlag='0' " & vbCrLf & _
               "               Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & vbCrLf
        ' These reset filters apply to the caller's detail table itself, including its own acmNo1
        ' column; as in UpdatePayReadyFlag, -1 means no acmNo1 filter.
        If parAcmNo1 > -1 Then
            strSql = strSql & " And acmNo1=" & parAcmNo1 & vbCrLf
        End If
        If parAcpPayYear > 0 Then
            strSql = strSql & " And acpPayYear=" & parAcpPayYear & vbCrLf
        End If
        If parAcpPayNo > 0 Then
            strSql = strSql & " And acpPayNo=" & parAcpPayNo & vbCrLf
        End If
        If parAcpPayNo1 > 0 Then
            strSql = strSql & " And acpPayNo1=" & parAcpPayNo1 & vbCrLf
        End If

        '' 更新的檔案為ready'1'
        strSql = strSql & _
            "; Update " & parVisaTableName & " Set acpReadyFlag='1' "
        '' 檢查條件與update相同
        strSql = strSql & _
            "  From " & parVisaTableName & " P1 " & vbCrLf & _
            "               Left Join actPay P On P.acmYear=P1.acmYear And P.acmNo=P1.acmNo And P.acpPayYear=P1.acpPayYear And P.acpPayNo=P1.acpPayNo " & vbCrLf & _
            "               Left Join actMain M On M.acmYear=P1.acmYear And M.acmNo=P1.acmNo " & vbCrLf & _
            "               Left Join actMain1 M1 On M1.acmYear=P1.acmYear And M1.acmNo=P1.acmNo And M1.acmNo1=IsNull(P.acmNo1,0)  " & vbCrLf & _
            "               Join " & parStageTableName & " S " & vbCrLf & _
            "                 On IsNull(NullIF(S.acmKidNum,''), IsNull(M1.acmKidNum, IsNull(M.acmKidNum,'')))=IsNull(M1.acmKidNum, IsNull(M.acmKidNum,''))" & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmProdLevelKind,''), IsNull(M.acmProdLevelKind, M.acmProdLevelKind)) ,'0')=IsNull(IsNull(M.acmProdLevelKind, M.acmProdLevelKind),'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmEtcPayment,''),  P.acpEtcPayment)  ,'0')=IsNull(P.acpEtcPayment,'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmProdKind,'') , IsNull(M1.acmProdKind, M.acmProdKind)) ,'0')=IsNull(IsNull(M1.acmProdKind, M.acmProdKind),'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmProdVisaKind,''), P.acpProdVisaKind)   ,'0')=IsNull(P.acpProdVisaKind,'0')  " & vbCrLf & _
            "                   And IsNull(NullIF(S.acmCateGrpFlag,''),IsNull(IsNull(M1.acmCateGrpFlag, M.acmCateGrpFlag),'0'))=IsNull(IsNull(M1.acmCateGrpFlag, M.acmCateGrpFlag),'0')     " & vbCrLf & _
            "                   And IsNull(S.acmAccPass,IsNull(P1.acpPassFlag,'0'))=IsNull(P1.acpPassFlag,'0')" & vbCrLf & _
            "                   And IsNull(S.acmDepPass,IsNull(P1.acpUnitPassFlag,'0'))=IsNull(P1.acpUnitPassFlag,'0')" & vbCrLf & _
            "               Where P1.acmYear=" & parAcmYear & " And P1.acmNo=" & parAcmNo & vbCrLf
        ' In the set step the caller's table is alias P1, joined to actPay by year, number, pay
        ' year and pay number. Etc-payment and visa kind come from actPay, and pass flags come
        ' from P1. actMain1 is matched on actPay's acmNo1, with NULL treated as 0, and there is no
        ' pre-pay comparison. This acmNo1 filter tests actPay's column, so a P1 row without a
        ' matching actPay row is not set to '1' whenever parAcmNo1 is 0 or more.
        If parAcmNo1 > -1 Then
            strSql = strSql & " And P.acmNo1=" & parAcmNo1 & vbCrLf
        End If
        If parAcpPayYear > 0 Then
            strSql = strSql & " And P1.acpPayYear=" & parAcpPayYear & vbCrLf
        End If
        If parAcpPayNo > 0 Then
            strSql = strSql & " And P1.acpPayNo=" & parAcpPayNo & vbCrLf
        End If
        If parAcpPayNo1 > 0 Then
            strSql = strSql & " And P1.acpPayNo1=" & parAcpPayNo1 & vbCrLf
        End If

        ' Single-batch execution as above; errors are shown and swallowed.
        Try
            ToolsFun.MsDbFun.GetDbExec(strSql, Nothing, Nothing, Nothing, -1)

        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
        End Try

    End Sub



    ' Stage 檔內有 UseID(key), UseName 欄為萬能欄位 (UseID, UseName)，以acmKidNum 欄為UseID找檔，找到則更新acmReadyFlag='1'，其餘設定為'0' 
    Public Shared Sub UpdateReadyFlagV1(ByVal parStageTableName As String, ByVal parVisaTableName As String, _
                                          ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0, _
                                          Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)

        '' 先設定全部為 acmReadyFlag='0'
        Dim strSql As String = _
               " Update " & parVisaTableName & " Set acmReadyFlag='0' " & vbCrLf & _
               "               Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & vbCrLf
        ' Same optional filters as UpdateActReadyFlag: acmNo1 and acmNo2 narrow the reset only
        ' when positive.
        If parAcmNo1 > 0 Then
            strSql = strSql & " And acmNo1=" & parAcmNo1 & vbCrLf
        End If
        If parAcmNo2 > 0 Then
            strSql = strSql & " And acmNo2=" & parAcmNo2 & vbCrLf
        End If

        '' 更新的檔案為ready'1'
        strSql = strSql & _
            "; Update " & parVisaTableName & " Set acmReadyFlag='1'"
        '' 檢查條件與update相同
        strSql = strSql & _
            "  From " & parStageTableName & " S " & vbCrLf & _
            "               Join " & parVisaTableName & " M On IsNull(NullIF(S.acmKidNum,''),M.acmKidNum)=M.acmKidNum " & vbCrLf & _
            "                   And IsNull(S.acmProdLevelKind,'0')=IsNull(M.acmProdLevelKind,'0') " & vbCrLf & _
            "                   And IsNull(S.acmEtcPayment,'0')=IsNull(M.acmEtcPayment,'0')" & vbCrLf & _
            "                   And IsNull(S.acmProdKind,'0')=IsNull(M.acmProdKind,'0')" & vbCrLf & _
            "                   And IsNull(S.acmProdVisaKind,'0')=IsNull(M.acmProdVisaKind,'0')" & vbCrLf & _
            "                   And IsNull(NullIF(S.acmCateGrpFlag,''),IsNull(M.acmCateGrpFlag,'0'))=IsNull(M.acmCateGrpFlag,'0') " & vbCrLf & _
            "                   And IsNull(S.acmAccPass,'0')=IsNull(M.acmPassFlag,'0')" & vbCrLf & _
            "                   And IsNull(S.acmDepPass,'0')=IsNull(M.acmUnitPassFlag,'0')" & vbCrLf & _
            "                   And IsNull(S.acmSecPass,'0')= " & vbCrLf & _
            "                       IsNull(" & vbCrLf & _
            "                               (Select IsNull(acmProdAssFlag,'0')  From actMainProd MP " & vbCrLf & _
            "                                   Where MP.acmYear=" & parAcmYear & " And MP.acmNo=" & parAcmNo & vbCrLf & _
            "                                    And MP.acmNo1 = " & parAcmNo1 & vbCrLf & _
            "                                    And MP.acmNo2 = " & parAcmNo2 & vbCrLf & _
            "                              ),'0') " & vbCrLf & _
            "               Where M.acmYear=" & parAcmYear & " And M.acmNo=" & parAcmNo & vbCrLf
        ' This join is stricter: a NULL stage column becomes '0' instead of a wildcard. So
        ' S.acmProdKind NULL against M.acmProdKind 'A' compares '0' with 'A', and the row stays
        ' '0'. Only acmKidNum and acmCateGrpFlag treat NULL or '' as a wildcard. A row whose own
        ' acmKidNum is NULL never matches, because NULL = NULL is not true in SQL.
        If parAcmNo1 > 0 Then
            strSql = strSql & " And M.acmNo1=" & parAcmNo1 & vbCrLf
        End If
        If parAcmNo2 > 0 Then
            strSql = strSql & " And M.acmNo2=" & parAcmNo2 & vbCrLf
        End If

        ' Single-batch execution as above; errors are shown and swallowed.
        Try
            ToolsFun.MsDbFun.GetDbExec(strSql, Nothing, Nothing, Nothing, -1)

        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
        End Try

    End Sub

    ' Stage 檔內有 UseID(key), UseName 欄為萬能欄位 (UseID, UseName)，以acmKidNum 欄為UseID找檔，找到則更新acmReadyFlag='1'，其餘設定為'0' 
    Public Shared Sub UpdateActReadyFlagV1(ByVal parStageTableName As String, ByVal parVisaTableName As String, _
                                                  ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, Optional ByVal parAcmNo1 As Integer = 0, Optional ByVal parAcmNo2 As Integer = 0, _
                                                  Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)

        '' 先設定全部為 acmReadyFlag='0'
        Dim strSql As String = _
               " Update " & parVisaTableName & " Set acmReadyFlag='0' " & vbCrLf & _
               "               Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & vbCrLf
        If parAcmNo1 > 0 Then
            strSql = strSql & " And acmNo1=" & parAcmNo1 & vbCrLf
        End If
        If parAcmNo2 > 0 Then
            strSql = strSql & " And acmNo2=" & parAcmNo2 & vbCrLf
        End If

        '' 更新的檔案為ready'1'
        strSql = strSql & _
            "; Update " & parVisaTableName & " Set acmReadyFlag='1'"
        '' 檢查條件與update相同
        strSql = strSql & _
            "  From " & parStageTableName & " S " & vbCrLf & _
            "               Join " & parVisaTableName & " M On IsNull(NullIF(S.acmKidNum,''),M.acmKidNum)=M.acmKidNum " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmProdLevelKind,''), M.acmProdLevelKind) ,'0')=IsNull(M.acmProdLevelKind,'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmEtcPayment,''),  M.acmEtcPayment)  ,'0')=IsNull(M.acmEtcPayment,'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmProdKind,'') , M.acmProdKind) ,'0')=IsNull(M.acmProdKind,'0')  " & vbCrLf & _
            "                   And IsNull(IsNull(NullIF(S.acmProdVisaKind,''), M.acmProdVisaKind)   ,'0')=IsNull(M.acmProdVisaKind,'0')  " & vbCrLf & _
            "                   And IsNull(NullIF(S.acmCateGrpFlag,''),IsNull(M.acmCateGrpFlag,'0'))=IsNull(M.acmCateGrpFlag,'0')     " & vbCrLf & _
            "                   And IsNull(S.acmAccPass,'0')=IsNull(M.acmPassFlag,'0')" & vbCrLf & _
            "                   And IsNull(S.acmDepPass,'0')=IsNull(M.acmUnitPassFlag,'0')" & vbCrLf & _
            "                   And IsNull(S.acmSecPass,'0')= " & vbCrLf & _
            "                       IsNull(" & vbCrLf & _
            "                               (Select IsNull(acmProdAssFlag,'0')  From actMainProd MP " & vbCrLf & _
            "                                   Where MP.acmYear=" & parAcmYear & " And MP.acmNo=" & parAcmNo & vbCrLf & _
            "                                    And MP.acmNo1 = " & parAcmNo1 & vbCrLf & _
            "                                    And MP.acmNo2 = " & parAcmNo2 & vbCrLf & _
            "                              ),'0') " & vbCrLf & _
            "               Where M.acmYear=" & parAcmYear & " And M.acmNo=" & parAcmNo & vbCrLf
        ' This join mixes the two earlier forms. Product columns and acmCateGrpFlag treat NULL or
        ' '' in the stage as a wildcard, as in UpdateActReadyFlag. acmAccPass, acmDepPass and
        ' acmSecPass turn NULL into '0' and must match. acmKidNum never matches a row whose own
        ' value is NULL.
        If parAcmNo1 > 0 Then
            strSql = strSql & " And M.acmNo1=" & parAcmNo1 & vbCrLf
        End If
        If parAcmNo2 > 0 Then
            strSql = strSql & " And M.acmNo2=" & parAcmNo2 & vbCrLf
        End If

        ' Single-batch execution as above; errors are shown and swallowed.
        Try
            ToolsFun.MsDbFun.GetDbExec(strSql, Nothing, Nothing, Nothing, -1)

        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
        End Try

    End Sub


    '' 更新DGR中自動存檔，主檔的tag
    '' 依據actMain_Stage 來新增
    '' 20170510 DGR中有個介面，可以全部搜尋，並且當前執行銷案、繳款後，狀態欄狀態為主檔暫存或執行單轉入...等狀態時
    ''          顯示草稿或其他不正確的狀態，前台已有動態refresh動作，但按下銷案後未即時動態動化，
    ''          payReadyFlag與mainTag不相同導致搜尋時會多抓一筆，為了解決此情況，payReadyFlag = mainReadyFlag
    ''          並且需要此狀態是前台按下 儲存暫存檔才會執行
    Public Shared Sub UpdateAutoSaveDataReadyFlag(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, _
                                                  Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)

        Dim strSqlSelect As String
        Dim strSqlUpdate As String
        '' 依主檔設定 actPay,actMain2
        strSqlSelect = "(Select IsNull(acmReadyFlag,0) As acmReadyFlag From actMain M " & vbCrLf & _
                       "   Where M.acmYear=" & parAcmYear & " And M.acmNo=" & parAcmNo & ")"
        ' Copies the ready flag down: each actPay row under the account with acpAutoPrePayFlag '1'
        ' gets the flag of its actMain1 row, or of actMain when there is none. Rows are paired on
        ' acmNo1 with NULL treated as 0, and only the branch whose actMain1 acmNo1 (0 when absent)
        ' equals parAcmNo1 is used. For example, parAcmNo1 = 0 with no actMain1 row gives
        ' actMain.acmReadyFlag to pay rows whose acmNo1 is NULL or 0.
        strSqlUpdate = " Update actPay Set " & vbCrLf & _
                   "           acpReadyFlag = IsNull(M1.acmReadyFlag, M. acmReadyFlag ) " & vbCrLf & _
                   "       From ( actMain M " & vbCrLf & _
                   "               Left Join actMain1 M1 On M1.acmYear=M.acmYear And M1.acmNo=M.acmNo  " & vbCrLf & _
                   "             ) " & vbCrLf & _
                   "               Join actPay P On P.acmYear=IsNull(M1.acmYear, M.acmYear) And P.acmNo=IsNull(M1.acmNo, M.acmNo) And IsNull(P.acmNo1,0)=IsNull(M1.acmNo1, 0) " & vbCrLf & _
                   "       Where M.acmYear=" & parAcmYear & " And M.acmNo =" & parAcmNo & " And IsNull(P.acpAutoPrePayFlag,'0') = '1' And IsNull(M1.acmNo1,0)= " & parAcmNo1
        ' The second statement applies the same copy to actMain2 rows whose acMAutoBidFlag is '1',
        ' paired on acmNo1 the same way.
        strSqlUpdate = strSqlUpdate & _
               "; Update actMain2 Set " & vbCrLf & _
                   "           acmReadyFlag =  IsNull(M1.acmReadyFlag, M. acmReadyFlag )  " & vbCrLf & _
                   "       From ( actMain M " & vbCrLf & _
                   "               Left Join actMain1 M1 On M1.acmYear=M.acmYear And M1.acmNo=M.acmNo  " & vbCrLf & _
                   "             ) " & vbCrLf & _
                   "               Join actMain2 M2 On M2.acmYear=IsNull(M1.acmYear, M.acmYear) And M2.acmNo=IsNull(M1.acmNo, M.acmNo) And IsNull(M2.acmNo1,0)=IsNull(M1.acmNo1, 0) " & vbCrLf & _
                   "       Where M.acmYear=" & parAcmYear & " And M.acmNo =" & parAcmNo & " And IsNull(M2.acMAutoBidFlag,'0')= '1' And IsNull(M1.acmNo1,0)= " & parAcmNo1

        ' True means this method owns the connection and transaction and must commit, roll back
        ' and release them. False means the caller's objects are used and the caller controls the
        ' transaction. The next statements set parSqlCm.CommandText, so the command must be usable
        ' after this call.
        Dim bolBeginTrans As Boolean = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn)

        Try
            ' Both updates share one command text, so they are committed or rolled back together
            ' when this method owns the transaction.
            parSqlCm.CommandText = strSqlUpdate
            ToolsFun.MsDbFun.GetDbExec(parSqlCm, Nothing, Nothing, -1)

            ' Commit only an owned transaction; a caller-supplied one stays open for the caller to
            ' finish.
            If bolBeginTrans Then
                parSqlTrans.Commit()
            End If
        Catch ex As Exception
            '' Rollback this db transaction
            If bolBeginTrans Then
                ' Owned transaction: both updates are undone and the message shown, so the
                ' exception stops here.
                parSqlTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                ' Caller's transaction: the exception is passed up so the caller can roll back its
                ' wider unit of work.
                Throw ex
            End If
        Finally
            '' If this routine is responsible to open db connection, then
            '' it has to close the db connection.
            If bolBeginTrans Then
                ' Released only when owned; a caller-supplied connection stays open for further
                ' commands.
                parSqlCm.Dispose()
                parSqlTrans.Dispose()
                parSqlCn.Close()
                parSqlCn.Dispose()
            End If
        End Try
    End Sub

#End Region

End Class


Public Class BaseActMDL

End Class


Public Class BaseActDT


#Region " 取得之前所有 補簽號 forDGR "
    '' 取得之前所有 補簽號 forDGR
    Public Shared Function GetAllAcmWordNum(ByVal parAcmWordNum As String)

        ' Selects every actMain row whose root number equals the given number, excluding the row
        ' that is that number itself. The root number is acmTopWordNum, else acmSourWordNum, else
        ' the row's own acmWordNum. Apostrophes are doubled before going into the literal, so O'1
        ' is sent as 'O''1'.
        Dim strSql As String = " Select M.acmWordNum " & vbCrLf _
                             & "           From actMain M " & vbCrLf _
                             & "       Where  IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) ='" _
                             & Replace(parAcmWordNum, "'", "''") & "'               And acmWordNum <> '" _
                             & Replace(parAcmWordNum, "'", "''") & "'"

        Dim mySelectResult As DataTable = ToolsFun.MsDbFun.GetDbTable(strSql, Nothing, Nothing, Nothing, -1)
        Dim strResult As String = ""

        ' Joins the numbers with ', ' and no leading separator, so rows 'A1' and 'A2' give 'A1,
        ' A2'. The order follows the query, which has no Order By.
        For i As Integer = 0 To mySelectResult.Rows.Count - 1
            If strResult <> "" Then
                strResult = strResult & ", "
            End If
            ' Concatenating with "" turns a DBNull value into an empty string instead of raising
            ' an error.
            strResult = strResult & (mySelectResult.Rows(i).Item("acmWordNum") & "")
        Next
        '' 有補簽號才顯示
        If strResult <> "" Then
            ' The label is added only when something was found, so a number with no related rows
            ' returns an empty string; the example above becomes '補簽號共有：A1, A2'.
            strResult = "補簽號共有：" & strResult
        End If


        Return strResult
    End Function

#End Region


End Class

Public Class BaseActSql

End Class
