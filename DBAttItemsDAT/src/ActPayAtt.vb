Imports System
Imports ToolsFun
Imports System.Data
Imports System.Data.SqlClient
Imports MyDBTools

''' <summary>
''' Data access for the actPayAtt table: each public method collects SqlParameters, picks a SQL text
''' from one of the Get*Sql builders, and runs it through DBSQLTool, either on a caller-supplied
''' command, connection and transaction or on ones that DBSQLTool opens for the call.
''' </summary>
Public Class ActPayAtt
   ''' <summary>
   ''' Rewrites one actPayAtt row. The Old key arguments locate the row and the plain arguments give
   ''' its new values, so a key can be changed in place. It returns "Y" on success and rethrows any
   ''' failure. Every column in GetEditSql is assigned, so an optional value left out is written as
   ''' NULL rather than kept.
   ''' </summary>
   Public Shared Function UpdateData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, ByVal parAtkCode As String, _
                                     ByVal parAttNo As Integer, _
                                     Optional ByVal parAtmCode As String = Nothing, _
                                     Optional ByVal parAtdNo As Integer = Nothing, _
                                     Optional ByVal parAtkName As String = Nothing, _
                                     Optional ByVal parAtmName As String = Nothing, _
                                     Optional ByVal parAtdNameHtml As String = Nothing, _
                                     Optional ByVal parAcpAttContent As String = Nothing, _
                                     Optional ByVal parAcpAttMemo As String = Nothing, _
                                     Optional ByVal parAcpAttOrderNo As Integer = Nothing, _
                                     Optional ByVal parOldAcmYear As Integer = Nothing, _
                                     Optional ByVal parOldAcmNo As Integer = Nothing, _
                                     Optional ByVal parOldAcpPayYear As Integer = Nothing, _
                                     Optional ByVal parOldAcpPayNo As Integer = Nothing, _
                                     Optional ByVal parOldAcpPayNo1 As Integer = -1, _
                                     Optional ByVal parOldAtkCode As String = Nothing, _
                                     Optional ByVal parOldAttNo As Integer = Nothing, _
                                     Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                     Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                     Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

      ' Holds one parameter for each placeholder in GetEditSql, including the parOld* ones in its
      ' WHERE clause.
      Dim mySqlPmtCollection As New DBBaseTool.ParameterCollection
      Dim myPmt As SqlParameter
      Dim IsNewConnect As Boolean

      ' Each Old key falls back to the new key when it is not given. For Integer arguments,
      ' Nothing means 0, so only positive numbers count as given. Example: parOldAcmYear = 0 and
      ' parAcmYear = 5 sends 5 for both, which updates the row that already has year 5. If both
      ' are 0 or negative, NULL is sent, and the equality test in the WHERE clause then matches no
      ' row.
      myPmt = New SqlParameter("@parOldAcmYear", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parOldAcmYear > Nothing, parOldAcmYear, IIf(parAcmYear > Nothing, parAcmYear, SqlTypes.SqlInt16.Null))
      mySqlPmtCollection.Add(myPmt)
      ' SmallInt holds -32768 to 32767, so an Integer argument outside that range cannot be sent
      ' as this parameter.
      myPmt = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAcmYear > Nothing, parAcmYear, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parOldAcmNo", SqlDbType.Int, 0)
      myPmt.Value = IIf(parOldAcmNo > Nothing, parOldAcmNo, IIf(parAcmNo > Nothing, parAcmNo, SqlTypes.SqlInt32.Null))
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
      myPmt.Value = IIf(parAcmNo > Nothing, parAcmNo, SqlTypes.SqlInt32.Null)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parOldAcpPayYear", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parOldAcpPayYear > Nothing, parOldAcpPayYear, IIf(parAcpPayYear > Nothing, parAcpPayYear, SqlTypes.SqlInt16.Null))
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAcpPayYear > Nothing, parAcpPayYear, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parOldAcpPayNo", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parOldAcpPayNo > Nothing, parOldAcpPayNo, IIf(parAcpPayNo > Nothing, parAcpPayNo, SqlTypes.SqlInt16.Null))
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAcpPayNo > Nothing, parAcpPayNo, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      ' For PayNo1, 0 is a real value, so the "not given" sentinel is -1 and the test is > -1.
      ' Example: parOldAcpPayNo1 left at -1 and parAcpPayNo1 = 0 sends 0 for both. This is also
      ' why that Optional defaults to -1 and not Nothing.
      myPmt = New SqlParameter("@parOldAcpPayNo1", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parOldAcpPayNo1 > -1, parOldAcpPayNo1, IIf(parAcpPayNo1 > -1, parAcpPayNo1, SqlTypes.SqlInt16.Null))
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAcpPayNo1 > -1, parAcpPayNo1, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      ' VB string comparison treats Nothing and "" as equal. An empty string is therefore handled
      ' like a missing one and becomes DBNull, and an empty old code falls back to the new code.
      myPmt = New SqlParameter("@parOldAtkCode", SqlDbType.VarChar, 0)
      myPmt.Value = IIf(parOldAtkCode <> Nothing, parOldAtkCode, IIf(parAtkCode <> Nothing, parAtkCode, DBNull.Value))
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAtkCode", SqlDbType.VarChar, 0)
      myPmt.Value = IIf(parAtkCode <> Nothing, parAtkCode, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parOldAttNo", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parOldAttNo > Nothing, parOldAttNo, IIf(parAttNo > Nothing, parAttNo, SqlTypes.SqlInt16.Null))
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAttNo", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAttNo > Nothing, parAttNo, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      ' Non-key fields have no Old counterpart. An omitted or zero value is sent as NULL and
      ' overwrites the stored column.
      myPmt = New SqlParameter("@parAtmCode", SqlDbType.VarChar, 0)
      myPmt.Value = IIf(parAtmCode <> Nothing, parAtmCode, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAtdNo", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAtdNo > Nothing, parAtdNo, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAtkName", SqlDbType.NVarChar, 0)
      myPmt.Value = IIf(parAtkName <> Nothing, parAtkName, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAtmName", SqlDbType.NVarChar, 0)
      myPmt.Value = IIf(parAtmName <> Nothing, parAtmName, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAtdNameHtml", SqlDbType.NVarChar, 0)
      myPmt.Value = IIf(parAtdNameHtml <> Nothing, parAtdNameHtml, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpAttContent", SqlDbType.NVarChar, 0)
      myPmt.Value = IIf(parAcpAttContent <> Nothing, parAcpAttContent, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpAttMemo", SqlDbType.NVarChar, 0)
      myPmt.Value = IIf(parAcpAttMemo <> Nothing, parAcpAttMemo, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpAttOrderNo", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAcpAttOrderNo > Nothing, parAcpAttOrderNo, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)

      ' The Boolean result decides ownership. When True, this method commits, rolls back and
      ' disposes the command and connection itself, so parSqlCm, parSqlTrans and parSqlCn must be
      ' set after this call. When False, the caller's transaction stays open for the caller to
      ' finish.
      IsNewConnect = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, mySqlPmtCollection, GetEditSql())
      Try
         'Do Some CRUD actions
         DBSQLTool.GetDBVal(parSqlCm)
         ' The value returned by GetDBVal is not used. Success is signalled only by reaching "Y".
         If IsNewConnect Then parSqlTrans.Commit()
         Return "Y"
      Catch ex As Exception
         ' The rollback happens only on a transaction this call owns. A caller-supplied
         ' transaction is left for the caller, who sees the same exception.
         If IsNewConnect Then
            parSqlTrans.Rollback()
            Throw ex
         Else
            Throw ex
         End If
      Finally
         ' This cleanup runs on both the success and failure paths, but only for objects this call
         ' created. A caller's connection stays open.
         If IsNewConnect Then
            parSqlCm.Dispose()
            parSqlCn.Close()
            parSqlCn.Dispose()
         End If
      End Try

   End Function

   ''' <summary>
   ''' Adds one actPayAtt row with the columns listed in GetInsertSql. It returns "Y" on success.
   ''' Commit, rollback and disposal follow the same ownership rule as UpdateData.
   ''' </summary>
   Public Shared Function InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, _
                                     Optional ByVal parAtkCode As String = Nothing, _
                                     Optional ByVal parAttNo As Integer = Nothing, _
                                     Optional ByVal parAtmCode As String = Nothing, _
                                     Optional ByVal parAtdNo As Integer = Nothing, _
                                     Optional ByVal parAtkName As String = Nothing, _
                                     Optional ByVal parAtmName As String = Nothing, _
                                     Optional ByVal parAtdNameHtml As String = Nothing, _
                                     Optional ByVal parAcmNo1 As Integer = Nothing, _
                                     Optional ByVal parAcpAttContent As String = Nothing, _
                                     Optional ByVal parAcpAttMemo As String = Nothing, _
                                     Optional ByVal parAcpAttOrderNo As Integer = Nothing, _
                                     Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                     Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                     Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

      Dim mySqlPmtCollection As New DBBaseTool.ParameterCollection
      Dim myPmt As SqlParameter
      Dim IsNewConnect As Boolean

      ' AcmYear and AcmNo are turned into NULL when they are 0 or negative.
      myPmt = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAcmYear > Nothing, parAcmYear, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
      myPmt.Value = IIf(parAcmNo > Nothing, parAcmNo, SqlTypes.SqlInt32.Null)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
      ' The three pay keys are sent exactly as given, with no sentinel test, so 0 or a negative
      ' number is inserted as that number and never as NULL.
      myPmt.Value = parAcpPayYear
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
      myPmt.Value = parAcpPayNo
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
      myPmt.Value = parAcpPayNo1
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAtkCode", SqlDbType.VarChar, 0)
      myPmt.Value = IIf(parAtkCode <> Nothing, parAtkCode, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAttNo", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAttNo > Nothing, parAttNo, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAtmCode", SqlDbType.VarChar, 0)
      myPmt.Value = IIf(parAtmCode <> Nothing, parAtmCode, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAtdNo", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAtdNo > Nothing, parAtdNo, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAtkName", SqlDbType.NVarChar, 0)
      myPmt.Value = IIf(parAtkName <> Nothing, parAtkName, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAtmName", SqlDbType.NVarChar, 0)
      myPmt.Value = IIf(parAtmName <> Nothing, parAtmName, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAtdNameHtml", SqlDbType.NVarChar, 0)
      myPmt.Value = IIf(parAtdNameHtml <> Nothing, parAtdNameHtml, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpAttContent", SqlDbType.NVarChar, 0)
      myPmt.Value = IIf(parAcpAttContent <> Nothing, parAcpAttContent, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpAttMemo", SqlDbType.NVarChar, 0)
      myPmt.Value = IIf(parAcpAttMemo <> Nothing, parAcpAttMemo, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpAttOrderNo", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAcpAttOrderNo > Nothing, parAcpAttOrderNo, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      ' AcmNo1 is also sent as given. When omitted it defaults to Nothing, that is 0, so the row
      ' gets 0 and not NULL.
      myPmt = New SqlParameter("@parAcmNo1", SqlDbType.Int, 0)
      myPmt.Value = parAcmNo1
      mySqlPmtCollection.Add(myPmt)

      ' GetInsertSql takes no arguments because every column is always listed. Which values become
      ' NULL is settled entirely by the parameters above.
      IsNewConnect = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, mySqlPmtCollection, GetInsertSql())
      Try
         'Do Some CRUD actions
         DBSQLTool.GetDBVal(parSqlCm)
         If IsNewConnect Then parSqlTrans.Commit()
         Return "Y"
      Catch ex As Exception
         If IsNewConnect Then
            parSqlTrans.Rollback()
            Throw ex
         Else
            Throw ex
         End If
      Finally
         If IsNewConnect Then
            parSqlCm.Dispose()
            parSqlCn.Close()
            parSqlCn.Dispose()
         End If
      End Try

   End Function

   ''' <summary>
   ''' Deletes the rows under one pay key. AtkCode and AttNo only narrow the match when given, so
   ''' calling without them removes all attachment rows for that pay key. It returns "Y" once the
   ''' statement has run, whether or not any row matched.
   ''' </summary>
   Public Shared Function DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, _
                                     Optional ByVal parAtkCode As String = Nothing, _
                                     Optional ByVal parAttNo As Integer = Nothing, _
                                     Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                     Optional ByRef parSqlCn As SqlConnection = Nothing, _
                                     Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

      Dim mySqlPmtCollection As New DBBaseTool.ParameterCollection
      Dim myPmt As SqlParameter
      Dim IsNewConnect As Boolean

      ' A 0 or negative key becomes NULL, and "acmYear = NULL" is never true in SQL. Example:
      ' parAcmYear = 0 deletes nothing.
      myPmt = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAcmYear > Nothing, parAcmYear, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
      myPmt.Value = IIf(parAcmNo > Nothing, parAcmNo, SqlTypes.SqlInt32.Null)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAcpPayYear > Nothing, parAcpPayYear, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAcpPayNo > Nothing, parAcpPayNo, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      ' As in UpdateData, PayNo1 uses -1 as its sentinel, so 0 is a valid value to match.
      myPmt = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAcpPayNo1 > -1, parAcpPayNo1, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAtkCode", SqlDbType.VarChar, 0)
      myPmt.Value = IIf(parAtkCode <> Nothing, parAtkCode, DBNull.Value)
      mySqlPmtCollection.Add(myPmt)
      myPmt = New SqlParameter("@parAttNo", SqlDbType.SmallInt, 0)
      myPmt.Value = IIf(parAttNo > Nothing, parAttNo, SqlTypes.SqlInt16.Null)
      mySqlPmtCollection.Add(myPmt)


      ' The same key arguments are passed to GetDeleteSql so that its optional atkCode and attNo
      ' conditions appear exactly when these parameters carry a value.
      IsNewConnect = DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn, mySqlPmtCollection, GetDeleteSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAtkCode, parAttNo))
      Try
         'Do Some CRUD actions
         DBSQLTool.GetDBVal(parSqlCm)
         If IsNewConnect Then parSqlTrans.Commit()
         Return "Y"
      Catch ex As Exception
         If IsNewConnect Then
            parSqlTrans.Rollback()
            Throw ex
         Else
            Throw ex
         End If
      Finally
         If IsNewConnect Then
            parSqlCm.Dispose()
            parSqlCn.Close()
            parSqlCn.Dispose()
         End If
      End Try

   End Function

   ''' <summary>
   ''' Returns the actPayAtt rows that match the given keys, with an optional custom column list,
   ''' extra WHERE text and ORDER BY text. The connection is closed afterwards unless a transaction
   ''' was passed in.
   ''' </summary>
   Public Shared Function GetSelectData(Optional ByVal parAcmYear As Integer = Nothing, _
                                        Optional ByVal parAcmNo As Integer = Nothing, _
                                        Optional ByVal parAcpPayYear As Integer = Nothing, _
                                        Optional ByVal parAcpPayNo As Integer = Nothing, _
                                        Optional ByVal parAcpPayNo1 As Integer = Nothing, _
                                        Optional ByVal parAtkCode As String = Nothing, _
                                        Optional ByVal parAttNo As Integer = Nothing, _
                                        Optional ByVal parSelectTxt As String = Nothing, _
                                        Optional ByVal parWhereTxt As String = Nothing, _
                                        Optional ByVal parOrderTxt As String = Nothing, _
                                        Optional ByRef parSqlCm As SqlCommand = Nothing, _
                                        Optional ByRef parCn As SqlConnection = Nothing, _
                                        Optional ByRef parTrans As SqlTransaction = Nothing) As DataTable
      Try
         Dim mySqlPmtCollection As New DBBaseTool.ParameterCollection
         Dim myPmt As SqlParameter
         ' A parameter is added only for a key that GetSelectSql will also turn into a condition.
         ' Both places use the same test, so every placeholder in the SQL has a parameter and no
         ' unused parameter is added.
         If parAcmYear > Nothing Then
            myPmt = New SqlParameter("@parAcmYear", SqlDbType.SmallInt, 0)
            myPmt.Value = parAcmYear
            mySqlPmtCollection.Add(myPmt)
         End If
         If parAcmNo > Nothing Then
            myPmt = New SqlParameter("@parAcmNo", SqlDbType.Int, 0)
            myPmt.Value = parAcmNo
            mySqlPmtCollection.Add(myPmt)
         End If
         If parAcpPayYear > Nothing Then
            myPmt = New SqlParameter("@parAcpPayYear", SqlDbType.SmallInt, 0)
            myPmt.Value = parAcpPayYear
            mySqlPmtCollection.Add(myPmt)
         End If
         If parAcpPayNo > Nothing Then
            myPmt = New SqlParameter("@parAcpPayNo", SqlDbType.SmallInt, 0)
            myPmt.Value = parAcpPayNo
            mySqlPmtCollection.Add(myPmt)
         End If
         ' Here PayNo1 uses the > 0 test. Filtering on PayNo1 = 0 is therefore not possible
         ' through this argument and would need parWhereTxt.
         If parAcpPayNo1 > Nothing Then
            myPmt = New SqlParameter("@parAcpPayNo1", SqlDbType.SmallInt, 0)
            myPmt.Value = parAcpPayNo1
            mySqlPmtCollection.Add(myPmt)
         End If
         If parAtkCode <> Nothing Then
            myPmt = New SqlParameter("@parAtkCode", SqlDbType.VarChar, 0)
            myPmt.Value = parAtkCode
            mySqlPmtCollection.Add(myPmt)
         End If
         If parAttNo > Nothing Then
            myPmt = New SqlParameter("@parAttNo", SqlDbType.SmallInt, 0)
            myPmt.Value = parAttNo
            mySqlPmtCollection.Add(myPmt)
         End If

         ' GetSelectSql is declared As Object, so its text is converted with CStr.
         ' CreateSqlCommand receives the ByRef command, connection and transaction, which lets the
         ' Finally block see a connection that was opened inside.
         Return DBSQLTool.GetDBTable(DBSQLTool.CreateSqlCommand(CStr(GetSelectSql(parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAtkCode, parAttNo, parSelectTxt, parWhereTxt, parOrderTxt)), mySqlPmtCollection, parSqlCm, parCn, parTrans))
      Catch ex As Exception
         Throw ex
      Finally
         ' With no transaction, the connection used for the read is closed here, including after
         ' an exception. Inside a transaction it is left open for the caller.
         If parTrans Is Nothing Then DBSQLTool.CloseCn(parCn)
      End Try
   End Function

   ''' <summary>
   ''' Builds the DELETE text. The five pay-level keys are always compared. "Where 1=1" lets every
   ''' later condition begin with And.
   ''' </summary>
   Public Shared Function GetDeleteSql(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, Optional ByVal parAtkCode As String = Nothing, Optional ByVal parAttNo As Integer = Nothing) As String
      Dim mySql As String
      mySql = " Delete From  actPayAtt
               Where 1=1 
                   And acmYear = @paracmYear
                   And acmNo = @paracmNo
                   And acpPayYear = @paracpPayYear
                   And acpPayNo = @paracpPayNo
                   And acpPayNo1 = @paracpPayNo1
"
      ' The atkCode condition is added only when the code is non-empty, matching the NULL/"" rule
      ' used for the parameter in DeleteData.
      If parAtkCode <> Nothing Then mySql = mySql & " And atkCode = @paratkCode 
"
      ' The attNo condition is added only for a positive number. Example: parAttNo = 3 adds "And
      ' attNo = @parattNo", while 0 leaves every AttNo under the pay key in scope.
      If parAttNo > Nothing Then mySql = mySql & " And attNo = @parattNo 
"

      Return mySql
   End Function

   ''' <summary>
   ''' Builds the UPDATE text. It assigns all fifteen data columns and identifies the row by the
   ''' seven parOld* keys. All seven are compared with "=", so if any old key resolves to NULL, no
   ''' row is updated.
   ''' </summary>
   Public Shared Function GetEditSql() As String
      Dim mySql As String
      mySql = " Update actPayAtt Set 
               acmYear = @paracmYear, acmNo = @paracmNo 
