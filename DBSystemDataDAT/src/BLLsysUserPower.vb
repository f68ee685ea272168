Imports MyDBTools
Imports System.Data.SqlClient
Imports System.Data
Public Class BLLsysUserPower

	Private objCn As SqlConnection
	Private objTrans As SqlTransaction
    Private objCm As SqlCommand
	Private objOwnCn As Boolean

	Public Sub New()
		objCn = DBSQLTool.NewCn(Nothing)
		objOwnCn = True
	End Sub

	Public Sub New(ByVal parCn As SqlConnection, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parCm As SqlCommand = Nothing)
		objCn = parCn
		objTrans = parTrans
		objCm = parCm
	End Sub

	Public Sub Dispose()
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	'NOTE: Do not change or add Overridable to these methods.
	'Put cleanup code in Dispose(ByVal disposing As Boolean).
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not disposing Then Exit Sub

		If Not objCn Is Nothing Then DBSQLTool.CloseCn(objCn)
		If Not objTrans Is Nothing Then objTrans.Dispose()
		If Not objCm Is Nothing Then objCm.Dispose()
	End Sub


	Public Function UpdateData _
	(ByVal parPK_usrNo As Integer, _
	ByVal parPK_grpNo As Integer, _
	Optional ByVal parPowEditName As String = Nothing, _
	Optional ByVal parPowEditDTime As String = Nothing, _
	Optional ByVal parOldPK_usrNo As Integer = 0, _
	Optional ByVal parOldPK_grpNo As Integer = 0, _
	Optional ByRef parSqlCm As SqlCommand = Nothing, _
	Optional ByRef parSqlCn As SqlConnection = Nothing, _
	Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

		Dim objDataCm As SqlCommand
		Dim objDataCn As SqlConnection
		Dim objDataTrans As SqlTransaction

		Dim RetuenChk As Boolean
		Dim myCmMd As New DBBaseTool.ParameterCollection

		Dim parPK_usrNoMD As New SqlParameter("@parOldPK_usrNo", SqlDbType.SmallInt)
			parPK_usrNoMD.Value = IIf(parOldPK_usrNo > 0, parOldPK_usrNo, IIf(parPK_usrNo > 0, parPK_usrNo, SqlTypes.SqlInt16.Null))
			myCmMd.Add(parPK_usrNoMD)
			parPK_usrNoMD = New SqlParameter("@parPK_usrNo", SqlDbType.SmallInt)
			parPK_usrNoMD.Value = IIf(parPK_usrNo > 0, parPK_usrNo, SqlTypes.SqlInt16.Null)
			myCmMd.Add(parPK_usrNoMD)
		Dim parPK_grpNoMD As New SqlParameter("@parOldPK_grpNo", SqlDbType.SmallInt)
			parPK_grpNoMD.Value = IIf(parOldPK_grpNo > 0, parOldPK_grpNo, IIf(parPK_grpNo > 0, parPK_grpNo, SqlTypes.SqlInt16.Null))
			myCmMd.Add(parPK_grpNoMD)
			parPK_grpNoMD = New SqlParameter("@parPK_grpNo", SqlDbType.SmallInt)
			parPK_grpNoMD.Value = IIf(parPK_grpNo > 0, parPK_grpNo, SqlTypes.SqlInt16.Null)
			myCmMd.Add(parPK_grpNoMD)
		Dim parPowEditNameMD As New SqlParameter("@parPowEditName", SqlDbType.NVarChar)
			parPowEditNameMD.Value = IIf(parPowEditName <> Nothing, parPowEditName, DBNull.Value)
			myCmMd.Add(parPowEditNameMD)
		Dim parPowEditDTimeMD As New SqlParameter("@parPowEditDTime", SqlDbType.DateTime)
			parPowEditDTimeMD.Value = IIf(parPowEditDTime <> Nothing, parPowEditDTime, DBNull.Value)
			myCmMd.Add(parPowEditDTimeMD)

		RetuenChk = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myCmMd, DALsysUserPower.GetEditSql)
		objDataCm = parSqlCm : objDataTrans = parSqlTrans : objDataCn = parSqlCn
		Try
			Call DBSQLTool.GetDBVal(objDataCm)
			If RetuenChk Then
				objDataTrans.Commit()
			End If
			Return "Y"
		Catch ex As Exception
			If RetuenChk Then
				objDataTrans.Rollback()
				ToolsFun.WebMsgFun.Show(ex.Message)
			Else
				Throw ex
			End If
			Return "N"
		Finally
			If RetuenChk Then
				objDataCm.Dispose()
				objDataCn.Close()
				objDataCn.Dispose()
			End If
		End Try

	End Function

	Public Function InsertData _
	(ByVal parPK_usrNo As Integer, _
	ByVal parPK_grpNo As Integer, _
	Optional ByVal parPowEditName As String = Nothing, _
	Optional ByVal parPowEditDTime As String = Nothing, _
	Optional ByRef parSqlCm As SqlCommand = Nothing, _
	Optional ByRef parSqlCn As SqlConnection = Nothing, _
	Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

		Dim objDataCm As SqlCommand
		Dim objDataCn As SqlConnection
		Dim objDataTrans As SqlTransaction

		Dim RetuenChk As Boolean
		Dim myCmMd As New DBBaseTool.ParameterCollection

		Dim parPK_usrNoMD As New SqlParameter("@parPK_usrNo", SqlDbType.SmallInt)
			parPK_usrNoMD.Value = IIf(parPK_usrNo > 0, parPK_usrNo, SqlTypes.SqlInt16.Null)
			myCmMd.Add(parPK_usrNoMD)
		Dim parPK_grpNoMD As New SqlParameter("@parPK_grpNo", SqlDbType.SmallInt)
			parPK_grpNoMD.Value = IIf(parPK_grpNo > 0, parPK_grpNo, SqlTypes.SqlInt16.Null)
			myCmMd.Add(parPK_grpNoMD)
		Dim parPowEditNameMD As New SqlParameter("@parPowEditName", SqlDbType.NVarChar)
			parPowEditNameMD.Value = IIf(parPowEditName <> Nothing, parPowEditName, DBNull.Value)
			myCmMd.Add(parPowEditNameMD)
		Dim parPowEditDTimeMD As New SqlParameter("@parPowEditDTime", SqlDbType.DateTime)
			parPowEditDTimeMD.Value = IIf(parPowEditDTime <> Nothing, parPowEditDTime, DBNull.Value)
			myCmMd.Add(parPowEditDTimeMD)

		RetuenChk = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myCmMd, DALsysUserPower.GetInsertSql)
		objDataCm = parSqlCm : objDataTrans = parSqlTrans : objDataCn = parSqlCn
		Try
			Call DBSQLTool.GetDBVal(objDataCm)
			If RetuenChk Then
				objDataTrans.Commit()
			End If
			Return "Y"
		Catch ex As Exception
			If RetuenChk Then
				objDataTrans.Rollback()
				ToolsFun.WebMsgFun.Show(ex.Message)
			Else
				Throw ex
			End If
			Return "N"
		Finally
			If RetuenChk Then
				objDataCm.Dispose()
				objDataCn.Close()
				objDataCn.Dispose()
			End If
		End Try

	End Function

	Public Function DeleteData _
	(ByVal parPK_grpNo As Integer, _
	Optional ByVal parPK_usrNo As Integer = 0, _
	Optional ByRef parSqlCm As SqlCommand = Nothing, _
	Optional ByRef parSqlCn As SqlConnection = Nothing, _
	Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

		Dim objDataCm As SqlCommand
		Dim objDataCn As SqlConnection
		Dim objDataTrans As SqlTransaction

		Dim RetuenChk As Boolean
		Dim myCmMd As New DBBaseTool.ParameterCollection

		Dim parPK_usrNoMD As New SqlParameter("@parPK_usrNo", SqlDbType.SmallInt)
			parPK_usrNoMD.Value = IIf(parPK_usrNo > 0, parPK_usrNo, SqlTypes.SqlInt16.Null)
			myCmMd.Add(parPK_usrNoMD)
		Dim parPK_grpNoMD As New SqlParameter("@parPK_grpNo", SqlDbType.SmallInt)
			parPK_grpNoMD.Value = IIf(parPK_grpNo > 0, parPK_grpNo, SqlTypes.SqlInt16.Null)
			myCmMd.Add(parPK_grpNoMD)

		RetuenChk = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, myCmMd, DALsysUserPower.GetDeleteSql)
		objDataCm = parSqlCm : objDataTrans = parSqlTrans : objDataCn = parSqlCn
		Try
			Call DBSQLTool.GetDBVal(objDataCm)
			If RetuenChk Then
				objDataTrans.Commit()
			End If
			Return "Y"
		Catch ex As Exception
			If RetuenChk Then
				objDataTrans.Rollback()
				ToolsFun.WebMsgFun.Show(ex.Message)
			Else
				Throw ex
			End If
			Return "N"
		Finally
			If RetuenChk Then
				objDataCm.Dispose()
				objDataCn.Close()
				objDataCn.Dispose()
			End If
		End Try

	End Function

	Public Function GetSelectData _
	(Optional ByVal parPK_usrNo As Integer = 0, _
	Optional ByVal parPK_grpNo As Integer = 0, _
	Optional ByVal parSelectTxt As String = Nothing, _
	Optional ByVal parWhereTxt As String = Nothing, _
	Optional ByVal parOrderTxt As String = Nothing, _
	Optional ByRef parSqlCm As SqlCommand = Nothing, _
	Optional ByRef parCn As SqlConnection = Nothing, _
	Optional ByRef parTrans As SqlTransaction = Nothing) As DataTable


		Try
			Dim myCmMd As New DBBaseTool.ParameterCollection
			Dim myCM As SqlCommand
			If parPK_usrNo > 0 Then
				Dim parPK_usrNoMD As New SqlParameter("@parPK_usrNo", SqlDbType.SmallInt)
				parPK_usrNoMD.Value = parPK_usrNo
				myCmMd.Add(parPK_usrNoMD)
			End If
			If parPK_grpNo > 0 Then
				Dim parPK_grpNoMD As New SqlParameter("@parPK_grpNo", SqlDbType.SmallInt)
				parPK_grpNoMD.Value = parPK_grpNo
				myCmMd.Add(parPK_grpNoMD)
			End If
			myCM = DBSQLTool.CreateSqlCommand(DALsysUserPower.GetSelectSql(parPK_usrNo, parPK_grpNo, parSelectTxt, parWhereTxt, parOrderTxt), myCmMd)
			Return DBSQLTool.GetDBTable(myCM)

		Catch ex As Exception
			Throw ex
		Finally
			If objOwnCn Then DBSQLTool.CloseCn(objCn)
		End Try


	End Function

	Public Function LoadSelectData _
	(Optional ByVal parPK_usrNo As Integer = 0, _
	Optional ByVal parPK_grpNo As Integer = 0, _
	Optional ByVal parSelectTxt As String = Nothing, _
	Optional ByVal parWhereTxt As String = Nothing, _
	Optional ByVal parOrderTxt As String = Nothing, _
	Optional ByRef parSqlCm As SqlCommand = Nothing, _
	Optional ByRef parCn As SqlConnection = Nothing, _
	Optional ByRef parTrans As SqlTransaction = Nothing) As DataTable


		Try
			Dim myCmMd As New DBBaseTool.ParameterCollection
			Dim myCM As SqlCommand
			If parPK_usrNo > -1 Then
				Dim parPK_usrNoMD As New SqlParameter("@parPK_usrNo", SqlDbType.SmallInt)
				parPK_usrNoMD.Value = parPK_usrNo
				myCmMd.Add(parPK_usrNoMD)
			End If
			If parPK_grpNo > -1 Then
				Dim parPK_grpNoMD As New SqlParameter("@parPK_grpNo", SqlDbType.SmallInt)
				parPK_grpNoMD.Value = parPK_grpNo
				myCmMd.Add(parPK_grpNoMD)
			End If
			myCM = DBSQLTool.CreateSqlCommand(DALsysUserPower.LoadSelectSql(parPK_usrNo, parPK_grpNo, parSelectTxt, parWhereTxt, parOrderTxt), myCmMd)
			Return ToolsFun.MsDbFun.GetDbTable(myCM, Nothing, Nothing, -1)

		Catch ex As Exception
			Throw ex
		Finally
			If objOwnCn Then ToolsFun.MsDbFun.CloseConn(objCn)
		End Try


	End Function

	Public Function LoadUnSelectData _
	(Optional ByVal parPK_usrNo As Integer = -1, _
	Optional ByVal parPK_grpNo As Integer = -1, _
	Optional ByVal parSelectTxt As String = Nothing, _
	Optional ByVal parWhereTxt As String = Nothing, _
	Optional ByVal parOrderTxt As String = Nothing, _
	Optional ByRef parSqlCm As SqlCommand = Nothing, _
	Optional ByRef parCn As SqlConnection = Nothing, _
	Optional ByRef parTrans As SqlTransaction = Nothing) As DataTable


		Try
			Dim myCmMd As New DBBaseTool.ParameterCollection
			Dim myCM As SqlCommand
			If parPK_usrNo > -1 Then
				Dim parPK_usrNoMD As New SqlParameter("@parPK_usrNo", SqlDbType.SmallInt)
				parPK_usrNoMD.Value = parPK_usrNo
				myCmMd.Add(parPK_usrNoMD)
			End If
			If parPK_grpNo > -1 Then
				Dim parPK_grpNoMD As New SqlParameter("@parPK_grpNo", SqlDbType.SmallInt)
				parPK_grpNoMD.Value = parPK_grpNo
				myCmMd.Add(parPK_grpNoMD)
			End If
			myCM = DBSQLTool.CreateSqlCommand(DALsysUserPower.LoadUnSelectSql(parPK_usrNo, parPK_grpNo, parSelectTxt, parWhereTxt, parOrderTxt), myCmMd)
			Return ToolsFun.MsDbFun.GetDbTable(myCM, Nothing, Nothing, -1)

		Catch ex As Exception
			Throw ex
		Finally
			If objOwnCn Then ToolsFun.MsDbFun.CloseConn(objCn)
		End Try


	End Function



End Class
