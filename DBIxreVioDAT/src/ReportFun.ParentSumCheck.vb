' Compares a budget total with the sum of its child entries and returns the difference.
' ChkParentSumVal first finds the parent amount and count. Without ChkChildFlag it starts from
' GetHaveBgtVal and may replace that with an aggregate from GetBudgetDT; with the flag it uses the
' aggregate alone. It then lists the distinct key combinations of the qualifying rows and adds up
' GetBudgetVal for each one as the child amount. Through ByRef parameters it also returns both
' amounts, both counts and, if asked, a set of key values.
Imports System.Data.SqlClient

Imports Microsoft.VisualBasic

Imports ToolsFun.StrFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.GUI.WebCtl
Imports ToolsFun.GUI.Grid


Imports DB.BasicData.DAT
Imports DB.DbSum.DAT
Imports DB.DbSum.DAT.ReportFun

Partial Public Class ReportFun

#Region "檢查主預算是否有額度疏漏或多開"

    ''' <summary>
    ''' 檢查主預算是否有額度疏漏或多開
    ''' </summary>
    ''' <param name="acmTeaCode">計畫編號</param>
    ''' <param name="acvOutlayYear">年度</param>
    ''' <param name="acvBgtSourceCode">預算來源代碼1:原預算 2:科預算</param>
    ''' <param name="acvAccKind">科目類別</param>
    ''' <param name="acmBgtUnitNo">實際單位代碼</param>
    ''' <param name="acmWorkUnitNo">執行單位代碼</param>
    ''' <param name="acvBizCode">業務組/中心代碼</param>
    ''' <param name="plnPlanCode">年度計畫編號</param>
    ''' <param name="oulOutlayCode">概算編號</param>
    ''' <param name="acmYear">業務科目年度</param>
    ''' <param name="EDateStr">結束時間</param>
    ''' <param name="SDateStr">開始時間</param>
    ''' <param name="ChkChildFlag">是否檢查子項金額</param>
    ''' <param name="ParentVal">總金額</param>
    ''' <param name="ChildVal">子項金額</param>
    ''' <param name="ParentCnt">總資料筆數</param>
    ''' <param name="ChildCnt">全部的資料筆數</param>
    ''' <param name="RetCodeFlag">是否傳回完整程式代碼</param>
    ''' <returns>0:一樣 就是有額度多寡</returns>
    Public Shared Function ChkParentSumVal( _
                   Optional ByRef acmTeaCode As String = Nothing, _
                   Optional ByRef acvOutlayYear As Integer = Nothing, _
                   Optional ByRef acvBgtSourceCode As String = Nothing, _
                   Optional ByRef acvAccKind As String = Nothing, _
                   Optional ByRef acmBgtUnitNo As String = Nothing, _
                   Optional ByRef acmWorkUnitNo As String = Nothing, _
                   Optional ByRef acvBizCode As String = Nothing, _
                   Optional ByRef plnPlanCode As String = Nothing, _
                   Optional ByRef oulOutlayCode As String = Nothing, _
                   Optional ByVal acmYear As Integer = Nothing, _
                   Optional ByVal EDateStr As String = Nothing, _
                   Optional ByVal SDateStr As String = Nothing, _
                   Optional ByVal ChkChildFlag As Boolean = False, _
                   Optional ByRef ParentVal As Double = Nothing, _
                   Optional ByRef ChildVal As Double = Nothing, _
                   Optional ByRef ParentCnt As Integer = Nothing, _
                   Optional ByRef ChildCnt As Integer = Nothing, _
                   Optional ByVal RetCodeFlag As Boolean = False) As Double

        '先取得該計畫下最大概算額 今要看是否有疏漏
        Dim TeaCode As String = acmTeaCode
        ' The filter arguments are copied into locals. The non-child branch, the child query and
        ' the code that writes values back all use these copies, not the ByRef parameters.
        Dim OulYear As Integer = acvOutlayYear
        Dim BgtSourceCode As String = acvBgtSourceCode
        Dim AccKind As String = acvAccKind
        Dim DepCode As String = acmBgtUnitNo
        Dim WorkUnitNo As String = acmWorkUnitNo
        Dim BizCode As String = acvBizCode
        Dim PlnCode As String = plnPlanCode
        Dim OulCode As String = oulOutlayCode

        ' SDate and EDate stay Nothing when the caller gives no date string. The start and end
        ' strings are each converted with a different second argument to StrToDate.
        Dim SDate As String = Nothing, EDate As String = Nothing

        If SDateStr IsNot Nothing Then
            SDate = StrToDate(SDateStr, 1)
        End If
        If EDateStr IsNot Nothing Then
            EDate = StrToDate(EDateStr, 31)
        End If

        Dim DT As DataTable

        If Not ChkChildFlag Then '不用檢查子項金額

            ' This value is only provisional. It survives only when the aggregate query below
            ' returns no row or a null total, and ParentCnt is then set to 0.
            ParentVal = GetHaveBgtVal( _
             EDate, _
             SDate, _
             -1, -1, _
             acmYear, _
             TeaCode, OulYear, _
             BgtSourceCode, _
             AccKind, _
             DepCode, _
             WorkUnitNo, _
             BizCode, _
             PlnCode, _
             OulCode, _
             True, _
             Nothing _
             )

            ' Only rows whose bgtKind, with null read as '0', is neither '1' nor '2' are summed
            ' and counted. The same condition filters the child query, so both sides cover the
            ' same rows.
            DT = GetBudgetDT( _
            EDate, _
            SDate, _
             -1, -1, _
            acmYear, _
                 TeaCode, OulYear, _
                BgtSourceCode, _
                AccKind, _
                DepCode, _
                WorkUnitNo, _
                BizCode, _
                PlnCode, _
                OulCode _
                , " SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtMoney ELSE 0 END) AS 總預算" + _
                ",SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN 1 ELSE 0 END) AS 數量 " _
                , False, Nothing, Nothing, Nothing, 0, 0, 0, 0, Nothing _
                )

            '要取得總筆數與總數額
            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 AndAlso Not IsDBNull(DT.Rows(0).Item(0)) Then
                ' The total is read from column 0 and the count from column 1, in the order of the
                ' select expressions. This relies on the implicit conversion from the database
                ' values.
                ParentVal = DT.Rows(0).Item(0)        '總數額
                ParentCnt = DT.Rows(0).Item(1)        '總筆數
            Else
                ParentCnt = 0
            End If

        Else

            ' This branch passes the original parameters rather than the local copies. Unlike the
            ' other branch, it has no fallback to GetHaveBgtVal.
            DT = GetBudgetDT( _
            EDate, _
            SDate, _
             -1, -1, _
            acmYear, _
            acmTeaCode, _
            acvOutlayYear, _
           acvBgtSourceCode, _
           acvAccKind, _
           acmBgtUnitNo, _
           acmWorkUnitNo, _
           acvBizCode, _
           plnPlanCode, _
            oulOutlayCode _
            , " SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN bgtMoney ELSE 0 END) AS 總預算" + _
            ",SUM(CASE WHEN ISNULL(bgtKind,'0') NOT IN ('1','2') THEN 1 ELSE 0 END) AS 數量 " _
            , False, Nothing, Nothing, Nothing, 0, 0, 0, 0, Nothing _
            )

            '要取得總筆數與總數額
            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 AndAlso Not IsDBNull(DT.Rows(0).Item(0)) Then
                ParentVal = DT.Rows(0).Item(0)        '總數額
                ParentCnt = DT.Rows(0).Item(1)        '總筆數
            Else
                ' If there is no row or the total is null, the parent amount is forced to 0. The
                ' result then becomes the negated child sum.
                ParentVal = 0
                ParentCnt = 0
            End If

        End If

        '再取得底下子項的數額
        DT = GetBudgetDT( _
            EDate, _
            SDate, _
             -1, -1, _
            acmYear, _
                TeaCode, OulYear, _
                BgtSourceCode, _
                AccKind, _
                DepCode, _
                WorkUnitNo, _
                BizCode, _
                PlnCode, _
                OulCode _
                , "DISTINCT bgtTeaCode" + _
                ",bgtBgtSourceCode" + _
                ",bgtAccKind" + _
                ",ISNULL(bgtDepCode,bgtWorkUnitNo) AS bgtDepCode" + _
                ",ISNULL(bgtWorkUnitNo,bgtDepCode) AS bgtWorkUnitNo" + _
                ",bgtOutlayYear" + _
                ",bgtBizCode" + _
                ",bgtPlanCode" + _
                ",bgtOutlayCode " _
           , False, "ISNULL(bgtKind,'0') NOT IN ('1','2')" + _
           " ORDER BY bgtTeaCode" + _
                ",bgtBgtSourceCode" + _
                ",bgtAccKind" + _
                ",bgtDepCode" + _
                ",bgtWorkUnitNo" + _
                ",bgtOutlayYear" + _
                ",bgtBizCode" + _
                ",bgtPlanCode" + _
                ",bgtOutlayCode " _
           , Nothing, Nothing, 2, 0, 0, 0, Nothing _
            )

        ' ChildVal is reset before it is accumulated, because a caller may pass it in with any
        ' value.
        ChildVal = 0

        ' ChildCnt counts distinct key combinations, not raw budget rows. Each missing department
        ' code takes the work unit number and each missing work unit number takes the department
        ' code, so rows that differ only in which of the two is null can fall into one
        ' combination.
        If DT IsNot Nothing Then
            '得到全部的資料筆數
            ChildCnt = DT.Rows.Count

            ' Each combination gets its own GetBudgetVal call with the same date range and year. A
            ' missing outlay year falls back to acmYear, and other missing keys become Nothing.
            For I As Integer = 0 To DT.Rows.Count - 1
                '每一筆都要累加起來
                ChildVal += GetBudgetVal( _
                    EDate, _
                     SDate, _
                 -1, -1, _
                 acmYear, _
                GetDef(DT.Rows(I).Item("bgtTeaCode"), Nothing), _
                GetDef(DT.Rows(I).Item("bgtOutlayYear"), acmYear), _
                GetDef(DT.Rows(I).Item("bgtBgtSourceCode"), Nothing), _
                GetDef(DT.Rows(I).Item("bgtAccKind"), Nothing), _
                GetDef(DT.Rows(I).Item("bgtDepCode"), Nothing), _
                GetDef(DT.Rows(I).Item("bgtWorkUnitNo"), Nothing), _
                GetDef(DT.Rows(I).Item("bgtBizCode"), Nothing), _
                GetDef(DT.Rows(I).Item("bgtPlanCode"), Nothing), _
                GetDef(DT.Rows(I).Item("bgtOutlayCode"), Nothing), _
                Nothing, 0, 0, 0, 0)
            Next
        Else
            ' When the query returns no table, ChildCnt is 0 and ChildVal stays 0.
            ChildCnt = 0
        End If

        ' When RetCodeFlag is False, the caller's filter variables are not written here.
        If RetCodeFlag Then
            ' In the non-child case the local copies are written back into the caller's variables.
            If Not ChkChildFlag Then
                '回傳全部的語法
                acmTeaCode = TeaCode
                acvOutlayYear = OulYear
                acvBgtSourceCode = BgtSourceCode
                acvAccKind = AccKind
                acmBgtUnitNo = DepCode
                acmWorkUnitNo = WorkUnitNo
                acvBizCode = BizCode
                plnPlanCode = PlnCode
                oulOutlayCode = OulCode
            Else
                ' In the child case the first distinct combination in the query's sort order is
                ' returned. If there are no rows, the caller's variables are left as they were.
                If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                    '回傳全部的語法
                    acmTeaCode = GetDef(DT.Rows(0).Item("bgtTeaCode"), Nothing)
                    acvOutlayYear = GetDef(DT.Rows(0).Item("bgtOutlayYear"), acmYear)
                    acvBgtSourceCode = GetDef(DT.Rows(0).Item("bgtBgtSourceCode"), Nothing)
                    acvAccKind = GetDef(DT.Rows(0).Item("bgtAccKind"), Nothing)
                    acmBgtUnitNo = GetDef(DT.Rows(0).Item("bgtDepCode"), Nothing)
                    acmWorkUnitNo = GetDef(DT.Rows(0).Item("bgtWorkUnitNo"), Nothing)
                    acvBizCode = GetDef(DT.Rows(0).Item("bgtBizCode"), Nothing)
                    plnPlanCode = GetDef(DT.Rows(0).Item("bgtPlanCode"), Nothing)
                    oulOutlayCode = GetDef(DT.Rows(0).Item("bgtOutlayCode"), Nothing)
                End If
            End If
        End If

        ' The result is 0 when the parent total equals the sum of the children. It is positive
        ' when the parent total is larger and negative when the children add up to more. For
        ' example, a parent of 1000 with children of 600 and 300 returns 100.
        Return ParentVal - ChildVal

    End Function

#End Region

End Class