, acpPayYear = @paracpPayYear, acpPayNo = @paracpPayNo 
, acpPayNo1 = @paracpPayNo1, atkCode = @paratkCode 
, attNo = @parattNo, atmCode = @paratmCode 
, atdNo = @paratdNo, atkName = @paratkName 
, atmName = @paratmName, atdNameHtml = @paratdNameHtml 
, acpAttContent = @paracpAttContent, acpAttMemo = @paracpAttMemo, acpAttOrderNo = @paracpAttOrderNo 
                    Where 1=1 
                And acmYear = @parOldacmYear And acmNo = @parOldacmNo
                And acpPayYear = @parOldacpPayYear And acpPayNo = @parOldacpPayNo
                And acpPayNo1 = @parOldacpPayNo1 And atkCode = @parOldatkCode
                And attNo = @parOldattNo
"
      Return mySql
   End Function

   ''' <summary>
   ''' Builds the INSERT text. Its sixteen columns line up one-to-one with the sixteen parameters
   ''' InsertData builds, including acmNo1 at the end.
   ''' </summary>
   Public Shared Function GetInsertSql() As String
      Dim mySql As String

      mySql = " Insert Into actPayAtt ( 
acmYear , acmNo , acpPayYear
 , acpPayNo , acpPayNo1 , atkCode
 , attNo , atmCode , atdNo
 , atkName , atmName , atdNameHtml
 , acpAttContent , acpAttMemo , acpAttOrderNo, acmNo1
                                  ) Values (
@paracmYear , @paracmNo , @paracpPayYear
 , @paracpPayNo , @paracpPayNo1 , @paratkCode
 , @parattNo , @paratmCode , @paratdNo
 , @paratkName , @paratmName , @paratdNameHtml
 , @paracpAttContent , @paracpAttMemo , @paracpAttOrderNo, @paracmNo1 
                            )"
      Return mySql
   End Function

   Public Shared Function GetSelectSql(Optional ByVal paracmYear As Integer = Nothing, Optional ByVal paracmNo As Integer = Nothing, Optional ByVal paracpPayYear As Integer = Nothing, Optional ByVal paracpPayNo As Integer = Nothing, Optional ByVal paracpPayNo1 As Integer = Nothing, Optional ByVal paratkCode As String = Nothing, Optional ByVal parattNo As Integer = Nothing, Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As Object
      Dim mySql As String
      ' parSelectTxt replaces " Select * " entirely, so it must include the Select keyword and the
      ' column list. The From clause is appended right after it.
      If parSelectTxt <> Nothing Then
         mySql = parSelectTxt
      Else
         mySql = " Select * "
      End If
      mySql = mySql & "  From  actPayAtt
                                Where 1=1 
"
      ' Example: paracmNo = 5 and paratkCode = "A" give "Select * From actPayAtt Where 1=1 And
      ' acmNo = @paracmNo And atkCode = @paratkCode Order By 1".
      If paracmYear > Nothing Then mySql = mySql & " And acmYear =  @paracmYear"
      If paracmNo > Nothing Then mySql = mySql & " And acmNo =  @paracmNo"
      If paracpPayYear > Nothing Then mySql = mySql & " And acpPayYear =  @paracpPayYear"
      If paracpPayNo > Nothing Then mySql = mySql & " And acpPayNo =  @paracpPayNo"
      If paracpPayNo1 > Nothing Then mySql = mySql & " And acpPayNo1 =  @paracpPayNo1"
      If paratkCode <> Nothing Then mySql = mySql & " And atkCode =  @paratkCode"
      If parattNo > Nothing Then mySql = mySql & " And attNo =  @parattNo"
      ' parWhereTxt is appended directly after the last condition, so it must start with a space
      ' and its own And or Or.
      If parWhereTxt <> Nothing Then mySql = mySql & parWhereTxt
      ' ORDER BY is always emitted. Without parOrderTxt it sorts by "1", the first column of the
      ' select list.
      mySql = mySql & "  Order By  "
      If parOrderTxt <> Nothing Then
         mySql = mySql & parOrderTxt
      Else
         mySql = mySql & "  1  "
      End If
      Return mySql
   End Function

End Class
