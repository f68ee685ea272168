Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool
Imports System.Data.SqlClient

Public Class CtrlSet

#Region "<--↓↓SQL語法↓↓-->"
  ' ===============================================================================
#Region "<--SQL語法-->"
#Region "   DELETE   DELETE   DELETE   DELETE   DELETE   DELETE   "
  Public Shared Function GetDeleteCashSortSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Delete From  cashSort" & vbCrLf
    vSqlTxt += "               Where 1=1 " & vbCrLf
    vSqlTxt += "                   And csCode = @parcsCode " & vbCrLf

    Return vSqlTxt
  End Function

  ''' <summary>
  ''' All three placeholders are part of the key, so only the row that matches csCode, pass user and
  ''' kind together is removed. For example, a row with the same csCode and pass user but another
  ''' csuKind stays. DeleteCashSortUserData binds all three values.
  ''' </summary>
  Public Shared Function GetDeleteCashSortUserSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Delete From  cashSortUser" & vbCrLf
    vSqlTxt += "               Where 1=1 " & vbCrLf
    vSqlTxt += "                   And csCode = @parcsCode " & vbCrLf
    vSqlTxt += "                   AND csuPassUser=@parcsuPassUser " & vbCrLf
    vSqlTxt += "                   AND csuKind =@parcsuKind " & vbCrLf

    Return vSqlTxt
  End Function


  ''' <summary>
  ''' Deletes the roster header by crCode only. List rows in cashRosterList with that crCode are not
  ''' included and need GetDeleteCashRosterListSql for each entry.
  ''' </summary>
  Public Shared Function GetDeleteCashRosterSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Delete From  cashRoster" & vbCrLf
    vSqlTxt += "               Where 1=1 " & vbCrLf
    vSqlTxt += "                   And crCode = @parcrCode " & vbCrLf

    Return vSqlTxt
  End Function
  ''' <summary>
  ''' Removes one roster entry, identified by roster code, department code and user name together.
  ''' DeleteCashRosterListData supplies all three values.
  ''' </summary>
  Public Shared Function GetDeleteCashRosterListSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Delete From  cashRosterList" & vbCrLf
    vSqlTxt += "               Where 1=1 " & vbCrLf
    vSqlTxt += "                   And crCode = @parcrCode " & vbCrLf
    vSqlTxt += "                   AND crlDeptCode=@parcrlDeptCode " & vbCrLf
    vSqlTxt += "                   AND crlUserName=@parcrlUserName " & vbCrLf

    Return vSqlTxt
  End Function
  ''' <summary>
  ''' Narrower than GetDeleteKindUserSql further down, because this one also requires csCode to
  ''' match. A user who holds the same kind under two csCode values loses only the named one.
  ''' </summary>
  Public Shared Function GetDeleteCashKindUserSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Delete From  cashKindUser" & vbCrLf
    vSqlTxt += "               Where 1=1 " & vbCrLf
    vSqlTxt += "                   And cskKind = @parcskKind " & vbCrLf
    vSqlTxt += "                   And csCode = @parcsCode " & vbCrLf
    vSqlTxt += "                   And cskUser =@parcskUser " & vbCrLf

    Return vSqlTxt
  End Function
#End Region
#Region "   EDIT   EDIT   EDIT   EDIT    EDIT     EDIT"
  Public Shared Function GetEditCashSortSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Update cashSort Set " & vbCrLf
    vSqlTxt += "                        csName = @parcsName " & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    vSqlTxt += "                And csCode = @parcsCode " & vbCrLf

    Return vSqlTxt
  End Function

  ''' <summary>
  ''' Changes the pass user of one cashSortUser row. The old value locates the row and the new one
  ''' replaces it: with csCode X, kind K, old pass user A and new pass user B, the row (X, K, A)
  ''' becomes (X, K, B). Kind and csCode act as keys here, not as assigned values.
  ''' </summary>
  Public Shared Function GetEditCashSortUserSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Update cashSortUser Set " & vbCrLf
    vSqlTxt += "                        csuPassUser = @parcsuPassUser " & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    vSqlTxt += "                And csCode = @parcsCode " & vbCrLf
    vSqlTxt += "                And csuKind = @parcsuKind " & vbCrLf
    vSqlTxt += "                And csuPassUser = @parOldcsuPassUser " & vbCrLf

    Return vSqlTxt
  End Function


  ''' <summary>
  ''' Renames a roster. crCode is the lookup key and is not changed.
  ''' </summary>
  Public Shared Function GetEditCashRosterSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Update cashRoster Set " & vbCrLf
    vSqlTxt += "                        crName = @parcrName " & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    vSqlTxt += "                And crCode = @parcrCode " & vbCrLf

    Return vSqlTxt
  End Function
  ''' <summary>
  ''' Assigns the in-flag, department code and user name. The WHERE holds crCode alone, so
  ''' department and user name are new values here rather than keys.
  ''' </summary>
  Public Shared Function GetEditCashRosterListSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Update cashRosterList Set " & vbCrLf
    vSqlTxt += "                        crlInFlag = @parcrlInFlag " & vbCrLf
    vSqlTxt += "                      , crlDeptCode = @parcrlDeptCode " & vbCrLf
    vSqlTxt += "                      , crlUserName = @parcrlUserName " & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    vSqlTxt += "                And crCode = @parcrCode " & vbCrLf

    Return vSqlTxt
  End Function
  ''' <summary>
  ''' The row lookup uses the old kind and old user, and the new kind, user, csCode and crCode are
  ''' all written. Binding DBNull for csCode or crCode therefore clears that column. csCode is not
  ''' in the WHERE, so every cashKindUser row of the old kind and user receives the same values.
  ''' </summary>
  Public Shared Function GetEditCashKindUserSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Update cashKindUser Set " & vbCrLf
    vSqlTxt += "                        cskKind = @parcskKind, cskUser = @parcskUser " & vbCrLf
    vSqlTxt += "                      , csCode = @parcsCode " & vbCrLf
    vSqlTxt += "                      , crCode = @parcrCode " & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    vSqlTxt += "                And cskKind = @parOldcskKind And cskUser = @parOldcskUser " & vbCrLf

    Return vSqlTxt
  End Function
