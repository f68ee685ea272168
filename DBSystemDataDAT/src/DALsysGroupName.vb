Public Class DALsysGroupName

	Public Shared Function GetEditSql() As String
		Dim mySql As String = Nothing

		mySql = " Update sysGroupName Set " & vbNewLine
		mySql &= "               PK_grpNo = @parPK_grpNo, grpName = @pargrpName " & vbNewLine
		mySql &= ", grpEditName = @pargrpEditName, grpEditDTime = @pargrpEditDTime " & vbNewLine
		mySql &= "                    Where 1=1 " & vbNewLine
		' @parOldPK_grpNo finds the row while @parPK_grpNo sets its new key, so a group number can
		' be changed in the same update.
		mySql &= "                And PK_grpNo = @parOldPK_grpNo" & vbNewLine

		Return mySql
	End Function

	Public Shared Function GetInsertSql() As String
		Dim mySql As String = Nothing

		mySql = " Insert Into sysGroupName ( " & vbNewLine
		mySql &= "PK_grpNo , grpName , grpEditName" & vbNewLine
		mySql &= " , grpEditDTime                       " & vbNewLine
		mySql &= "                                  ) Values (" & vbNewLine
		mySql &= "@parPK_grpNo , @pargrpName , @pargrpEditName" & vbNewLine
		mySql &= " , @pargrpEditDTime                       " & vbNewLine
		mySql &= "                            )"

		Return mySql
	End Function

	Public Shared Function GetDeleteSql() As String
		Dim mySql As String = Nothing

		mySql = " Delete From  sysGroupName" & vbNewLine
		mySql &= "               Where 1=1 " & vbNewLine
		mySql &= "                   And PK_grpNo = @parPK_grpNo" & vbNewLine

		Return mySql
	End Function

	Public Shared Function GetSelectSql _
	(Optional ByVal parPK_grpNo As Integer = 0, _
	Optional ByVal parSelectTxt As String = Nothing, _
	Optional ByVal parWhereTxt As String = Nothing, _
	Optional ByVal parOrderTxt As String = Nothing)

		Dim mySql As String

		If parSelectTxt <> Nothing Then
			mySql = parSelectTxt
		Else
			mySql = " Select * "
		End If

		mySql &= "  From  sysGroupName" & vbNewLine
		mySql &= "                                Where 1=1 " & vbNewLine

		' Only a positive number adds the key filter. With 0 it is left out; when it is added, the
		' caller must bind @parPK_grpNo.
		If parPK_grpNo > 0 Then
			mySql &= " And PK_grpNo =  @parPK_grpNo"
		End If

		' This text is appended directly after the last condition with no separator, so it must
		' begin with " And", for example " And grpName Like @n".
		If parWhereTxt <> Nothing Then
			mySql &= parWhereTxt
		End If

		mySql &= "  Order By  "
		If parOrderTxt <> Nothing Then
			mySql &= parOrderTxt
		Else
			mySql &= "  1  "
		End If

		Return mySql
	End Function

End Class
