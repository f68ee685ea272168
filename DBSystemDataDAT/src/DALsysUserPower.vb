Public Class DALsysUserPower

	Public Shared Function GetEditSql() As String
		Dim mySql As String = Nothing

		mySql = " Update sysUserPower Set " & vbNewLine
		mySql &= "               PK_usrNo = @parPK_usrNo, PK_grpNo = @parPK_grpNo " & vbNewLine
		mySql &= ", powEditName = @parpowEditName, powEditDTime = @parpowEditDTime " & vbNewLine
		mySql &= "                    Where 1=1 " & vbNewLine
		' The pair of old values finds the row, so one update can change both the user and the
		' group number.
		mySql &= "                And PK_usrNo = @parOldPK_usrNo And PK_grpNo = @parOldPK_grpNo" & vbNewLine

		Return mySql
	End Function

	Public Shared Function GetInsertSql() As String
		Dim mySql As String = Nothing

		mySql = " Insert Into sysUserPower ( " & vbNewLine
		mySql &= "PK_usrNo , PK_grpNo , powEditName" & vbNewLine
		mySql &= " , powEditDTime                       " & vbNewLine
		mySql &= "                                  ) Values (" & vbNewLine
		mySql &= "@parPK_usrNo , @parPK_grpNo , @parpowEditName" & vbNewLine
		mySql &= " , @parpowEditDTime                       " & vbNewLine
		mySql &= "                            )"

		Return mySql
	End Function

	Public Shared Function GetDeleteSql() As String
		Dim mySql As String = Nothing

		mySql = " Delete From  sysUserPower" & vbNewLine
		mySql &= "               Where 1=1 " & vbNewLine
		' The condition uses only the group number, so every user row for that group matches and
		' is removed together.
		mySql &= "                   And PK_grpNo = @parPK_grpNo" & vbNewLine

		Return mySql
	End Function

	Public Shared Function GetSelectSql _
	(Optional ByVal parPK_usrNo As Integer = 0, _
	Optional ByVal parPK_grpNo As Integer = 0, _
	Optional ByVal parSelectTxt As String = Nothing, _
	Optional ByVal parWhereTxt As String = Nothing, _
	Optional ByVal parOrderTxt As String = Nothing)

		Dim mySql As String

		' A Nothing or zero-length parSelectTxt falls back to "Select *". Supplied text must be
		' just the column list, because From is appended next.
		If parSelectTxt <> Nothing Then
			mySql = parSelectTxt
		Else
			mySql = " Select * "
		End If

		mySql &= "  From  sysUserPower" & vbNewLine
		mySql &= "                                Where 1=1 " & vbNewLine

		' Each positive key adds its own filter. With user 3 and group 7, the text ends "Where 1=1
		' And PK_usrNo = @parPK_usrNo And PK_grpNo = @parPK_grpNo". A key left at 0 adds nothing.
		If parPK_usrNo > 0 Then
			mySql &= " And PK_usrNo =  @parPK_usrNo"
		End If
		If parPK_grpNo > 0 Then
			mySql &= " And PK_grpNo =  @parPK_grpNo"
		End If

		If parWhereTxt <> Nothing Then
			mySql &= parWhereTxt
		End If

		mySql &= "  Order By  "
		If parOrderTxt <> Nothing Then
			mySql &= parOrderTxt
		Else
			' "Order By 1" sorts on the first column of whichever select list was used.
			mySql &= "  1  "
		End If

		Return mySql
	End Function

	Public Shared Function LoadSelectSql _
    (Optional ByVal parPK_usrNo As Integer = 0, _
    Optional ByVal parPK_grpNo As Integer = 0, _
    Optional ByVal parSelectTxt As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing)

		Dim mySql As String

		mySql &= " Select"
		mySql &= "   B.PK_usrNo,"
		mySql &= " B.ageAgentNo,"
		mySql &= " B.usrAlias,"
		mySql &= " B.usrPwd,"
		mySql &= " B.usrName,"
		mySql &= " B.usrUserID,"
		mySql &= " B.payKind,"
		mySql &= " B.payCode,"
		mySql &= " B.usrTel,"
		mySql &= " B.usrEmail,"
		mySql &= " B.usrGroup,"
		mySql &= " B.usrLevel,"
		mySql &= " B.usrLoginIP,"
		mySql &= " B.usrLoginDTime,"
		mySql &= " B.usrLogoutDTime,"
		mySql &= " B.usrDefYear,"
		mySql &= " B.usrDefMonth,"
		mySql &= " B.usrTeamCode,"
		mySql &= " B.usrArgPath,"
		mySql &= " B.usrAgentUsrNo,"
		mySql &= " B.usrAgentSDate,"
		mySql &= " B.usrAgentEDate,"
		mySql &= " B.usrStateKind,"
		mySql &= " B.CreateDTime,"
		mySql &= " B.CreateUser,"
		mySql &= " B.ModifyDTime,"
		mySql &= " B.ModifyUser,"
		mySql &= " B.usrPrnPath,"
		mySql &= " B.depCode" & vbCrLf
		mySql &= "  From sysUserPower A " & vbCrLf
		mySql &= " Join sysBaseUser B ON A.PK_usrNo = B.PK_usrNo" & vbCrLf
		' The group filter is always written here, so @parPK_grpNo must be bound whatever the
		' arguments. The inner join keeps only users that have a row for that group.
		mySql &= " Where A.PK_grpNo = @parPK_grpNo" & vbCrLf

		' Because the where clause already holds a condition, extra text must begin with " And".
		If parWhereTxt <> Nothing Then
			mySql &= parWhereTxt
		End If

		mySql &= "  Order By  "
		If parOrderTxt <> Nothing Then
			mySql &= parOrderTxt
		Else
			mySql &= "A.PK_usrNo"
		End If

		Return mySql
	End Function

	Public Shared Function LoadUnSelectSql _
	(Optional ByVal parPK_usrNo As Integer = 0, _
	Optional ByVal parPK_grpNo As Integer = 0, _
	Optional ByVal parSelectTxt As String = Nothing, _
	Optional ByVal parWhereTxt As String = Nothing, _
	Optional ByVal parOrderTxt As String = Nothing)

		Dim mySql As String

		mySql &= " Select B.PK_usrNo, B.ageAgentNo, B.usrAlias, B.usrPwd, B.usrName, B.usrUserID, B.payKind, B.payCode, B.usrTel, B.usrEmail, B.usrGroup, B.usrLevel, B.usrLoginIP, B.usrLoginDTime, B.usrLogoutDTime, B.usrDefYear, B.usrDefMonth, B.usrTeamCode, B.usrArgPath, B.usrAgentUsrNo, B.usrAgentSDate, B.usrAgentEDate, B.usrStateKind, B.CreateDTime, B.CreateUser, B.ModifyDTime, B.ModifyUser, B.usrPrnPath, B.depCode" & vbCrLf
		mySql &= "  From sysBaseUser B " & vbCrLf
		' The Not In subquery keeps every sysBaseUser row that has no pairing with the given
		' group. This is the complement of LoadSelectSql's list for the same group number.
		mySql &= " Where  B.PK_usrNo Not In ( Select A.PK_usrNo" & vbCrLf
		mySql &= "                   From sysUserPower A " & vbCrLf
		mySql &= "             Where  A.PK_grpNo = @parPK_grpNo ) " & vbCrLf

		If parWhereTxt <> Nothing Then
			mySql &= parWhereTxt
		End If

		mySql &= "  Order By  "
		If parOrderTxt <> Nothing Then
			mySql &= parOrderTxt
		Else
			' Ordering defaults to the user number, so both lists come back sorted the same way.
			mySql &= "B.PK_usrNo"
		End If

		Return mySql
	End Function

End Class