#End Region
#Region "   INSERT   INSERT   INSERT   INSERT   INSERT    INSERT"
  ''' <summary>
  ''' The column list and the VALUES list are in the same order. Adding a column means adding it at
  ''' the same position in both lines and binding a matching parameter in InsertCashSortData.
  ''' </summary>
  Public Shared Function GetInsertCashSortSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Insert Into cashSort ( "
    vSqlTxt += vbCrLf & "csCode , csName " & vbCrLf
    vSqlTxt += "                                  ) Values ("
    vSqlTxt += vbCrLf & "@parcsCode , @parcsName " & vbCrLf
    vSqlTxt += "                            )"

    Return vSqlTxt
  End Function

  ''' <summary>
  ''' Inserts one pass-user assignment. csCode, csuPassUser and csuKind together form the key that
  ''' the matching delete and update texts use.
  ''' </summary>
  Public Shared Function GetInsertCashSortUserSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Insert Into cashSortUser ( "
    vSqlTxt += vbCrLf & "csCode , csuPassUser ,csuKind " & vbCrLf
    vSqlTxt += "                                  ) Values ("
    vSqlTxt += vbCrLf & "@parcsCode , @parcsuPassUser ,@parcsuKind " & vbCrLf
    vSqlTxt += "                            )"

    Return vSqlTxt
  End Function


  ''' <summary>
  ''' Inserts a roster header. List entries are added separately through GetInsertCashRosterListSql.
  ''' </summary>
  Public Shared Function GetInsertCashRosterSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Insert Into cashRoster ( "
    vSqlTxt += vbCrLf & "crCode , crName " & vbCrLf
    vSqlTxt += "                                  ) Values ("
    vSqlTxt += vbCrLf & "@parcrCode , @parcrName " & vbCrLf
    vSqlTxt += "                            )"

    Return vSqlTxt
  End Function
  ''' <summary>
  ''' Has four placeholders, all bound by InsertCashRosterListData. None of them is replaced by
  ''' DBNull there.
  ''' </summary>
  Public Shared Function GetInsertCashRosterListSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Insert Into cashRosterList ( "
    vSqlTxt += vbCrLf & "crCode , crlInFlag ,crlDeptCode ,crlUserName " & vbCrLf
    vSqlTxt += "                                  ) Values ("
    vSqlTxt += vbCrLf & "@parcrCode , @parcrlInFlag ,@parcrlDeptCode ,@parcrlUserName " & vbCrLf
    vSqlTxt += "                            )"

    Return vSqlTxt
  End Function
  ''' <summary>
  ''' Writes kind, user, csCode and crCode. GetInsertKindUserSql further down writes to the same
  ''' table, but with cskUnitPassFlag in place of the two codes.
  ''' </summary>
  Public Shared Function GetInsertCashKindUserSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Insert Into cashKindUser ( "
    vSqlTxt += vbCrLf & "cskKind , cskUser , csCode , crCode" & vbCrLf
    vSqlTxt += "                                  ) Values ("
    vSqlTxt += vbCrLf & "@parcskKind , @parcskUser , @parcsCode , @parcrCode " & vbCrLf
    vSqlTxt += "                            )"

    Return vSqlTxt
  End Function
#End Region
#Region "   SELECT   SELECT   SELECT   SELECT   SELECT   SELECT  "
  Public Shared Function GetSelectCashSortSql( _
                                  Optional ByVal parcsCode As String = Nothing, _
                                  Optional ByVal parSelectTxt As String = Nothing, _
                                  Optional ByVal parWhereTxt As String = Nothing, _
                                  Optional ByVal parOrderTxt As String = Nothing _
                                              ) As String

    Dim vSqlTxt As String

    ' VB compares a String with Nothing as if Nothing were the empty string, so both Nothing and
    ' "" fall through to the default column list. The same rule governs every "<> Nothing" test on
    ' strings in this class.
    If parSelectTxt <> Nothing Then
      vSqlTxt = parSelectTxt
    Else
      vSqlTxt = " Select * "
    End If

    ' parSelectTxt is joined without a separator. The leading spaces of this piece keep From apart
    ' from the caller's last column.
    vSqlTxt += "  From  cashSort CS" & vbCrLf
    ' 1=1 is always true, which lets each optional condition begin with And no matter which others
    ' were added.
    vSqlTxt += "  Where 1=1 " & vbCrLf
    If parcsCode <> Nothing Then
      ' The text names @parcsCode only when this branch runs. GetCashSortDT binds that parameter
      ' in every case, with DBNull when the code is empty, so a custom parWhereTxt can also refer
      ' to it.
      vSqlTxt += " And CS.csCode =  @parcsCode " & vbCrLf
    End If

    If parWhereTxt <> Nothing Then
      ' parWhereTxt is pasted in verbatim after the last condition, so it must start with a space
      ' and a connector, for example " And CS.csName Like @parName ". Any placeholder it uses has
      ' to be in the collection that the executor binds.
      vSqlTxt += parWhereTxt
    End If

    vSqlTxt += "  Order By  "
    If parOrderTxt <> Nothing Then
      vSqlTxt += parOrderTxt
    Else
      ' ORDER BY 1 sorts by the first column of the select list, which for Select * is the table's
      ' first column.
      vSqlTxt += "  1  "
    End If

    Return vSqlTxt

  End Function
  ''' <summary>
  ''' Assembled the same way as GetSelectCashSortSql, with up to three equality filters joined by
  ''' AND. Passing both csCode and kind returns only the rows that match both.
  ''' </summary>
  Public Shared Function GetSelectCashSortUserSql( _
                                 Optional ByVal parcsCode As String = Nothing, _
                                 Optional ByVal parcsuKind As String = Nothing, _
                                 Optional ByVal parcsuPassUser As String = Nothing, _
                                 Optional ByVal parSelectTxt As String = Nothing, _
                                 Optional ByVal parWhereTxt As String = Nothing, _
                                 Optional ByVal parOrderTxt As String = Nothing _
                                             ) As String

    Dim vSqlTxt As String

    If parSelectTxt <> Nothing Then
      vSqlTxt = parSelectTxt
    Else
      vSqlTxt = " Select * "
      ' The correlated subquery adds the sort name to each row. It yields NULL when no cashSort
      ' row matches, and SQL Server raises an error if more than one matches, so csCode must be
      ' unique in cashSort.
      vSqlTxt += vbCrLf & "       ,(SELECT csName FROM cashSort WHERE csCode=CSU.csCode) AS csName "
    End If

    vSqlTxt += "  From  cashSortUser CSU" & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    If parcsCode <> Nothing Then
      vSqlTxt += " And CSU.csCode =  @parcsCode " & vbCrLf
    End If
    If parcsuKind <> Nothing Then
      vSqlTxt += " And CSU.csuKind =  @parcsuKind " & vbCrLf
    End If
    If parcsuPassUser <> Nothing Then
      ' This piece ends without a line break, so whatever is appended next, parWhereTxt or "
      ' Order By", depends on its own leading spaces.
      vSqlTxt += " And CSU.csuPassUser =  @parcsuPassUser "
    End If

    If parWhereTxt <> Nothing Then
      vSqlTxt += parWhereTxt
    End If

    vSqlTxt += "  Order By  "
    If parOrderTxt <> Nothing Then
      vSqlTxt += parOrderTxt
    Else
      vSqlTxt += "  1  "
    End If

    Return vSqlTxt

  End Function

  ''' <summary>
  ''' Roster query on the CR alias. A parWhereTxt or parOrderTxt that qualifies columns should use
  ''' that alias.
  ''' </summary>
  Public Shared Function GetSelectCashRosterSql( _
                                 Optional ByVal parcrCode As String = Nothing, _
                                 Optional ByVal parSelectTxt As String = Nothing, _
                                 Optional ByVal parWhereTxt As String = Nothing, _
                                 Optional ByVal parOrderTxt As String = Nothing _
                                             ) As String

    Dim vSqlTxt As String

    If parSelectTxt <> Nothing Then
      vSqlTxt = parSelectTxt
    Else
      vSqlTxt = " Select * "
    End If

    vSqlTxt += "  From  cashRoster CR" & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    If parcrCode <> Nothing Then
      vSqlTxt += " And CR.crCode =  @parcrCode " & vbCrLf
    End If

    If parWhereTxt <> Nothing Then
      vSqlTxt += parWhereTxt
    End If

    vSqlTxt += "  Order By  "
    If parOrderTxt <> Nothing Then
      vSqlTxt += parOrderTxt
    Else
      vSqlTxt += "  1  "
    End If

    Return vSqlTxt

  End Function
  Public Shared Function GetSelectCashRosterListSql( _
                             Optional ByVal parcsCode As String = Nothing, _
                             Optional ByVal parSelectTxt As String = Nothing, _
                             Optional ByVal parWhereTxt As String = Nothing, _
                             Optional ByVal parOrderTxt As String = Nothing _
                                         ) As String

    Dim vSqlTxt As String

    If parSelectTxt <> Nothing Then
      vSqlTxt = parSelectTxt
    Else
      vSqlTxt = " Select * "
    End If

    vSqlTxt += "  From  cashRosterList CRL" & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    If parcsCode <> Nothing Then
      vSqlTxt += " And CRL.crCode =  @parcrCode " & vbCrLf
    End If


    If parWhereTxt <> Nothing Then
      vSqlTxt += parWhereTxt
    End If

    vSqlTxt += "  Order By  "
    If parOrderTxt <> Nothing Then
      vSqlTxt += parOrderTxt
    Else
      vSqlTxt += "  1  "
    End If

    Return vSqlTxt

  End Function
  ''' <summary>
  ''' The default select adds a kind label plus the sort and roster names beside each cashKindUser
  ''' row. A custom parSelectTxt replaces all four pieces, so the derived columns disappear with it.
  ''' </summary>
  Public Shared Function GetSelectCashKindUserSql( _
                                 Optional ByVal parcskKind As String = Nothing, _
                                 Optional ByVal parcskUser As String = Nothing, _
                                 Optional ByVal parSelectTxt As String = Nothing, _
                                 Optional ByVal parWhereTxt As String = Nothing, _
                                 Optional ByVal parOrderTxt As String = Nothing _
                                             ) As String

    Dim vSqlTxt As String

    If parSelectTxt <> Nothing Then
      vSqlTxt = parSelectTxt
    Else

      vSqlTxt = " Select  * "
      ' cskKind 0 and 1 each get their own label. Any other value, NULL included, falls to the
      ' ELSE label, because a comparison with NULL is never true.
      vSqlTxt += vbCrLf & "       , (CASE WHEN KU.cskKind=0 THEN '零用金' WHEN KU.cskKind=1 THEN '電子支付' ELSE '支付廠商' END) AS cskKindName "
      ' As with the name lookups elsewhere, each subquery gives NULL on no match and fails on more
      ' than one. csCode and crCode are therefore expected to be unique in their own tables.
      vSqlTxt += vbCrLf & "       , (SELECT csName FROM cashSort WHERE KU.csCode=csCode) AS csName "
      ' The closing vbCrLf separates the last subquery from the From piece that follows.
      vSqlTxt += vbCrLf & "       , (SELECT crName FROM cashRoster WHERE KU.crCode=crCode) AS crName " & vbCrLf

    End If

    vSqlTxt += "  From  cashKindUser KU" & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    If parcskKind <> Nothing Then
      vSqlTxt += " And KU.cskKind =  @parcskKind " & vbCrLf
    End If
    If parcskUser <> Nothing Then
      vSqlTxt += " And KU.cskUser =  @parcskUser " & vbCrLf
    End If


    If parWhereTxt <> Nothing Then
      vSqlTxt += parWhereTxt
    End If

    vSqlTxt += "  Order By  "
    If parOrderTxt <> Nothing Then
      vSqlTxt += parOrderTxt
    Else
      vSqlTxt += "  1  "
    End If

    Return vSqlTxt

  End Function

  ''' <summary>
  ''' Returns one row per distinct crCode among the matching cashKindUser rows, together with the
  ''' roster name. parcsCode is the last optional parameter, after parOrderTxt, so callers must
  ''' either name it or fill every earlier position.
  ''' </summary>
  Public Shared Function GetSelectCashCrSql( _
                                 Optional ByVal parcskKind As String = Nothing, _
                                 Optional ByVal parcskUser As String = Nothing, _
                                 Optional ByVal parSelectTxt As String = Nothing, _
                                 Optional ByVal parWhereTxt As String = Nothing, _
                                 Optional ByVal parOrderTxt As String = Nothing, _
                                 Optional ByVal parcsCode As String = Nothing _
                                             ) As String

    Dim vSqlTxt As String

    If parSelectTxt <> Nothing Then
      vSqlTxt = parSelectTxt
    Else

      ' With DISTINCT, SQL Server requires ORDER BY items to appear in the select list. A custom
      ' parOrderTxt must therefore use crCode, crName or a column position; the default 1 orders
      ' by crCode.
      vSqlTxt = " Select  DISTINCT KU.crCode "
      vSqlTxt += vbCrLf & "       , (SELECT crName FROM cashRoster WHERE KU.crCode=crCode) AS crName " & vbCrLf

    End If

    vSqlTxt += "  From  cashKindUser KU" & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    If parcskKind <> Nothing Then
      vSqlTxt += " And KU.cskKind =  @parcskKind " & vbCrLf
    End If
    If parcskUser <> Nothing Then
      vSqlTxt += " And KU.cskUser =  @parcskUser " & vbCrLf
    End If
    If parcsCode <> Nothing Then
      ' csCode is unqualified, but KU is the only table in the FROM clause, so it resolves to
      ' KU.csCode.
      vSqlTxt += " AND csCode=@parcsCode " & vbCrLf
    End If


    If parWhereTxt <> Nothing Then
      vSqlTxt += parWhereTxt
    End If

    vSqlTxt += "  Order By  "
    If parOrderTxt <> Nothing Then
      vSqlTxt += parOrderTxt
    Else
      vSqlTxt += "  1  "
    End If

    Return vSqlTxt

  End Function

  ''' <summary>
  ''' Mirrors GetSelectCashCrSql over csCode: one row per distinct sort code among the matching
  ''' cashKindUser rows, with its name. The DISTINCT ordering rule applies to parOrderTxt here too.
  ''' </summary>
  Public Shared Function GetSelectCashCsSql( _
                                Optional ByVal parcskKind As String = Nothing, _
                                Optional ByVal parcskUser As String = Nothing, _
                                Optional ByVal parSelectTxt As String = Nothing, _
                                Optional ByVal parWhereTxt As String = Nothing, _
                                Optional ByVal parOrderTxt As String = Nothing _
                                            ) As String

    Dim vSqlTxt As String

    If parSelectTxt <> Nothing Then
      vSqlTxt = parSelectTxt
    Else

      vSqlTxt = " Select  DISTINCT KU.csCode "
      vSqlTxt += vbCrLf & "       , (SELECT csName FROM cashSort WHERE KU.csCode=csCode) AS csName " & vbCrLf

    End If

    vSqlTxt += "  From  cashKindUser KU" & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    If parcskKind <> Nothing Then
      vSqlTxt += " And KU.cskKind =  @parcskKind " & vbCrLf
    End If
    If parcskUser <> Nothing Then
      vSqlTxt += " And KU.cskUser =  @parcskUser " & vbCrLf
    End If


    If parWhereTxt <> Nothing Then
      vSqlTxt += parWhereTxt
    End If

    vSqlTxt += "  Order By  "
    If parOrderTxt <> Nothing Then
      vSqlTxt += parOrderTxt
    Else
      vSqlTxt += "  1  "
    End If

    Return vSqlTxt

  End Function

#End Region
#End Region

#Region "<--SQL函數-->"
  '<summary>
  'UPDATE CashSortDatA
  '</summary>
#Region "   UPDATE   UPDATE   UPDATE   UPDATE   UPDATE   UPDATE   "
  ''' <summary>
  ''' Follows the write pattern shared by every Update, Insert and Delete executor below. It binds
  ''' the parameters, hands the SQL text to CheckConnection with the ByRef command, connection and
  ''' transaction, runs the command, and returns "Y" on success. Errors are never swallowed: they
  ''' reach the caller after any rollback done here.
  ''' </summary>
  Public Shared Function UpdateCashSortData( _
            ByVal parcsCode As String, _
            ByVal parcsName As String, _
            Optional ByVal parOldcsCode As String = Nothing, _
            Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
            Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
            Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                  ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
    vPa.Value = parcsCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcsCode", SqlDbType.VarChar)
    ' When the old code is omitted or empty, it defaults to the new one. GetEditCashSortSql keys
    ' on @parcsCode, so the row touched is always the one with the new code.
    vPa.Value = IIf(parOldcsCode <> Nothing, parOldcsCode, parcsCode)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsName", SqlDbType.NVarChar)
    ' An empty name is written as NULL, so UpdateCashSortData("A01", "") clears csName instead of
    ' storing an empty string.
    vPa.Value = IIf(parcsName <> Nothing, parcsName, DBNull.Value)
    vPc.Add(vPa)


    ' The returned flag says whether this call took charge of the transaction. If it is True, the
    ' command, connection and transaction in the ByRef variables are committed or rolled back and
    ' then released here. If it is False, nothing is committed or closed here, and the caller's
    ' transaction decides the outcome.
    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetEditCashSortSql)

    Try
      ' Executes the prepared command and ignores its returned value. Success is signalled only by
      ' reaching the Return below.
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        ' The commit happens only when this call owns the transaction. Inside a caller's
        ' transaction, the write stays pending until the caller commits.
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        ' Only an owned transaction is rolled back. A caller's transaction is left intact, so the
        ' caller can decide whether to roll back everything.
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        ' Disposal runs in Finally, so an owned connection is closed after both success and
        ' failure. A connection supplied by the caller is left open for its next command.
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function


  ''' <summary>
  ''' Changes the pass user of one cashSortUser row. With csCode X, kind K, old A and new B, the row
  ''' (X, K, A) becomes (X, K, B). If parOldcsuPassUser is omitted, the old value equals the new
  ''' one, so the WHERE looks for B and the statement only rewrites an existing (X, K, B) row with
  ''' itself.
  ''' </summary>
  Public Shared Function UpdateCashSortUserData( _
                                      ByVal parcsCode As String, _
                                      ByVal parcsuPassUser As String, _
                                      ByVal parcsuKind As String, _
                                      Optional ByVal parOldcsCode As String = Nothing, _
                                      Optional ByVal parOldcsuKind As String = Nothing, _
                                      Optional ByVal parOldcsuPassUser As String = Nothing, _
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                                  ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
    vPa.Value = parcsCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcsCode", SqlDbType.VarChar)
    vPa.Value = IIf(parOldcsCode <> Nothing, parOldcsCode, parcsCode)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuPassUser", SqlDbType.NVarChar)
    vPa.Value = IIf(parcsuPassUser <> Nothing, parcsuPassUser, DBNull.Value)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcsuPassUser", SqlDbType.NVarChar)
    vPa.Value = IIf(parOldcsuPassUser <> Nothing, parOldcsuPassUser, parcsuPassUser)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuKind", SqlDbType.VarChar)
    ' An empty kind is bound as NULL. GetEditCashSortUserSql compares csuKind with @parcsuKind, so
    ' a kind has to be given for any row to match.
    vPa.Value = IIf(parcsuKind <> Nothing, parcsuKind, DBNull.Value)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcsuKind", SqlDbType.NVarChar)
    vPa.Value = IIf(parOldcsuKind <> Nothing, parOldcsuKind, parcsuKind)
    vPc.Add(vPa)


    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetEditCashSortUserSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()

      End If
    End Try

  End Function
  ''' <summary>
  ''' Renames a roster by crCode; an empty name is stored as NULL in crName. Commit, rollback and
  ''' cleanup follow UpdateCashSortData.
  ''' </summary>
  Public Shared Function UpdateCashRosterData( _
         ByVal parcrCode As String, _
         ByVal parcrName As String, _
         Optional ByVal parOldcrCode As String = Nothing, _
         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
         Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
         Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                               ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcrCode", SqlDbType.VarChar)
    vPa.Value = parcrCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcrCode", SqlDbType.VarChar)
    vPa.Value = IIf(parOldcrCode <> Nothing, parOldcrCode, parcrCode)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcrName", SqlDbType.NVarChar)
    vPa.Value = IIf(parcrName <> Nothing, parcrName, DBNull.Value)
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetEditCashRosterSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function
  ''' <summary>
  ''' Writes the flag, department and user name for the roster given by parcrCode. Empty optional
  ''' values are stored as NULL, so omitting parcrlDeptCode clears the department rather than
  ''' keeping it.
  ''' </summary>
  Public Shared Function UpdateCashRosterListData( _
         ByVal parcrCode As String, _
         ByVal parcrlInFlag As String, _
         Optional ByVal parcrlDeptCode As String = Nothing, _
         Optional ByVal parcrlUserName As String = Nothing, _
         Optional ByVal parOldcrCode As String = Nothing, _
         Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
         Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
         Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                               ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcrCode", SqlDbType.VarChar)
    vPa.Value = parcrCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcrCode", SqlDbType.VarChar)
    vPa.Value = IIf(parOldcrCode <> Nothing, parOldcrCode, parcrCode)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcrlInFlag", SqlDbType.VarChar)
    vPa.Value = IIf(parcrlInFlag <> Nothing, parcrlInFlag, DBNull.Value)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcrlDeptCode", SqlDbType.VarChar)
    vPa.Value = IIf(parcrlDeptCode <> Nothing, parcrlDeptCode, DBNull.Value)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcrlUserName", SqlDbType.NVarChar)
    vPa.Value = IIf(parcrlUserName <> Nothing, parcrlUserName, DBNull.Value)
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetEditCashRosterListSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function
  ''' <summary>
  ''' Rewrites a cashKindUser assignment found by its old kind and user. If parOldcskKind and
  ''' parOldcskUser are omitted, the new values also act as keys. For example,
  ''' UpdateCashKindUserData("1", "u1", "S1", "R1") finds the rows of kind 1 and user u1 and sets
  ''' csCode S1 and crCode R1 on them.
  ''' </summary>
  Public Shared Function UpdateCashKindUserData( _
                                      ByVal parcskKind As String, _
                                      ByVal parcskUser As String, _
                                      Optional ByVal parcsCode As String = Nothing, _
                                      Optional ByVal parcrCode As String = Nothing, _
                                      Optional ByVal parOldcskKind As String = Nothing, _
                                      Optional ByVal parOldcskUser As String = Nothing, _
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                                  ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parOldcskKind", SqlDbType.VarChar)
    vPa.Value = IIf(parOldcskKind <> Nothing, parOldcskKind, parcskKind)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
    vPa.Value = parcskKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcskUser", SqlDbType.NVarChar)
    vPa.Value = IIf(parOldcskUser <> Nothing, parOldcskUser, parcskUser)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskUser", SqlDbType.NVarChar)
    vPa.Value = parcskUser
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
    ' csCode and crCode fall back to NULL rather than keeping their stored values, so callers must
    ' pass both to preserve them.
    vPa.Value = IIf(parcsCode <> Nothing, parcsCode, DBNull.Value)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcrCode", SqlDbType.VarChar)
    vPa.Value = IIf(parcrCode <> Nothing, parcrCode, DBNull.Value)
    vPc.Add(vPa)


    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetEditCashKindUserSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()

      End If
    End Try

  End Function

#End Region

  '<summary>
  'INSERT CashSortDatA
  '</summary>
#Region "   INSERT   INSERT   INSERT   INSERT   INSERT   INSERT   "
  ''' <summary>
  ''' Inserts a cashSort row. Both values are bound as given, with no DBNull substitution, unlike
  ''' the Update path.
  ''' </summary>
  Public Shared Function InsertCashSortData( _
      ByVal parcsCode As String, _
      ByVal parcsName As String, _
      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                              ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
    vPa.Value = parcsCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsName", SqlDbType.NVarChar)
    vPa.Value = parcsName
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetInsertCashSortSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Inserts a pass-user assignment. All three key parts are bound as passed, with no NULL
  ''' fallback.
  ''' </summary>
  Public Shared Function InsertCashSortUserData( _
                                      ByVal parcsCode As String, _
                                      ByVal parcsuPassUser As String, _
                                      ByVal parcsuKind As String, _
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                                  ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
    vPa.Value = parcsCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuPassUser", SqlDbType.NVarChar)
    vPa.Value = parcsuPassUser
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuKind", SqlDbType.VarChar)
    vPa.Value = parcsuKind
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetInsertCashSortUserSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function
  ''' <summary>
  ''' Inserts a roster header; list entries go in through InsertCashRosterListData. Passing the same
  ''' ByRef connection and transaction to both calls keeps the header and its entries in one commit.
  ''' </summary>
  Public Shared Function InsertCashRosterData( _
     ByVal parcrCode As String, _
     ByVal parcrName As String, _
     Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
     Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
     Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                             ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcrCode", SqlDbType.VarChar)
    vPa.Value = parcrCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcrName", SqlDbType.NVarChar)
    vPa.Value = parcrName
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetInsertCashRosterSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function
  ''' <summary>
  ''' Inserts one roster entry. All four values are required parameters, and none is converted to
  ''' NULL.
  ''' </summary>
  Public Shared Function InsertCashRosterListData( _
      ByVal parcrCode As String, _
      ByVal parcrlInFlag As String, _
      ByVal parcrlDeptCode As String, _
      ByVal parcrlUserName As String, _
      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                              ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcrCode", SqlDbType.VarChar)
    vPa.Value = parcrCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcrlInFlag", SqlDbType.VarChar)
    vPa.Value = parcrlInFlag
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcrlDeptCode", SqlDbType.VarChar)
    vPa.Value = parcrlDeptCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcrlUserName", SqlDbType.VarChar)
    vPa.Value = parcrlUserName
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetInsertCashRosterListSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function
  ''' <summary>
  ''' The optional csCode and crCode (named without the par prefix) become NULL when empty.
  ''' InsertCashKindUserData("0", "u1") therefore stores a row with both codes NULL.
  ''' </summary>
  Public Shared Function InsertCashKindUserData( _
                                  ByVal parcskKind As String, _
                                  ByVal parcskUser As String, _
                                  Optional ByVal csCode As String = Nothing, _
                                  Optional ByVal crCode As String = Nothing, _
                                  Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                  Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                  Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                          ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.NVarChar)
    vPa.Value = parcskKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskUser", SqlDbType.NVarChar)
    vPa.Value = parcskUser
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
    ' Comparing with Nothing treats "" the same as an omitted code.
    vPa.Value = IIf(csCode <> Nothing, csCode, DBNull.Value)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcrCode", SqlDbType.VarChar)
    vPa.Value = IIf(crCode <> Nothing, crCode, DBNull.Value)
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetInsertCashKindUserSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function

#End Region

  '<summary>
  'DELETE CashSortDatA
  '</summary>
#Region "   DELETE   DELETE   DELETE   DELETE   DELETE   DELETE   "
  ''' <summary>
  ''' Runs GetDeleteCashSortSql for one code. A code with no matching row still returns "Y", because
  ''' the affected row count is not checked.
  ''' </summary>
  Public Shared Function DeleteCashSortData( _
      ByVal parcsCode As String, _
      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                              ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
    vPa.Value = parcsCode
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetDeleteCashSortSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Each argument is bound unchanged and must equal the stored value exactly for the row to be
  ''' removed.
  ''' </summary>
  Public Shared Function DeleteCashSortUserData( _
                                  ByVal parcsCode As String, _
                                  ByVal parcsuPassUser As String, _
                                  ByVal parcsuKind As String, _
                                  Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                  Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                  Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                          ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
    vPa.Value = parcsCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuPassUser", SqlDbType.NVarChar)
    vPa.Value = parcsuPassUser
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuKind", SqlDbType.VarChar)
    vPa.Value = parcsuKind
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetDeleteCashSortUserSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function


  ''' <summary>
  ''' Removes the roster header for parcrCode. Its cashRosterList entries remain unless they are
  ''' deleted with DeleteCashRosterListData, preferably in the same transaction.
  ''' </summary>
  Public Shared Function DeleteCashRosterData( _
       ByVal parcrCode As String, _
       Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
       Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
       Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                               ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcrCode", SqlDbType.VarChar)
    vPa.Value = parcrCode
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetDeleteCashRosterSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Removes one roster entry, identified by code, department and user name together.
  ''' </summary>
  Public Shared Function DeleteCashRosterListData( _
       ByVal parcrCode As String, _
       ByVal parcrlDeptCode As String, _
       ByVal parcrlUserName As String, _
       Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
       Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
       Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                               ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcrCode", SqlDbType.VarChar)
    vPa.Value = parcrCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcrlDeptCode", SqlDbType.VarChar)
    vPa.Value = parcrlDeptCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcrlUserName", SqlDbType.VarChar)
    vPa.Value = parcrlUserName
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetDeleteCashRosterListSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function
  ''' <summary>
  ''' Removes the cashKindUser row for one kind, user and csCode. DeleteKindUserData instead removes
  ''' every csCode of that kind and user.
  ''' </summary>
  Public Shared Function DeleteCashKindUserData( _
                                  ByVal parcskKind As String, _
                                  ByVal parcskUser As String, _
                                  ByVal parcsCode As String, _
                                  Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                  Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                  Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                          ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
    vPa.Value = parcskKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskUser", SqlDbType.NVarChar)
    vPa.Value = parcskUser
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
    vPa.Value = parcsCode
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetDeleteCashKindUserSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function
#End Region

#Region "   GetDataTable   GetDataTable   GetDataTable   GetDataTable  "
  Public Shared Function GetCashKindUserDT( _
                                  ByVal parCsmKind As String, _
                                  Optional ByVal parCskUser As String = Nothing, _
                                  Optional ByVal parSelectTxt As String = Nothing, _
                                  Optional ByVal parWhereTxt As String = Nothing, _
                                  Optional ByVal parOrderTxt As String = Nothing, _
                                  Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                  Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                  Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                         ) As DataTable

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter

    Try
      vPc = New ParameterCollection

      vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
      vPa.Value = IIf(parCsmKind <> Nothing, parCsmKind, DBNull.Value)
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parCskUser", SqlDbType.NVarChar)
      vPa.Value = IIf(parCskUser <> Nothing, parCskUser, DBNull.Value)
      vPc.Add(vPa)

      ' The ByRef command, connection and transaction are forwarded to CreateSqlCommand together
      ' with the text and the parameters.
      Return GetDBTable(CreateSqlCommand( _
                                  GetSelectCashKindUserSql( _
                                                          parCsmKind, _
                                                          parCskUser, _
                                                          parSelectTxt, _
                                                          parWhereTxt, _
                                                          parOrderTxt), _
                                          vPc, parSqlCm, parSqlCn, parSqlTrans))
    Catch ex As Exception
      Throw ex
    Finally
      ' Outside a transaction, the connection returned through parSqlCn is closed once the table
      ' has been read. Inside one, it stays open so the caller can keep using it.
      If parSqlTrans Is Nothing Then
        CloseCn(parSqlCn)
      End If
    End Try
  End Function

  ''' <summary>
  ''' Returns the distinct roster codes for a kind, with optional user and csCode filters. parcsCode
  ''' sits after the three ByRef arguments, so callers pass it by name.
  ''' </summary>
  Public Shared Function GetCashCrDT( _
                                ByVal parCsmKind As String, _
                                 Optional ByVal parCskUser As String = Nothing, _
                                 Optional ByVal parSelectTxt As String = Nothing, _
                                 Optional ByVal parWhereTxt As String = Nothing, _
                                 Optional ByVal parOrderTxt As String = Nothing, _
                                 Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                 Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                 Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing, _
                                 Optional ByVal parcsCode As String = Nothing _
                                        ) As DataTable

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter

    Try
      vPc = New ParameterCollection

      vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
      vPa.Value = IIf(parCsmKind <> Nothing, parCsmKind, DBNull.Value)
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parCskUser", SqlDbType.NVarChar)
      vPa.Value = IIf(parCskUser <> Nothing, parCskUser, DBNull.Value)
      vPc.Add(vPa)

      ' Bound in every case, although GetSelectCashCrSql names @parcsCode only when the code is
      ' non-empty.
      vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
      vPa.Value = IIf(parcsCode <> Nothing, parcsCode, DBNull.Value)
      vPc.Add(vPa)

      Return GetDBTable(CreateSqlCommand( _
                                  GetSelectCashCrSql( _
                                                          parCsmKind, _
                                                          parCskUser, _
                                                          parSelectTxt, _
                                                          parWhereTxt, _
                                                          parOrderTxt, _
                                                          parcsCode), _
                                          vPc, parSqlCm, parSqlCn, parSqlTrans))
    Catch ex As Exception
      Throw ex
    Finally
      If parSqlTrans Is Nothing Then
        CloseCn(parSqlCn)
      End If
    End Try
  End Function

  ''' <summary>
  ''' Returns the distinct sort codes for a kind, with an optional user filter, read through
  ''' GetSelectCashCsSql.
  ''' </summary>
  Public Shared Function GetCashCsDT( _
                             ByVal parCsmKind As String, _
                              Optional ByVal parCskUser As String = Nothing, _
                              Optional ByVal parSelectTxt As String = Nothing, _
                              Optional ByVal parWhereTxt As String = Nothing, _
                              Optional ByVal parOrderTxt As String = Nothing, _
                              Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                              Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                              Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                     ) As DataTable

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter

    Try
      vPc = New ParameterCollection

      vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
      vPa.Value = IIf(parCsmKind <> Nothing, parCsmKind, DBNull.Value)
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parCskUser", SqlDbType.NVarChar)
      vPa.Value = IIf(parCskUser <> Nothing, parCskUser, DBNull.Value)
      vPc.Add(vPa)

      Return GetDBTable(CreateSqlCommand( _
                                  GetSelectCashCsSql( _
                                                          parCsmKind, _
                                                          parCskUser, _
                                                          parSelectTxt, _
                                                          parWhereTxt, _
                                                          parOrderTxt), _
                                          vPc, parSqlCm, parSqlCn, parSqlTrans))
    Catch ex As Exception
      Throw ex
    Finally
      If parSqlTrans Is Nothing Then
        CloseCn(parSqlCn)
      End If
    End Try
  End Function


  '取得CashSort資料表
  Public Shared Function GetCashSortDT( _
                                Optional ByVal parcsCode As String = Nothing, _
                                Optional ByVal parSelectTxt As String = Nothing, _
                                Optional ByVal parWhereTxt As String = Nothing, _
                                Optional ByVal parOrderTxt As String = Nothing, _
                                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                         ) As DataTable

    ' Reads one cashSort code, or every row when parcsCode is empty, in which case the filter is
    ' dropped and NULL is bound. The connection is closed afterwards unless a transaction was
    ' supplied.
    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter

    Try
      vPc = New ParameterCollection

      vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.NVarChar)
      vPa.Value = IIf(parcsCode <> Nothing, parcsCode, DBNull.Value)
      vPc.Add(vPa)

      Return GetDBTable(CreateSqlCommand( _
                                  GetSelectCashSortSql( _
                                                          parcsCode, _
                                                          parSelectTxt, _
                                                          parWhereTxt, _
                                                          parOrderTxt), _
                                          vPc, parSqlCm, parSqlCn, parSqlTrans))
    Catch ex As Exception
      Throw ex
    Finally
      If parSqlTrans Is Nothing Then
        CloseCn(parSqlCn)
      End If
    End Try
  End Function

  ''' <summary>
  ''' Reads cashSortUser with any mix of code, kind and pass-user filters. Each empty argument
  ''' removes its condition from the text and binds NULL, so GetCashSortUserDT(parcsuKind:="1")
  ''' returns every sort and pass user of kind 1.
  ''' </summary>
  Public Shared Function GetCashSortUserDT( _
                                Optional ByVal parcsCode As String = Nothing, _
                                Optional ByVal parcsuKind As String = Nothing, _
                                Optional ByVal parcsuPassUser As String = Nothing, _
                                Optional ByVal parSelectTxt As String = Nothing, _
                                Optional ByVal parWhereTxt As String = Nothing, _
                                Optional ByVal parOrderTxt As String = Nothing, _
                                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                       ) As DataTable

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter

    Try
      vPc = New ParameterCollection

      vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
      vPa.Value = IIf(parcsCode <> Nothing, parcsCode, DBNull.Value)
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcsuKind", SqlDbType.VarChar)
      vPa.Value = IIf(parcsuKind <> Nothing, parcsuKind, DBNull.Value)
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcsuPassUser", SqlDbType.NVarChar)
      vPa.Value = IIf(parcsuPassUser <> Nothing, parcsuPassUser, DBNull.Value)
      vPc.Add(vPa)

      Return GetDBTable(CreateSqlCommand( _
                                  GetSelectCashSortUserSql( _
                                                          parcsCode, _
                                                          parcsuKind, _
                                                          parcsuPassUser, _
                                                          parSelectTxt, _
                                                          parWhereTxt, _
                                                          parOrderTxt), _
                                          vPc, parSqlCm, parSqlCn, parSqlTrans))
    Catch ex As Exception
      Throw ex
    Finally
      If parSqlTrans Is Nothing Then
        CloseCn(parSqlCn)
      End If
    End Try
  End Function

  ''' <summary>
  ''' Reads cashRoster by code or, when no code is given, the whole table ordered by its first
  ''' column.
  ''' </summary>
  Public Shared Function GetCashRosterDT( _
                             Optional ByVal parcrCode As String = Nothing, _
                             Optional ByVal parSelectTxt As String = Nothing, _
                             Optional ByVal parWhereTxt As String = Nothing, _
                             Optional ByVal parOrderTxt As String = Nothing, _
                             Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                             Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                             Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                      ) As DataTable

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter

    Try
      vPc = New ParameterCollection

      vPa = New SqlClient.SqlParameter("@parcrCode", SqlDbType.NVarChar)
      vPa.Value = IIf(parcrCode <> Nothing, parcrCode, DBNull.Value)
      vPc.Add(vPa)

      Return GetDBTable(CreateSqlCommand( _
                                  GetSelectCashRosterSql( _
                                                          parcrCode, _
                                                          parSelectTxt, _
                                                          parWhereTxt, _
                                                          parOrderTxt), _
                                          vPc, parSqlCm, parSqlCn, parSqlTrans))
    Catch ex As Exception
      Throw ex
    Finally
      If parSqlTrans Is Nothing Then
        CloseCn(parSqlCn)
      End If
    End Try
  End Function

#End Region
#End Region

  '===============================================================================
#End Region

#Region "<--排序號-->"

  '===============================================================================

  '===============================始於GetMaxCnOrderNoSql===================================
#Region "<--SQL語法-->"
#Region "排序號 SELECT"

  ''' <summary>
  ''' Builds the query for the largest cnOrderNo in cashOrderNo for a phase, kind and year, narrowed
  ''' to a csCode when one is given. The text is shaped by phase, kind, year, csCode and
  ''' parWhereTxt. It yields a single aggregate row, and no Order By is appended.
  ''' </summary>
  Public Shared Function GetMaxCnOrderNoSql( _
                          ByVal parcnPhase As String, _
                          ByVal parcskKind As String, _
                          ByVal parcskUser As String, _
                          ByVal parcnYear As Integer, _
                          Optional ByVal parcsCode As String = Nothing, _
                          Optional ByVal parcrCode As String = Nothing, _
                          Optional ByVal parSelectTxt As String = Nothing, _
                          Optional ByVal parWhereTxt As String = Nothing, _
                          Optional ByVal parOrderTxt As String = Nothing _
                                      )
    Dim vSqlTxt As String

    ' ISNULL turns the NULL that MAX returns over an empty set into 0, so the caller always
    ' receives a number, even before the first order number exists.
    vSqlTxt = "SELECT ISNULL(MAX(cnOrderNo),0) AS MaxCnOrderNo FROM cashOrderNo " & vbCrLf
    vSqlTxt += "WHERE 1=1 " & vbCrLf

    ' Phase, kind and year are mandatory filters, so each combination has its own sequence. For
    ' example, kind 0 and kind 1 in the same phase and year are counted separately.
    vSqlTxt += "AND cnPhase=@parcnPhase " & vbCrLf
    vSqlTxt += "AND cskKind=@parcskKind " & vbCrLf
    vSqlTxt += "AND cnYear=@parcnYear " & vbCrLf
    ' Without a csCode, the maximum spans all codes of that phase, kind and year, so the result
    ' continues one shared sequence.
    If parcsCode <> Nothing Then
      vSqlTxt += "AND csCode=@parcsCode " & vbCrLf
    End If

    If parWhereTxt <> Nothing Then
      ' parWhereTxt goes straight after the fixed conditions and must start with a space and And,
      ' as in the other builders.
      vSqlTxt += parWhereTxt
    End If


    Return vSqlTxt

  End Function
#End Region
#End Region
#Region "<--SQL函數-->"

  '<summary>
  'SELECT Max(CnOrderNo)
  '</summary>
#Region "SELECT MAX排序編號"

  ''' <summary>
  ''' Returns the next free order number, which is the maximum found plus one. For example, stored
  ''' numbers 3 and 7 for the same phase, kind, year and csCode give 8, and no matching rows give 0
  ''' + 1 = 1.
  ''' </summary>
  Public Shared Function GetMaxCnOrderNoData( _
                               ByVal parcnPhase As String, _
                               ByVal parcskKind As String, _
                               ByVal parcskUser As String, _
                               ByVal parcnYear As Integer, _
                               Optional ByVal parcsCode As String = Nothing, _
                               Optional ByVal parcrCode As String = Nothing, _
                               Optional ByVal parSelectTxt As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, _
                               Optional ByVal parOrderTxt As String = Nothing, _
                               Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                               Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                               Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                      ) As Integer

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vDw As Integer

    Try
      vPc = New ParameterCollection

      ' The builder's fixed text names phase, kind, year and, when one is given, csCode. The other
      ' bound parameters are available to a parWhereTxt that refers to them.
      vPa = New SqlClient.SqlParameter("@parcrCode", SqlDbType.VarChar)
      vPa.Value = IIf(parcrCode <> Nothing, parcrCode, DBNull.Value)
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcnPhase", SqlDbType.VarChar)
      vPa.Value = parcnPhase
      vPc.Add(vPa)


      vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
      vPa.Value = parcskKind
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcskUser", SqlDbType.NVarChar)
      vPa.Value = parcskUser
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
      vPa.Value = IIf(parcsCode <> Nothing, parcsCode, DBNull.Value)
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcnYear", SqlDbType.Int)
      vPa.Value = parcnYear
      vPc.Add(vPa)


      ' Val converts the scalar returned by GetDBVal to a Double, which is then stored in the
      ' Integer vDw.
      vDw = Val(GetDBVal(CreateSqlCommand( _
                                   GetMaxCnOrderNoSql( _
                                                  parcnPhase, _
                                                  parcskKind, _
                                                  parcskUser, _
                                                  parcnYear, _
                                                  parcsCode, _
                                                  parcrCode, _
                                                  parSelectTxt, _
                                                  parWhereTxt, _
                                                  parOrderTxt), _
                                           vPc, parSqlCm, parSqlCn, parSqlTrans)))
      ' Adding one here makes the result the next number rather than the current maximum.
      Return vDw + 1
    Catch ex As Exception
      Throw ex
    Finally
      If parSqlTrans Is Nothing Then
        CloseCn(parSqlCn)
      End If
    End Try

  End Function
#End Region
#End Region

#Region "<--SQL語法-->"
#Region "排序號 DELETE"
  ''' <summary>
  ''' Deletes order numbers for a csCode, phase, kind and year. parcsmNo defaults to 0 (Nothing for
  ''' an Integer), and only a value above 0 adds the csmNo condition. GetDeleteCashOrderNoSql(5)
  ''' deletes the single entry with csmNo 5, while GetDeleteCashOrderNoSql() deletes every entry of
  ''' that code, phase, kind and year.
  ''' </summary>
  Public Shared Function GetDeleteCashOrderNoSql( _
                      Optional ByVal parcsmNo As Integer = Nothing _
                                        ) As String

    Dim vSqlTxt As String

    vSqlTxt = " Delete From  cashOrderNo" & vbCrLf
    vSqlTxt += "               Where 1=1 " & vbCrLf
    ' csCode, phase, kind and year are always in the WHERE, so all four must be bound by the
    ' caller.
    vSqlTxt += "                   And csCode = @parcsCode " & vbCrLf
    vSqlTxt += "                   And cnPhase = @parcnPhase " & vbCrLf
    vSqlTxt += "                   And cskKind = @parcskKind " & vbCrLf
    vSqlTxt += "                   AND cnYear=@parcnYear " & vbCrLf
    '只刪除登入所屬科壇的零用金
    If parcsmNo > Nothing Then
      vSqlTxt += "                   And csmNo = @parcsmNo " & vbCrLf
    End If

    Return vSqlTxt
  End Function

#End Region
#Region "排序號 EDIT"
  ''' <summary>
  ''' Sets only cnOrderNo. All five keys in the WHERE use the new-value placeholders, so
  ''' UpdateCashOrderNoData can renumber an entry but cannot move it to another code, phase, kind,
  ''' year or csmNo.
  ''' </summary>
  Public Shared Function GetEditCashOrderNoSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Update cashOrderNo Set " & vbCrLf
    vSqlTxt += "                        cnOrderNo = @parcnOrderNo " & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    vSqlTxt += "                And csCode = @parcsCode " & vbCrLf
    vSqlTxt += "                And cnPhase = @parcnPhase " & vbCrLf
    vSqlTxt += "                And cskKind = @parcskKind " & vbCrLf
    vSqlTxt += "                AND cnYear=@parcnYear " & vbCrLf
    vSqlTxt += "                And csmNo = @parcsmNo " & vbCrLf


    Return vSqlTxt
  End Function
#End Region
#Region "排序號 INSERT"
  ''' <summary>
  ''' Seven columns in matching order; InsertCashOrderNoData binds all seven placeholders.
  ''' </summary>
  Public Shared Function GetInsertCashOrderNoSql() As String
    Dim vSqlTxt As String
    vSqlTxt = " Insert Into cashOrderNo ( "
    vSqlTxt += vbCrLf & "             cnPhase ,cskKind ,csCode ,csmNo ,cnOrderNo,cnOrderBatchNo,cnYear " & vbCrLf
    vSqlTxt += "                      ) Values ("
    vSqlTxt += vbCrLf & "@parcnPhase , @parcskKind ,@parcsCode ,@parcsmNo ,@parcnOrderNo ,@parcnOrderBatchNo,@parcnYear " & vbCrLf
    vSqlTxt += "                      )"

    Return vSqlTxt

  End Function
#End Region
#Region "排序號 SELECT"
  ''' <summary>
  ''' Reads cashOrderNo for a fixed csCode, kind, phase and year, optionally narrowed to one csmNo
  ''' and one cnOrderNo. The Integer optionals default to 0: csmNo is filtered when it is not 0, and
  ''' cnOrderNo only when it is above 0.
  ''' </summary>
  Public Shared Function GetSelectCashOrderNoSql( _
                                  ByVal parcsCode As String, _
                                  ByVal parcnPhase As String, _
                                  ByVal parcskKind As String, _
                                  ByVal parcnYear As Integer, _
                                  Optional ByVal parcsmNo As Integer = Nothing, _
                                  Optional ByVal parcnOrderNo As Integer = Nothing, _
                                  Optional ByVal parSelectTxt As String = Nothing, _
                                  Optional ByVal parWhereTxt As String = Nothing, _
                                  Optional ByVal parOrderTxt As String = Nothing _
                                                ) As String

    Dim vSqlTxt As String

    If parSelectTxt <> Nothing Then
      vSqlTxt = parSelectTxt
    Else
      vSqlTxt = " Select * "
    End If

    vSqlTxt += "  From  cashOrderNo O" & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    vSqlTxt += "        AND csCode=@parcsCode " & vbCrLf
    vSqlTxt += "        AND cskKind=@parcskKind " & vbCrLf
    vSqlTxt += "        AND cnPhase=@parcnPhase " & vbCrLf
    vSqlTxt += "        AND cnYear=@parcnYear " & vbCrLf
    ' For an Integer, a comparison with Nothing is a comparison with 0.
    If parcsmNo <> Nothing Then
      vSqlTxt += " And O.csmNo =  @parcsmNo " & vbCrLf
    End If
    ' cnOrderNo is filtered only for positive values; 0 or a negative number returns every order
    ' number.
    If parcnOrderNo > 0 Then
      vSqlTxt += " AND O.cnOrderNo=@parcnOrderNo " & vbCrLf
    End If

    If parWhereTxt <> Nothing Then
      vSqlTxt += parWhereTxt
    End If

    vSqlTxt += "  Order By  "
    If parOrderTxt <> Nothing Then
      vSqlTxt += parOrderTxt
    Else
      vSqlTxt += "  1  "
    End If

    Return vSqlTxt

  End Function

#End Region
#End Region

#Region "<--SQL函數-->"

  '<summary>
  'UPDATE cashOrderNo
  '</summary>
#Region "排序號 UPDATE"

  ''' <summary>
  ''' Renumbers one cashOrderNo entry. The Old parameters fall back to the new values when omitted,
  ''' but GetEditCashOrderNoSql matches on the new-value placeholders. The entry is therefore
  ''' located by parcsCode, parcnPhase, parcskKind, parcnYear and parcsmNo. For example, passing
  ''' csmNo 12 and order number 4 sets cnOrderNo 4 on the entry with csmNo 12 for the given code,
  ''' phase, kind and year.
  ''' </summary>
  Public Shared Function UpdateCashOrderNoData( _
                                      ByVal parcsCode As String, _
                                      ByVal parcnPhase As String, _
                                      ByVal parcskKind As String, _
                                      ByVal parcsmNo As Integer, _
                                      ByVal parcnOrderNo As Integer, _
                                      ByVal parcnYear As Integer, _
                                      Optional ByVal parOldcsCode As String = Nothing, _
                                      Optional ByVal parOldcnPhase As String = Nothing, _
                                      Optional ByVal parOldcskKind As String = Nothing, _
                                      Optional ByVal parOldcsmNo As Integer = Nothing, _
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                                  ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
    vPa.Value = parcsCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcsCode", SqlDbType.VarChar)
    vPa.Value = IIf(parOldcsCode <> Nothing, parOldcsCode, parcsCode)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcnPhase", SqlDbType.VarChar)
    ' Phase and kind are also key conditions in the WHERE, so they must be non-empty. An empty
    ' value is bound as NULL, and NULL equals nothing.
    vPa.Value = IIf(parcnPhase <> Nothing, parcnPhase, DBNull.Value)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcnPhase", SqlDbType.VarChar)
    vPa.Value = IIf(parOldcnPhase <> Nothing, parOldcnPhase, parcnPhase)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
    vPa.Value = IIf(parcskKind <> Nothing, parcskKind, DBNull.Value)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcskKind", SqlDbType.VarChar)
    vPa.Value = IIf(parOldcskKind <> Nothing, parOldcskKind, parcskKind)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsmNo", SqlDbType.Int)
    vPa.Value = parcsmNo
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcsmNo", SqlDbType.Int)
    ' For an Integer, <> Nothing means <> 0, so an old csmNo of 0 falls back to parcsmNo.
    vPa.Value = IIf(parOldcsmNo <> Nothing, parOldcsmNo, parcsmNo)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcnOrderNo", SqlDbType.Int)
    vPa.Value = parcnOrderNo
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcnYear", SqlDbType.Int)
    vPa.Value = parcnYear
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetEditCashOrderNoSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function

#End Region
  '<summary>
  'INSERT cashOrderNo
  '</summary>
#Region "排序號 INSERT"

  ''' <summary>
  ''' Adds one order-number entry. If no order number or batch number is given, both columns are
  ''' stored as NULL. Passing the result of GetMaxCnOrderNoData as parcnOrderNo stores the next
  ''' number in sequence.
  ''' </summary>
  Public Shared Function InsertCashOrderNoData( _
                                      ByVal parcsCode As String, _
                                      ByVal parcnPhase As String, _
                                      ByVal parcskKind As String, _
                                      ByVal parcsmNo As Integer, _
                                      ByVal parcnYear As Integer, _
                                      Optional ByVal parcnOrderNo As Integer = Nothing, _
                                      Optional ByVal parcnOrderBatchNo As String = Nothing, _
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                              ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
    vPa.Value = parcsCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcnPhase", SqlDbType.VarChar)
    vPa.Value = parcnPhase
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
    vPa.Value = parcskKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsmNo", SqlDbType.Int)
    vPa.Value = parcsmNo
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcnOrderNo", SqlDbType.Int)
    ' Zero or a negative number is written as NULL rather than as the number.
    vPa.Value = IIf(parcnOrderNo > 0, parcnOrderNo, DBNull.Value)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcnOrderBatchNo", SqlDbType.VarChar)
    ' An empty batch number is stored as NULL.
    vPa.Value = IIf(parcnOrderBatchNo <> Nothing, parcnOrderBatchNo, DBNull.Value)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcnYear", SqlDbType.Int)
    vPa.Value = parcnYear
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetInsertCashOrderNoSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function

#End Region
  '<summary>
  'DELETE cashOrderNo
  '</summary>
#Region "排序號 DELETE"

  ''' <summary>
  ''' parcsmNo is forwarded to the builder, so the same value decides both whether the csmNo
  ''' condition exists and what is bound to it.
  ''' </summary>
  Public Shared Function DeleteCashOrderNoData( _
                                      ByVal parcsCode As String, _
                                      ByVal parcnPhase As String, _
                                      ByVal parcskKind As String, _
                                      ByVal parcnYear As Integer, _
                                      Optional ByVal parcsmNo As Integer = Nothing, _
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                              ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
    vPa.Value = parcsCode
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcnPhase", SqlDbType.VarChar)
    vPa.Value = parcnPhase
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
    vPa.Value = parcskKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsmNo", SqlDbType.Int)
    ' When parcsmNo is 0, the builder omits the condition, so this NULL is never compared.
    vPa.Value = IIf(parcsmNo > 0, parcsmNo, DBNull.Value)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcnYear", SqlDbType.Int)
    vPa.Value = parcnYear
    vPc.Add(vPa)

    ' The SQL text is built here from parcsmNo, because the csmNo condition is optional and the
    ' text differs with it.
    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetDeleteCashOrderNoSql(parcsmNo))

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function

#End Region
#End Region

#Region "<--SQL函數-->"
#Region "   GetDataTable   GetDataTable   GetDataTable   GetDataTable  "

  ''' <summary>
  ''' Reads cashOrderNo rows. Phase, kind, code and year are always filtered; csmNo is filtered when
  ''' it is non-zero, and cnOrderNo when it is positive. The Finally block closes the connection
  ''' unless a transaction was supplied.
  ''' </summary>
  Public Shared Function GetCashOrderNoDT(ByVal parcsCode As String, _
                               ByVal parcnPhase As String, _
                               ByVal parcskKind As String, _
                               ByVal parcnYear As Integer, _
                               Optional ByVal parcsmNo As Integer = Nothing, _
                                Optional ByVal parcnOrderNo As Integer = Nothing, _
                                Optional ByVal parSelectTxt As String = Nothing, _
                                Optional ByVal parWhereTxt As String = Nothing, _
                                Optional ByVal parOrderTxt As String = Nothing, _
                                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                       ) As DataTable

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter

    Try
      vPc = New ParameterCollection

      vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
      vPa.Value = parcskKind
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcsCode", SqlDbType.VarChar)
      vPa.Value = parcsCode
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcnPhase", SqlDbType.VarChar)
      vPa.Value = parcnPhase
      vPc.Add(vPa)


      vPa = New SqlClient.SqlParameter("@parcsmNo", SqlDbType.Int)
      ' Non-positive numbers bind NULL. The builder leaves the matching condition out for 0, so
      ' the NULL is not compared in that case.
      vPa.Value = IIf(parcsmNo > 0, parcsmNo, DBNull.Value)
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcnOrderNo", SqlDbType.Int)
      vPa.Value = IIf(parcnOrderNo > 0, parcnOrderNo, DBNull.Value)
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcnYear", SqlDbType.Int)
      vPa.Value = parcnYear
      vPc.Add(vPa)


      Return GetDBTable(CreateSqlCommand( _
                                      GetSelectCashOrderNoSql(parcsCode, parcnPhase, parcskKind, parcnYear, parcsmNo, parcnOrderNo, parSelectTxt, parWhereTxt, parOrderTxt), vPc, parSqlCm, parSqlCn, parSqlTrans))

    Catch ex As Exception
      Throw ex
    Finally
      If parSqlTrans Is Nothing Then
        CloseCn(parSqlCn)
      End If
    End Try
  End Function

#End Region
#End Region
  '===============================終於GetMaxCnOrderNoSql===================================

#End Region

#Region "<--赴會與刪除-->"

  '===============================始於KindUser===================================

#Region "<--SQL語法-->"
#Region "   DELETE   DELETE   DELETE   DELETE   DELETE   DELETE   "
  ''' <summary>
  ''' Deletes every cashKindUser row of a kind and user, whatever its csCode or crCode.
  ''' DeleteCashKindUserData is the narrower form that also requires csCode to match.
  ''' </summary>
  Public Shared Function GetDeleteKindUserSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Delete From  cashKindUser" & vbCrLf
    vSqlTxt += "               Where 1=1 " & vbCrLf
    vSqlTxt += "                   And cskKind = @parcskKind " & vbCrLf
    vSqlTxt += "                   And cskUser = @parcskUser " & vbCrLf

    Return vSqlTxt
  End Function

  Public Shared Function GetDeleteUnitSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Delete From  cashKindUnit " & vbCrLf
    vSqlTxt += "               Where 1=1 " & vbCrLf
    vSqlTxt += "                   And csuKind = @parcsuKind " & vbCrLf
    vSqlTxt += "                   And csuUser = @parcsuUser " & vbCrLf
    vSqlTxt += "                   And (@parcsuUnit IS NULL OR csuUnit = @parcsuUnit) " & vbCrLf

    Return vSqlTxt
  End Function

  Public Shared Function GetDeleteUserPassSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Delete From  cashKindUserPass " & vbCrLf
    vSqlTxt += "               Where 1=1 " & vbCrLf
    vSqlTxt += "                   And cupKind = @parcupKind " & vbCrLf
    vSqlTxt += "                   And cupCskUser = @parcupCskUser " & vbCrLf
    vSqlTxt += "                   And (@parcupPassUser IS NULL OR cupPassUser = @parcupPassUser) " & vbCrLf

    Return vSqlTxt
  End Function
#End Region
#Region "   EDIT   EDIT   EDIT   EDIT    EDIT     EDIT"
  ''' <summary>
  ''' Keyed by old kind and old user; sets kind, user and cskUnitPassFlag, and leaves csCode and
  ''' crCode as stored.
  ''' </summary>
  Public Shared Function GetEditKindUserSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Update cashKindUser Set " & vbCrLf
    vSqlTxt += "                        cskKind = @parcskKind, cskUser = @parcskUser " & vbCrLf
    vSqlTxt += "                      , cskUnitPassFlag = @parcskUnitPassFlag " & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    vSqlTxt += "                And cskKind = @parOldcskKind And cskUser = @parOldcskUser " & vbCrLf

    Return vSqlTxt
  End Function

  ''' <summary>
  ''' Kind, unit and user can all be changed, and the WHERE uses their three old values. vbCrLf
  ''' breaks between the pieces keep the SET list and the WHERE keywords apart.
  ''' </summary>
  Public Shared Function GetEditUnitSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Update cashKindUnit Set " & vbCrLf
    vSqlTxt += "               csuKind = @parcsuKind, csuUnit = @parcsuUnit "
    vSqlTxt += vbCrLf & ", csuUser = @parcsuUser " & vbCrLf
    vSqlTxt += "                    Where 1=1 " & vbCrLf
    vSqlTxt += "                And csuKind = @parOldcsuKind And csuUnit = @parOldcsuUnit"
    vSqlTxt += vbCrLf + "                And csuUser = @parOldcsuUser" & vbCrLf


    Return vSqlTxt
  End Function


  ''' <summary>
  ''' Moves one pass-user row, keyed by its old kind, pass user and owning user, to new values for
  ''' all three.
  ''' </summary>
  Public Shared Function GetEditUserPassSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Update cashKindUserPass Set " & vbCrLf
    vSqlTxt += "                        cupKind = @parcupKind, cupPassUser = @parcupPassUser " & vbCrLf
    vSqlTxt += "                      , cupCskUser = @parcupCskUser " & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    vSqlTxt += "                And cupKind = @parOldcupKind And cupPassUser = @parOldcupPassUser " & vbCrLf
    vSqlTxt += "                And cupCskUser = @parOldcupCskUser " & vbCrLf

    Return vSqlTxt
  End Function

#End Region
#Region "   INSERT   INSERT   INSERT   INSERT   INSERT    INSERT"

  ''' <summary>
  ''' Second insert form for cashKindUser. It writes kind, user and unit-pass flag, and leaves
  ''' csCode and crCode out of the column list.
  ''' </summary>
  Public Shared Function GetInsertKindUserSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Insert Into cashKindUser ( "
    vSqlTxt += vbCrLf & "cskKind , cskUser , cskUnitPassFlag" & vbCrLf
    vSqlTxt += "                                  ) Values ("
    vSqlTxt += vbCrLf & "@parcskKind , @parcskUser , @parcskUnitPassFlag " & vbCrLf
    vSqlTxt += "                            )"

    Return vSqlTxt
  End Function

  ''' <summary>
  ''' Inserts a unit row that links a kind and user to a unit. GetSelectUnitSql shows the row only
  ''' when a cashKindUser row with the same kind and user exists.
  ''' </summary>
  Public Shared Function GetInsertcashKindUnitSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Insert Into cashKindUnit ( "
    vSqlTxt += vbCrLf & "csuKind , csuUnit , csuUser" & vbCrLf
    vSqlTxt += "                                  ) Values ("
    vSqlTxt += vbCrLf & "@parcsuKind , @parcsuUnit , @parcsuUser" & vbCrLf
    vSqlTxt += "                            )"

    Return vSqlTxt
  End Function
  ''' <summary>
  ''' Inserts a pass user for a kind and owning user; UpdateUserPassData and DeleteUserPassData use
  ''' the same three columns as their key.
  ''' </summary>
  Public Shared Function GetInsertUserPassSql() As String

    Dim vSqlTxt As String

    vSqlTxt = " Insert Into cashKindUserPass ( "
    vSqlTxt += vbCrLf & "cupKind , cupCskUser , cupPassUser" & vbCrLf
    vSqlTxt += "                                  ) Values ("
    vSqlTxt += vbCrLf & "@parcupKind , @parcupCskUser , @parcupPassUser" & vbCrLf
    vSqlTxt += "                            )"

    Return vSqlTxt
  End Function
#End Region
#Region "   SELECT   SELECT   SELECT   SELECT   SELECT   SELECT  "
  ''' <summary>
  ''' Plain cashKindUser query. Unlike GetSelectCashKindUserSql, it adds no label or name columns.
  ''' </summary>
  Public Shared Function GetSelectKindUserSql( _
                                  Optional ByVal parcskKind As String = Nothing, _
                                  Optional ByVal parcskUser As String = Nothing, _
                                  Optional ByVal parSelectTxt As String = Nothing, _
                                  Optional ByVal parWhereTxt As String = Nothing, _
                                  Optional ByVal parOrderTxt As String = Nothing _
                                              ) As String

    Dim vSqlTxt As String

    If parSelectTxt <> Nothing Then
      vSqlTxt = parSelectTxt
    Else
      vSqlTxt = " Select * "
    End If

    vSqlTxt += "  From  cashKindUser KU" & vbCrLf
    vSqlTxt += "  Where 1=1 " & vbCrLf
    If parcskKind <> Nothing Then
      vSqlTxt += " And KU.cskKind =  @parcskKind " & vbCrLf
    End If
    If parcskUser <> Nothing Then
      vSqlTxt += " And KU.cskUser =  @parcskUser " & vbCrLf
    End If


    If parWhereTxt <> Nothing Then
      vSqlTxt += parWhereTxt
    End If

    vSqlTxt += "  Order By  "
    If parOrderTxt <> Nothing Then
      vSqlTxt += parOrderTxt
    Else
      vSqlTxt += "  1  "
    End If

    Return vSqlTxt

  End Function
  ''' <summary>
  ''' Lists units per kind and user through an INNER JOIN, so a cashKindUnit row whose kind and user
  ''' have no cashKindUser row is left out. The default columns add the department name from
  ''' codDepartName, which is NULL when no department has that code.
  ''' </summary>
  Public Shared Function GetSelectUnitSql( _
                                  Optional ByVal parcskKind As String = Nothing, _
                                  Optional ByVal parcsuUser As String = Nothing, _
                                  Optional ByVal parSelectTxt As String = Nothing, _
                                  Optional ByVal parWhereTxt As String = Nothing, _
                                  Optional ByVal parOrderTxt As String = Nothing _
                                              ) As String

    Dim vSqlTxt As String

    If parSelectTxt <> Nothing Then
      vSqlTxt = parSelectTxt
    Else
      vSqlTxt = "SELECT KU.cskKind, KU.cskUser, U.csuUnit "
      vSqlTxt += vbCrLf & "      ,(SELECT dptName FROM codDepartName WHERE dptCode=U.csuUnit) AS dptName " & vbCrLf
    End If

    vSqlTxt += "FROM cashKindUser KU INNER JOIN cashKindUnit U ON KU.cskKind=U.csuKind AND KU.cskUser=U.csuUser " & vbCrLf
    ' This text is an SQL line comment, and the vbCrLf at its end closes it. Without that break,
    ' the WHERE and everything after it would be commented out too.
    vSqlTxt += "                     --LEFT JOIN cashKindUserPass UP ON KU.cskKind=UP.cupKind AND KU.cskUser=UP.cupCskUser " & vbCrLf
    vSqlTxt += "WHERE 1=1 " & vbCrLf
    If parcskKind <> Nothing Then
      ' These conditions carry no line break, so parWhereTxt must start with a space.
      vSqlTxt += " AND KU.cskKind = @parcskKind"
    End If
    If parcsuUser <> Nothing Then
      vSqlTxt += " AND U.csuUser=@parcsuUser"
    End If

    If parWhereTxt <> Nothing Then
      vSqlTxt += parWhereTxt
    End If

    vSqlTxt += "  Order By  "
    If parOrderTxt <> Nothing Then
      vSqlTxt += parOrderTxt
    Else
      vSqlTxt += "  1  "
    End If

    Return vSqlTxt

  End Function

  Public Shared Function GetSelectUserPassSql( _
                                                  Optional ByVal parcskKind As String = Nothing, _
                                                  Optional ByVal parcupCskUser As String = Nothing, _
                                                  Optional ByVal parSelectTxt As String = Nothing, _
                                                  Optional ByVal parWhereTxt As String = Nothing, _
                                                  Optional ByVal parOrderTxt As String = Nothing _
                                                              ) As String

    Dim vSqlTxt As String

    If parSelectTxt <> Nothing Then
      vSqlTxt = parSelectTxt
    Else
      ' The trailing space matters because the next piece starts directly with FROM. A custom
      ' parSelectTxt must also end in a space or a line break.
      vSqlTxt = "SELECT cupKind, cupCskUser, cupPassUser "
    End If
    vSqlTxt += "FROM cashKindUserPass " & vbCrLf
    vSqlTxt += "WHERE 1=1 " & vbCrLf
    If parcskKind <> Nothing Then
      vSqlTxt += " AND cupKind = @parcupKind "
    End If
    If parcupCskUser <> Nothing Then
      vSqlTxt += " AND cupCskUser=@parcupCskUser "
    End If

    If parWhereTxt <> Nothing Then
      vSqlTxt += parWhereTxt
    End If

    vSqlTxt += "  Order By  "
    If parOrderTxt <> Nothing Then
      vSqlTxt += parOrderTxt
    Else
      vSqlTxt += "  1  "
    End If

    Return vSqlTxt

  End Function
#End Region
#End Region

#Region "<--SQL函數-->"
  '<summary>
  'UPDATE KindUserData
  '</summary>
#Region "   UPDATE   UPDATE   UPDATE   UPDATE   UPDATE   UPDATE   "
  ''' <summary>
  ''' Rewrites a cashKindUser row found by its old kind and user. The unit-pass flag is always
  ''' written, and an omitted flag stores "0". A call that leaves the flag out therefore resets it
  ''' rather than keeping the stored value.
  ''' </summary>
  Public Shared Function UpdateKindUserData( _
                                      ByVal parcskKind As String, _
                                      ByVal parcskUser As String, _
                                      Optional ByVal parOldcskKind As String = Nothing, _
                                      Optional ByVal parOldcskUser As String = Nothing, _
                                      Optional ByVal parcskUnitPassFlag As String = Nothing, _
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                                  ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parOldcskKind", SqlDbType.VarChar)
    ' If the old kind and user are omitted, the row is looked up by the new values, so a call that
    ' changes neither only rewrites the flag.
    vPa.Value = IIf(parOldcskKind <> Nothing, parOldcskKind, parcskKind)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
    vPa.Value = parcskKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcskUser", SqlDbType.NVarChar)
    vPa.Value = IIf(parOldcskUser <> Nothing, parOldcskUser, parcskUser)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskUser", SqlDbType.NVarChar)
    vPa.Value = parcskUser
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskUnitPassFlag", SqlDbType.VarChar)
    vPa.Value = IIf(parcskUnitPassFlag <> Nothing, parcskUnitPassFlag, "0")
    vPc.Add(vPa)


    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetEditKindUserSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()

      End If
    End Try

  End Function

  ''' <summary>
  ''' Rewrites a unit row; each Old value defaults to its new counterpart. For example,
  ''' UpdateUnitData("1", "D2", "u1", parOldcsuUnit:="D1") moves user u1's kind-1 unit from D1 to
  ''' D2.
  ''' </summary>
  Public Shared Function UpdateUnitData( _
                                      ByVal parcsuKind As String, _
                                      ByVal parcsuUnit As String, _
                                      ByVal parcsuUser As String, _
                                      Optional ByVal parOldcsuKind As String = Nothing, _
                                      Optional ByVal parOldcsuUnit As String = Nothing, _
                                      Optional ByVal parOldcsuUser As String = Nothing, _
                                      Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                      Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                      Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                                  ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parOldcsuKind", SqlDbType.VarChar)
    vPa.Value = IIf(parOldcsuKind <> Nothing, parOldcsuKind, parcsuKind)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuKind", SqlDbType.VarChar)
    vPa.Value = parcsuKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcsuUnit", SqlDbType.VarChar)
    vPa.Value = IIf(parOldcsuUnit <> Nothing, parOldcsuUnit, parcsuUnit)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuUnit", SqlDbType.VarChar)
    vPa.Value = parcsuUnit
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcsuUser", SqlDbType.NVarChar)
    vPa.Value = IIf(parOldcsuUser <> Nothing, parOldcsuUser, parcsuUser)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuUser", SqlDbType.NVarChar)
    vPa.Value = parcsuUser
    vPc.Add(vPa)


    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetEditUnitSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Rewrites a pass-user row. The arguments without the par prefix are the new values, and each
  ''' empty Old argument takes the matching new value. To change only the pass user from A to B,
  ''' call UpdateUserPassData(kind, owner, "B", parOldcupPassUser:="A").
  ''' </summary>
  Public Shared Function UpdateUserPassData( _
                               ByVal cupKind As String, _
                               ByVal cupCskUser As String, _
                               ByVal cupPassUser As String, _
                               Optional ByVal parOldcupKind As String = Nothing, _
                               Optional ByVal parOldcupCskUser As String = Nothing, _
                               Optional ByVal parOldcupPassUser As String = Nothing, _
                               Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                               Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                               Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                           ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parOldcupKind", SqlDbType.VarChar)
    vPa.Value = IIf(parOldcupKind <> Nothing, parOldcupKind, cupKind)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcupKind", SqlDbType.VarChar)
    vPa.Value = cupKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcupCskUser", SqlDbType.NVarChar)
    vPa.Value = IIf(parOldcupCskUser <> Nothing, parOldcupCskUser, cupCskUser)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcupCskUser", SqlDbType.NVarChar)
    vPa.Value = cupCskUser
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parOldcupPassUser", SqlDbType.NVarChar)
    vPa.Value = IIf(parOldcupPassUser <> Nothing, parOldcupPassUser, cupPassUser)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcupPassUser", SqlDbType.NVarChar)
    vPa.Value = cupPassUser
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetEditUserPassSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()

      End If
    End Try

  End Function
#End Region
  '<summary>
  'INSERT KindUserData
  '</summary>
#Region "   INSERT   INSERT   INSERT   INSERT   INSERT   INSERT   "
  ''' <summary>
  ''' On insert, an omitted unit-pass flag is stored as NULL, whereas UpdateKindUserData stores "0"
  ''' in the same case.
  ''' </summary>
  Public Shared Function InsertKindUserData( _
                             ByVal parcskKind As String, _
                             ByVal parcskUser As String, _
                             Optional ByVal parcskUnitPassFlag As String = Nothing, _
                             Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                             Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                             Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                     ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.NVarChar)
    vPa.Value = parcskKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskUser", SqlDbType.NVarChar)
    vPa.Value = parcskUser
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskUnitPassFlag", SqlDbType.VarChar)
    vPa.Value = IIf(parcskUnitPassFlag <> Nothing, parcskUnitPassFlag, DBNull.Value)
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetInsertKindUserSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Adds a unit row; all three values are bound unchanged.
  ''' </summary>
  Public Shared Function InsertUnitData( _
                             ByVal parcsuKind As String, _
                             ByVal parcsuUnit As String, _
                             ByVal parcsuUser As String, _
                             Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                             Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                             Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                     ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcsuKind", SqlDbType.VarChar)
    vPa.Value = parcsuKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuUnit", SqlDbType.VarChar)
    vPa.Value = parcsuUnit
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuUser", SqlDbType.NVarChar)
    vPa.Value = parcsuUser
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetInsertcashKindUnitSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function

  ''' <summary>
  ''' Adds a pass user for a kind and owning user; all three values are bound unchanged.
  ''' </summary>
  Public Shared Function InsertUserPassData( _
                           ByVal parcupKind As String, _
                           ByVal parcupCskUser As String, _
                           ByVal parcupPassUser As String, _
                           Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                           Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                           Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                   ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcupKind", SqlDbType.VarChar)
    vPa.Value = parcupKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcupCskUser", SqlDbType.NVarChar)
    vPa.Value = parcupCskUser
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcupPassUser", SqlDbType.NVarChar)
    vPa.Value = parcupPassUser
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetInsertUserPassSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function
#End Region
  '<summary>
  'DELETE KindUserData
  '</summary>
#Region "   DELETE   DELETE   DELETE   DELETE   DELETE   DELETE   "
  ''' <summary>
  ''' Removes every cashKindUser row of the kind and user. The unit rows and pass users of that pair
  ''' live in other tables and are deleted through DeleteUnitData and DeleteUserPassData.
  ''' </summary>
  Public Shared Function DeleteKindUserData( _
                                  ByVal parcskKind As String, _
                                  ByVal parcskUser As String, _
                                  Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                  Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                  Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                          ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
    vPa.Value = parcskKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcskUser", SqlDbType.NVarChar)
    vPa.Value = parcskUser
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetDeleteKindUserSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function

  ''' <summary>
  ''' The unit is optional. DeleteUnitData("1", "u1") binds NULL and deletes every unit of kind 1
  ''' for u1, while DeleteUnitData("1", "u1", "D1") deletes only D1.
  ''' </summary>
  Public Shared Function DeleteUnitData( _
                                  ByVal parcsuKind As String, _
                                  ByVal parcsuUser As String, _
                                  Optional ByVal parcsuUnit As String = Nothing, _
                                  Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                  Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                  Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                          ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcsuKind", SqlDbType.VarChar)
    vPa.Value = parcsuKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuUnit", SqlDbType.VarChar)
    vPa.Value = IIf(parcsuUnit <> Nothing, parcsuUnit, DBNull.Value)
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcsuUser", SqlDbType.NVarChar)
    vPa.Value = parcsuUser
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetDeleteUnitSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function

  ''' <summary>
  ''' The pass user is optional in the same way: when it is omitted, all pass users of the kind and
  ''' owning user are deleted.
  ''' </summary>
  Public Shared Function DeleteUserPassData( _
                                 ByVal parcupKind As String, _
                                 ByVal parcupCskUser As String, _
                                 Optional ByVal parcupPassUser As String = Nothing, _
                                 Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                 Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                 Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing _
                                         ) As String

    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter
    Dim vbMustCommit As Boolean

    vPc = New ParameterCollection

    vPa = New SqlClient.SqlParameter("@parcupKind", SqlDbType.VarChar)
    vPa.Value = parcupKind
    vPc.Add(vPa)

    vPa = New SqlClient.SqlParameter("@parcupCskUser", SqlDbType.NVarChar)
    vPa.Value = parcupCskUser
    vPc.Add(vPa)


    vPa = New SqlClient.SqlParameter("@parcupPassUser", SqlDbType.NVarChar)
    vPa.Value = IIf(parcupPassUser <> Nothing, parcupPassUser, DBNull.Value)
    vPc.Add(vPa)

    vbMustCommit = CheckConnection(parSqlCm, parSqlTrans, parSqlCn, vPc, GetDeleteUserPassSql)

    Try
      GetDBVal(parSqlCm)

      If vbMustCommit = True Then
        parSqlTrans.Commit()
      End If

      Return "Y"
    Catch ex As Exception
      If vbMustCommit = True Then
        parSqlTrans.Rollback()
        Throw ex
      End If
      Throw ex
    Finally
      If vbMustCommit = True Then
        parSqlCm.Dispose()
        parSqlCn.Close()
        parSqlCn.Dispose()
      End If
    End Try

  End Function
#End Region
#Region "   GetDataTable   GetDataTable   GetDataTable   GetDataTable  "
  '取得KindUser資料表
  Public Shared Function GetSelectKindUserData(ByVal parcskKind As String, _
                                 ByVal parcskUser As String, _
                                 Optional ByVal parSelectTxt As String = Nothing, _
                                 Optional ByVal parWhereTxt As String = Nothing, _
                                 Optional ByVal parOrderTxt As String = Nothing, _
                                 Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                 Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                 Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing _
                                          ) As DataTable

    ' Kind and user are required arguments, but an empty one simply drops its condition from the
    ' text while its parameter is still bound. This reader takes the transaction as parTrans and
    ' closes the connection only when parTrans is Nothing.
    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter

    Try
      vPc = New ParameterCollection

      vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
      vPa.Value = parcskKind
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcskUser", SqlDbType.NVarChar)
      vPa.Value = parcskUser
      vPc.Add(vPa)

      Return GetDBTable(CreateSqlCommand( _
                                  GetSelectKindUserSql( _
                                                          parcskKind, _
                                                          parcskUser, _
                                                          parSelectTxt, _
                                                          parWhereTxt, _
                                                          parOrderTxt), _
                                          vPc, parSqlCm, parSqlCn, parTrans))
    Catch ex As Exception
      Throw ex
    Finally
      If parTrans Is Nothing Then
        CloseCn(parSqlCn)
      End If
    End Try
  End Function
#End Region
#Region "   GetDataTable   GetDataTable   GetDataTable   GetDataTable  "
  '取得Unit資料表
  Public Shared Function GetSelectUnitData( _
                                 Optional ByVal parcskKind As String = Nothing, _
                                 Optional ByVal parcsuUser As String = Nothing, _
                                 Optional ByVal parSelectTxt As String = Nothing, _
                                 Optional ByVal parWhereTxt As String = Nothing, _
                                 Optional ByVal parOrderTxt As String = Nothing, _
                                 Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                 Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                 Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing _
                                          ) As DataTable

    ' Reads kind, user, unit and department rows through GetSelectUnitSql. An empty kind or user
    ' removes that condition from the query.
    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter

    Try
      vPc = New ParameterCollection

      vPa = New SqlClient.SqlParameter("@parcskKind", SqlDbType.VarChar)
      vPa.Value = parcskKind
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcsuUser", SqlDbType.NVarChar)
      vPa.Value = parcsuUser
      vPc.Add(vPa)

      Return GetDBTable(CreateSqlCommand( _
                                  GetSelectUnitSql( _
                                                          parcskKind, _
                                                          parcsuUser, _
                                                          parSelectTxt, _
                                                          parWhereTxt, _
                                                          parOrderTxt), _
                                          vPc, parSqlCm, parSqlCn, parTrans))
    Catch ex As Exception
      Throw ex
    Finally
      If parTrans Is Nothing Then
        CloseCn(parSqlCn)
      End If
    End Try
  End Function

  '取得User資料表
  Public Shared Function GetSelectUserPassData( _
                                Optional ByVal parcupKind As String = Nothing, _
                                Optional ByVal parcupCskUser As String = Nothing, _
                                Optional ByVal parSelectTxt As String = Nothing, _
                                Optional ByVal parWhereTxt As String = Nothing, _
                                Optional ByVal parOrderTxt As String = Nothing, _
                                Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, _
                                Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, _
                                Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing _
                                                     ) As DataTable

    ' parcupKind is passed to the builder's parcskKind argument and bound as @parcupKind, which is
    ' the name the builder's text uses.
    Dim vPc As ParameterCollection
    Dim vPa As SqlClient.SqlParameter

    Try
      vPc = New ParameterCollection

      vPa = New SqlClient.SqlParameter("@parcupKind", SqlDbType.VarChar)
      vPa.Value = parcupKind
      vPc.Add(vPa)

      vPa = New SqlClient.SqlParameter("@parcupCskUser", SqlDbType.NVarChar)
      vPa.Value = parcupCskUser
      vPc.Add(vPa)

      Return GetDBTable(CreateSqlCommand( _
                                  GetSelectUserPassSql( _
                                                          parcupKind, _
                                                          parcupCskUser, _
                                                          parSelectTxt, _
                                                          parWhereTxt, _
                                                          parOrderTxt), _
                                          vPc, parSqlCm, parSqlCn, parTrans))
    Catch ex As Exception
      Throw ex
    Finally
      If parTrans Is Nothing Then
        CloseCn(parSqlCn)
      End If
    End Try
  End Function
#End Region
#End Region
  '===============================終於KindUser===================================

#End Region


End Class
