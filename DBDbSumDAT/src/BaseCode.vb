Imports System.Data.SqlClient
Imports ToolsFun
''' <summary>
''' Builds SQL SELECT text for code-and-name lookups. Every builder follows one pattern: SelectField
''' replaces or extends the default columns, and the WHERE opens with a key match or 1=1 so every
''' later part can start with AND. An optional DateStr keeps only rows active in a range, and Filter
''' is appended last.
''' </summary>
Public Class BaseCode
    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' literal; Nothing becomes an empty
    ''' string.
    ''' </summary>
    Private Shared Function QuoteStr(Value As String) As String
        Return If(Value, "").Replace("'", "''")
    End Function
    ''' <summary>
    ''' Lists departments from codDepartName as Code and Name columns unless SelectField says
    ''' otherwise.
    ''' </summary>
    Public Shared Function GetDepCodeSQL(Optional DateStr As String = Nothing, Optional Code As String = Nothing, _
                                    Optional SelectField As String = Nothing, Optional Filter As String = Nothing) As String
        ' VB compares Nothing and "" as equal, so an empty SelectField also takes the default
        ' path. A SelectField starting with a comma is added to the defaults: ",A.dptMemo" gives
        ' "SELECT DISTINCT A.dptCode as Code,A.dptName as Name,A.dptMemo". Any other text, such as
        ' "COUNT(*)", replaces the column list and drops DISTINCT.
        Dim SelectFlag As Integer = If(SelectField = Nothing OrElse SelectField.StartsWith(","), 0, 1)
        Dim SQLStr As String
        If SelectFlag Then
            SQLStr = "SELECT " & SelectField
        Else
            SQLStr = "SELECT DISTINCT A.dptCode as Code,A.dptName as Name"
            If SelectField <> Nothing Then SQLStr &= SelectField
        End If
        SQLStr &= " FROM codDepartName A"
        'WHERE Condition
        If Code <> Nothing Then
            ' Code is matched with LIKE, so % and _ in it act as wildcards.
            SQLStr &= " WHERE A.dptCode Like '" & QuoteStr(Code) & "' "
        Else
            SQLStr &= " WHERE 1=1"
        End If
        ' DateStr is one value or "start,end", and a single value serves as both ends; text after
        ' a second comma is ignored. StrToDate gets 1 for the start and 31 for the end. A
        ' department is kept when it was created on or before EDate and is either not stopped or
        ' was stopped after SDate, so it existed at some point in the range. A NULL creation date
        ' compares as '' and passes.
        If DateStr <> Nothing Then
            Dim EDate As String
            Dim SDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim Tmp As String() = DateStr.Split(",")
                SDate = WebDateFun.StrToDate(Tmp(0), 1)
                EDate = WebDateFun.StrToDate(Tmp(1), 31)
            Else
                SDate = WebDateFun.StrToDate(DateStr, 1)
                EDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            'New Condition
            SQLStr &= " AND (ISNULL( A.dptCreateDate,'')<='" & EDate & "' " _
                    & "AND ( ISNULL(A.dptStopFlag,'')<>'1' OR A.dptStopDate>'" & SDate & "')) "
        End If
        ' Filter is raw SQL appended after AND without quoting, so it must be a complete condition
        ' with its own quotes.
        If Filter <> Nothing Then SQLStr &= " AND " & Filter
        Return SQLStr
    End Function
    ''' <summary>
    ''' Lists workstations with the same pattern, optionally limited to departments whose code
    ''' matches DepCode with LIKE.
    ''' </summary>
    Public Shared Function GetSubDepCodeSQL(Optional DepCode As String = Nothing, Optional DateStr As String = Nothing, Optional Code As String = Nothing, _
                                    Optional SelectField As String = Nothing, Optional Filter As String = Nothing, Optional FullNameFlag As Boolean = False, Optional JoinCodeFlag As String = Nothing) As String
        Dim SelectFlag As Integer = If(SelectField = Nothing OrElse SelectField.StartsWith(","), 0, 1)
        Dim SQLStr As String
        If SelectFlag Then
            SQLStr = "SELECT " & SelectField
        Else
            ' With a JoinCodeFlag the Code column becomes department code, separator, workstation
            ' code: "D1", "-" and "W3" give "D1-W3". A Nothing JoinCodeFlag counts as "" here and
            ' leaves Code as the workstation code alone.
            If JoinCodeFlag <> "" Then
                SQLStr = "SELECT DISTINCT A.部門代碼+'" & QuoteStr(JoinCodeFlag) & "'+"
            Else
                SQLStr = "SELECT DISTINCT "
            End If

            ' The name gets the department name and "－" in front only when the join below found a
            ' department row; otherwise it is the workstation name alone.
            If FullNameFlag Then
                SQLStr &= "A.工作站代碼 as Code,CASE WHEN C.部門代碼 IS NULL THEN A.工作站名稱 WHEN C.部門代碼 IS NOT NULL THEN C.部門名稱 + '－' + A.工作站名稱 END As Name "
            Else
                SQLStr &= "A.工作站代碼 as Code,A.工作站名稱 as Name"
            End If
            If SelectField <> Nothing Then SQLStr &= SelectField
        End If

        SQLStr &= " FROM 工作站代碼 A"
        If FullNameFlag Then

            ' For each workstation this picks the department-name row with the latest creation
            ' date not later than the workstation's own. NOT EXISTS rejects a row when a newer one
            ' still falls within that bound.
            SQLStr &= " LEFT OUTER JOIN 部門名稱 C ON A.部門代碼=C.部門代碼 AND ISNULL(A.建立日期,'')>=ISNULL(C.建立日期,'') AND NOT EXISTS (SELECT 1 FROM 部門名稱 Z WHERE Z.部門代碼=C.部門代碼 AND ISNULL(Z.建立日期,'')>ISNULL(C.建立日期,'') AND ISNULL(Z.建立日期,'')<=ISNULL(A.建立日期,'')) "
        End If
        'WHERE Condition
        If DepCode <> Nothing Then
            SQLStr &= " WHERE A.部門代碼 Like '" & QuoteStr(DepCode) & "' "
        Else
            SQLStr &= " WHERE 1=1"
        End If
        If Code <> Nothing Then
            ' A Code containing the separator is split back into a department part and a
            ' workstation part, matching the combined Code column. An empty part, as in "-W3",
            ' adds no condition for that side.
            If JoinCodeFlag <> "" AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                Dim Tmp As String() = Code.Split(JoinCodeFlag)
                If Tmp(0) <> Nothing Then SQLStr &= " AND A.部門代碼 Like '" & QuoteStr(Tmp(0)) & "' "
                If Tmp(1) <> Nothing Then SQLStr &= " AND A.工作站代碼 Like '" & QuoteStr(Tmp(1)) & "' "
            Else
                SQLStr &= " AND A.工作站代碼 Like '" & QuoteStr(Code) & "' "
            End If
        End If
        ' Same active-in-range window as for departments, but here the stop flag value is 'Y'.
        If DateStr <> Nothing Then
            Dim EDate As String
            Dim SDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim Tmp As String() = DateStr.Split(",")
                SDate = WebDateFun.StrToDate(Tmp(0), 1)
                EDate = WebDateFun.StrToDate(Tmp(1), 31)
            Else
                SDate = WebDateFun.StrToDate(DateStr, 1)
                EDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            'New Condition
            SQLStr &= " AND (ISNULL( A.建立日期,'')<='" & EDate & "' " _
                    & "AND ( ISNULL(A.停用否,'')<>'Y' OR A.停用日期>'" & SDate & "')) "
        End If
        If Filter <> Nothing Then SQLStr &= " AND " & Filter
        Return SQLStr
    End Function
    ''' <summary>
    ''' Lists job titles from 職別名稱 with the department pattern, and 'Y' as the stop flag.
    ''' </summary>
    Public Shared Function GetOrgCodeSQL(Optional DateStr As String = Nothing, Optional Code As String = Nothing, _
                                    Optional SelectField As String = Nothing, Optional Filter As String = Nothing) As String
        Dim SelectFlag As Integer = If(SelectField = Nothing OrElse SelectField.StartsWith(","), 0, 1)
        Dim SQLStr As String
        If SelectFlag Then
            SQLStr = "SELECT " & SelectField
        Else
            SQLStr = "SELECT DISTINCT A.職別代碼 as Code,A.職別名稱 as Name"
            If SelectField <> Nothing Then SQLStr &= SelectField
        End If
        SQLStr &= " FROM 職別名稱 A"
        'WHERE Condition
        If Code <> Nothing Then
            SQLStr &= " WHERE A.職別代碼 Like '" & QuoteStr(Code) & "' "
        Else
            SQLStr &= " WHERE 1=1"
        End If
        If DateStr <> Nothing Then
            Dim EDate As String
            Dim SDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim Tmp As String() = DateStr.Split(",")
                SDate = WebDateFun.StrToDate(Tmp(0), 1)
                EDate = WebDateFun.StrToDate(Tmp(1), 31)
            Else
                SDate = WebDateFun.StrToDate(DateStr, 1)
                EDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            'New Condition
            SQLStr &= " AND (ISNULL( A.建立日期,'')<='" & EDate & "' " _
                    & "AND ( ISNULL(A.停用否,'')<>'Y' OR A.停用日期>'" & SDate & "')) "
        End If
        If Filter <> Nothing Then SQLStr &= " AND " & Filter
        Return SQLStr
    End Function
    ''' <summary>
    ''' Code is payCode ('' when NULL). A row matches through its agent user number, or its own
    ''' PK_usrNo when it has no agent.
    ''' </summary>
    Public Shared Function GetAgentSQL(UserCode As String, Optional DateStr As String = Nothing, Optional SelectField As String = Nothing, Optional Filter As String = Nothing) As String
        Dim SelectFlag As Integer = If(SelectField = Nothing OrElse SelectField.StartsWith(","), 0, 1)
        Dim SQLStr As String
        If SelectFlag Then
            SQLStr = "SELECT " & SelectField
        Else
            SQLStr = "SELECT DISTINCT ISNULL(payCode,'') as Code,usrName as Name "
            If SelectField <> Nothing Then SQLStr &= SelectField
        End If
        SQLStr &= " FROM sysBaseUser A "
        ' "@u7" matches rows whose agent is u7, plus u7 itself when it has no agent. Any other
        ' UserCode is a payCode that the subquery turns into user numbers, possibly several. A
        ' Nothing UserCode takes this second branch and is compared as ''.
        If UserCode <> Nothing AndAlso UserCode.StartsWith("@") Then
            SQLStr &= " WHERE ISNULL(usrAgentUsrNo,PK_usrNo)= '" & QuoteStr(UserCode.Substring(1)) & "'"
        Else
            SQLStr &= " WHERE ISNULL(usrAgentUsrNo,PK_usrNo) IN (SELECT PK_usrNo FROM sysBaseUser B WHERE B.payCode='" & QuoteStr(UserCode) & "')"
        End If
        ' Keeps rows whose agency period overlaps the range. It must start on or before EDate (a
        ' NULL start passes) and have no end or end after SDate.
        If DateStr <> Nothing Then
            Dim EDate As String
            Dim SDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim Tmp As String() = DateStr.Split(",")
                SDate = WebDateFun.StrToDate(Tmp(0), 1)
                EDate = WebDateFun.StrToDate(Tmp(1), 31)
            Else
                SDate = WebDateFun.StrToDate(DateStr, 1)
                EDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            'New Condition
            SQLStr &= " AND (ISNULL(usrAgentSDate,'')<='" & EDate & "' " _
                    & "AND (usrAgentEDate IS NULL OR  usrAgentEDate>'" & SDate & "')) "
        End If
        If Filter <> Nothing Then SQLStr &= " AND " & Filter
        Return SQLStr
    End Function
    ''' <summary>
    ''' Lists employees with their BWKM department, workstation and job title. JoinBaseUser_C adds
    ''' sysBaseUser so login numbers can be shown and searched.
    ''' </summary>
    Public Shared Function GetUserDataSQL(UserCodes As String, Optional DateStr As String = Nothing, Optional SelectField As String = Nothing, Optional Filter As String = Nothing,
                                          Optional JoinBaseUser_C As Boolean = False) As String
        Dim SelectFlag As Integer = If(SelectField = Nothing OrElse SelectField.StartsWith(","), 0, 1)
        Dim SQLStr As String
        If SelectFlag Then
            SQLStr = "SELECT " & SelectField
        Else
            ' Each name subquery takes the newest row by creation date. It looks only at rows
            ' created by BWEDT, unless BWEND is not 'Y' or BWEDT is NULL, in which case every row
            ' counts. 生效日期 falls back from BWSDT to the hire date, then to the current time.
            SQLStr = "SELECT DISTINCT A.員工代碼 as 員工代碼,A.員工姓名,A.身份證號,B.BWDPT as 部門代碼,(SELECT TOP 1 Z.部門名稱 FROM 部門名稱 Z WHERE Z.部門代碼=B.BWDPT AND (ISNULL(Z.建立日期,'')<=B.BWEDT OR ISNULL(B.BWEND,'')<>'Y' OR B.BWEDT IS NULL) ORDER BY Z.建立日期 DESC ) as 部門名稱,B.BWNUM as 工作站代碼,(SELECT TOP 1 Z.工作站名稱 FROM 工作站名稱 Z WHERE Z.部門代碼=B.BWDPT AND Z.工作站代碼=B.BWNUM AND (ISNULL(Z.建立日期,'')<=B.BWEDT OR ISNULL(B.BWEND,'')<>'Y' OR B.BWEDT IS NULL) ORDER BY Z.建立日期 DESC ) as 工作站名稱,B.BWAQN as 職別代碼,(SELECT TOP 1 Z.職別名稱 FROM 職別名稱 Z WHERE Z.職別代碼=B.BWAQN AND (ISNULL(Z.建立日期,'')<=B.BWEDT OR ISNULL(B.BWEND,'')<>'Y' OR B.BWEDT IS NULL) ORDER BY Z.建立日期 DESC ) as 職別名稱,ISNULL(ISNULL(B.BWSDT,A.入職日期),GETDATE()) as 生效日期"
            If JoinBaseUser_C Then SQLStr &= ",C.PK_usrNo as 登入編號"
            If SelectField <> Nothing Then SQLStr &= SelectField
        End If
        SQLStr &= " FROM 員工基本資料 A LEFT OUTER JOIN BWKM B ON A.員工代碼=B.BWENO "
        If JoinBaseUser_C Then SQLStr &= " LEFT OUTER JOIN sysBaseUser C ON A.員工代碼=ISNULL(C.payCode,'') "
        'WHERE Condition
        If UserCodes <> Nothing Then
            ' UserCodes is a comma list joined with OR inside one bracket. "E01,#A123,@u7" matches
            ' employee code E01, ID number A123, and login u7. Without the C join, "@u7" is
            ' matched as an ID number instead.
            Dim Tmp As String() = UserCodes.Split(",")
            SQLStr &= " WHERE ("
            For i As Integer = 0 To Tmp.Length - 1
                If i > 0 Then SQLStr &= " OR "
                If Tmp(i).StartsWith("@") Then
                    If JoinBaseUser_C Then
                        SQLStr &= " C.PK_usrNo='" & QuoteStr(Tmp(i).Substring(1)) & "'"
                    Else
                        SQLStr &= " A.身份證號='" & QuoteStr(Tmp(i).Substring(1)) & "'"
                    End If
                ElseIf Tmp(i).StartsWith("#") Then
                    SQLStr &= " A.身份證號='" & QuoteStr(Tmp(i).Substring(1)) & "'"
                Else
                    SQLStr &= " A.員工代碼='" & QuoteStr(Tmp(i)) & "'"
                End If
            Next
            SQLStr &= " )"
        Else

            SQLStr &= " WHERE 1=1"
        End If
        If DateStr <> Nothing Then
            Dim EDate As String
            Dim SDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim Tmp As String() = DateStr.Split(",")
                SDate = WebDateFun.StrToDate(Tmp(0), 1)
                EDate = WebDateFun.StrToDate(Tmp(1), 31)
            Else
                SDate = WebDateFun.StrToDate(DateStr, 1)
                EDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            'New Condition
            SQLStr &= " AND (ISNULL(A.入職日期,'')<='" & EDate & "' " _
                    & "AND ( ISNULL(A.離職否,'')<>'Y' OR A.離職日期>'" & SDate & "')) "
            ' Both the employee and the BWKM row must be active in the range. An employee with no
            ' BWKM row still passes this second test, because its NULL columns become '' and are
            ' not 'Y'.
            SQLStr &= " AND (ISNULL(B.BWSDT,'')<='" & EDate & "' " _
                    & "AND ( ISNULL(B.BWEND,'')<>'Y' OR B.BWEDT>'" & SDate & "')) "
        End If
        If Filter <> Nothing Then SQLStr &= " AND " & Filter
        Return SQLStr
    End Function

End Class
