Imports System.Data.SqlClient

Imports ToolsFun
Imports MyDBTools
Imports DB.BasicData.DAT.DataModule

Public Class codVisaKind

    ''' <summary>取得本署代碼資料列</summary>
    Public Shared Function GetVisaKindDT( _
            Optional ByVal parCode As String = Nothing _
            , Optional ByVal parName As String = Nothing _
            , Optional ByVal parVskCate As String = Nothing _
            , Optional ByVal parStopDate As String = Nothing _
            , Optional ByVal parSelectTxt As String = Nothing _
            , Optional ByVal parWhereTxt As String = Nothing _
            , Optional ByVal parOrderTxt As String = Nothing _
         ) As DataTable


        Dim tmpSql As String = GetVisaKindSql( _
                                 parCode _
                                 , parName _
                                 , parVskCate _
                                 , parStopDate _
                                 , parSelectTxt _
                                 , parWhereTxt _
                                 , parOrderTxt _
                               )

        Return ToolsFun.MsDbFun.GetDbTable(tmpSql, Nothing, Nothing, Nothing, -1)

    End Function


    ''' <summary>
    ''' Builds the query text from codVisaKind that GetVisaKindDT runs. Each argument that is not
    ''' empty adds one clause. Because VB compares a Nothing string as equal to "", an empty string
    ''' counts as not given, just like Nothing.
    ''' </summary>
    Public Shared Function GetVisaKindSql( _
            Optional ByVal parCode As String = Nothing _
            , Optional ByVal parName As String = Nothing _
            , Optional ByVal parVskCate As String = Nothing _
            , Optional ByVal parStopDate As String = Nothing _
            , Optional ByVal parSelectTxt As String = Nothing _
            , Optional ByVal parWhereTxt As String = Nothing _
            , Optional ByVal parOrderTxt As String = Nothing _
    ) As String


        Dim tmpSQL As String
        Dim tmpbDateE As String
        Dim tmpbDateB As String


        ' Custom select text is used whole if it contains "select" in any letter case. If its
        ' trimmed form starts with a comma, it gets "Select *" in front, so ", vskCate" becomes
        ' "Select * , vskCate". Any other text gets "Select" in front. The default selects only
        ' code and name.
        If parSelectTxt <> Nothing Then
            If LCase(parSelectTxt).IndexOf("select") >= 0 Then
                tmpSQL = parSelectTxt & vbCrLf
            Else
                If Trim(parSelectTxt).IndexOf(",") = 0 Then
                    tmpSQL = " Select * " & parSelectTxt & vbCrLf
                Else
                    tmpSQL = " Select " & parSelectTxt & vbCrLf
                End If
            End If
        Else
            tmpSQL = " Select vskCode, vskName " & vbCrLf
        End If

        tmpSQL = tmpSQL & " From codVisaKind " & vbCrLf
        ' "Where 1=1" lets every later filter begin with " And" no matter which filters are
        ' present.
        tmpSQL = tmpSQL & " Where 1=1 "

        If parCode <> Nothing Then
            ' Single quotes are doubled so the value stays inside the SQL string literal. This is
            ' an exact match on the code.
            tmpSQL = tmpSQL & " And  vskCode = '" & Replace(parCode, "'", "''") & "' "
        End If

        If parName <> Nothing Then
            ' The name filter is a substring match, with % on both sides of the value.
            tmpSQL = tmpSQL & " And  vskName Like '%" & Replace(parName, "'", "''") & "%' "
        End If

        If parVskCate <> Nothing Then
            tmpSQL = tmpSQL & " And vskCate ='" & Replace(parVskCate, "'", "''") & "'"
        End If


        If parWhereTxt <> Nothing Then
            ' parWhereTxt is appended as written, so it must begin with a space and "And" to join
            ' the clauses before it.
            tmpSQL = tmpSQL & parWhereTxt
        End If


        ' 異動日期 
        If parStopDate <> Nothing Then
            ' The stop date is first normalised through StrToDate. Appending "" turns the result
            ' into a string before CDate reads it.
            parStopDate = ToolsFun.WebDateFun.StrToDate(parStopDate, 0) & ""
            ' tmpbDateE holds the first day of the given month. tmpbDateB holds its last day,
            ' taken from DaysInMonth, so a day in February of a leap year gives a day part of 29.
            tmpbDateE = CDate(parStopDate).Year & "/" & CDate(parStopDate).Month & "/1"
            ' Add/Update/Delete/disable  all took place before the end of day  specified 
            tmpbDateB = CDate(parStopDate).Year & "/" & CDate(parStopDate).Month & "/" & DateTime.DaysInMonth(CDate(parStopDate).Year, CDate(parStopDate).Month)
            ' A row is kept when it was created no later than the month's last day and is either
            ' not flagged stopped or was stopped after the month's first day.
            tmpSQL = tmpSQL & " AND (ISNULL(vskCreateDate,'')<='" & tmpbDateB & "' AND ( ISNULL(vskStopFlag,'')<>'1' OR vskStopDate >'" & tmpbDateE & "')) "
        End If

        tmpSQL = tmpSQL & vbCrLf & " Order By "
        If parOrderTxt <> Nothing Then
            tmpSQL = tmpSQL & parOrderTxt
        Else
            ' The default order sorts by the first two selected columns by position, which are
            ' code and name unless parSelectTxt changed them.
            tmpSQL = tmpSQL & " 1 ,2 "
        End If

        Return tmpSQL
    End Function

End Class
