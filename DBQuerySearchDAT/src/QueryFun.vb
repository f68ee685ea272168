Imports System.Data.SqlClient
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool

''' <summary>
''' Shared helpers that build SELECT text for the field-definition, user-field and rule tables, run
''' some of them as DataTables, and turn a comma list of field names into a select or aggregate
''' column list using the SQL stored per field.
''' </summary>
Public Class QueryFun

    ''' <summary>
    ''' 返回SeaBaseFieldData 查询 SQL 指令 
    ''' </summary>
    Public Shared Function GetSeaBaseFieldDataSql( _
            ByVal parSeaCateCode As String, _
            Optional ByVal parSeaSelectFlag As String = Nothing, _
            Optional ByVal parSeaGroupFlag As String = Nothing, _
            Optional ByVal parSeaOrderFlag As String = Nothing, _
            Optional ByVal parSeaWhereFlag As String = Nothing, _
            Optional ByVal parSeaLevel As String = Nothing, _
            Optional ByVal parStopDate As String = Nothing, _
            Optional ByVal parStopFlag As String = Nothing _
        ) As String
        ' The category filter is always applied; "Where 1=1" lets every optional filter below be
        ' appended uniformly with " And".
        Dim strSql As String = _
        " Select * From seaBaseFieldData B  " & vbCrLf & _
        "       Where 1=1 And seaCateCode=@parSeaCateCode" & vbCrLf

        ' In VB a String compared with Nothing by <> treats Nothing as "", so both Nothing and an
        ' empty string skip the filter. IsNull maps a null flag to '0', so passing "0" also
        ' matches rows whose flag is null.
        If parSeaSelectFlag <> Nothing Then
            strSql += " And IsNull(B.seaSelectFlag, '0')=@parSeaSelectFlag"
        End If

        If parSeaGroupFlag <> Nothing Then
            strSql += " And IsNull(B.seaGroupFlag, '0')=@parSeaGroupFlag"
        End If

        If parSeaOrderFlag <> Nothing Then
            strSql += " And IsNull(B.seaOrderFlag, '0')=@parSeaOrderFlag"
        End If

        If parSeaWhereFlag <> Nothing Then
            strSql += " And IsNull(B.seaWhereFlag, '0')=@parSeaWhereFlag"
        End If

        If parStopFlag <> Nothing Then
            strSql += " And IsNull(seaStopFlag,'0')=@parStopFlag"
        End If

        ' A numeric value is matched exactly. Any other text is read as a comma list: spaces are
        ' stripped and both sides are wrapped in commas. For example, "1, 3" becomes ",1,3,", and
        ' a row with seaLevel 3 gives ",3,", which CharIndex finds. A null level counts as 0.
        If parSeaLevel <> Nothing Then
            If IsNumeric(parSeaLevel) Then
                strSql += " And IsNull(seaLevel, 0) =@parSeaLevel"
            Else
                strSql += " And CharIndex(',' + Cast(IsNull(seaLevel, 0) As varchar(6)) + ',', ',' + Replace(@parSeaLevel, ' ', '') + ',') > 0"
            End If
        End If

        Return strSql
    End Function

    ''' <summary>
    ''' 由Database中 SELECT * FROM SeaBaseFieldData 取得資料表
    ''' </summary>
    Public Shared Function GetSeaBaseFieldDataDT( _
            ByVal parSeaCateCode As String, _
            Optional ByVal parSeaSelectFlag As String = Nothing, _
            Optional ByVal parSeaGroupFlag As String = Nothing, _
            Optional ByVal parSeaOrderFlag As String = Nothing, _
            Optional ByVal parSeaWhereFlag As String = Nothing, _
            Optional ByVal parSeaLevel As String = Nothing, _
            Optional ByVal parStopDate As String = Nothing, _
            Optional ByVal parStopFlag As String = Nothing, _
            Optional ByVal parSqlCn As SqlConnection = Nothing, _
            Optional ByVal parSqlCm As SqlCommand = Nothing, _
            Optional ByVal parSqlTrans As SqlTransaction = Nothing _
        ) As DataTable
        Dim strSql As String = GetSeaBaseFieldDataSql( _
            parSeaCateCode, _
            parSeaSelectFlag, _
            parSeaGroupFlag, _
            parSeaOrderFlag, _
            parSeaWhereFlag, _
            parSeaLevel, _
            parStopDate, _
            parStopFlag _
        )

        ' Parameters are added under the same conditions that added their placeholders in
        ' GetSeaBaseFieldDataSql, so the names in the text and in the collection line up. Changing
        ' a condition in one method means changing it in the other.
        Dim paramCol As New ParameterCollection
        paramCol.Add(GetSqlParameter( _
            "@parSeaCateCode", parSeaCateCode, SqlDbType.VarChar))

        If parSeaSelectFlag <> Nothing Then
            paramCol.Add(GetSqlParameter( _
                "@parSeaSelectFlag", parSeaSelectFlag, SqlDbType.VarChar))
        End If

        If parSeaGroupFlag <> Nothing Then
            paramCol.Add(GetSqlParameter( _
                "@parSeaGroupFlag", parSeaGroupFlag, SqlDbType.VarChar))
        End If

        If parSeaOrderFlag <> Nothing Then
            paramCol.Add(GetSqlParameter( _
                "@parSeaOrderFlag", parSeaOrderFlag, SqlDbType.VarChar))
        End If

        If parSeaWhereFlag <> Nothing Then
            paramCol.Add(GetSqlParameter( _
                "@parSeaWhereFlag", parSeaWhereFlag, SqlDbType.VarChar))
        End If

        If parStopFlag <> Nothing Then
            paramCol.Add(GetSqlParameter( _
                "@parStopFlag", parStopFlag, SqlDbType.VarChar))
        End If

        If parStopDate <> Nothing Then
            paramCol.Add(GetSqlParameter( _
                "@parStopDate", parStopDate, SqlDbType.VarChar))
        End If

        If parSeaLevel <> Nothing Then
            ' The type follows the branch taken in the SQL builder: SmallInt for the equality
            ' test, VarChar for the comma-list text that Replace and CharIndex work on.
            If IsNumeric(parSeaLevel) Then
                paramCol.Add(GetSqlParameter( _
                    "@parSeaLevel", parSeaLevel, SqlDbType.SmallInt))
            Else
                paramCol.Add(GetSqlParameter( _
                    "@parSeaLevel", parSeaLevel, SqlDbType.VarChar))
            End If
        End If

        Return GetDBTable(strSql, paramCol)
    End Function

#Region " SeaUseFieldData " 'SeaUseFieldData Method--------------------------------------

    ''' <summary>
    ''' 返回SeaUseFieldData 查询 SQL 指令 
    ''' </summary>
    Public Shared Function GetSeaUserFieldDataSql( _
            Optional ByVal parDepCode As String = Nothing, _
            Optional ByVal parSubDepCode As String = Nothing, _
            Optional ByVal parTeamCode As String = Nothing, _
            Optional ByVal parSeaLevel As String = Nothing, _
            Optional ByVal parStopDate As String = Nothing, _
            Optional ByVal parStopFlag As String = Nothing, _
            Optional ByVal parSelectFlag As String = Nothing, _
            Optional ByVal parGroupFlag As String = Nothing, _
            Optional ByVal parOrderFlag As String = Nothing, _
            Optional ByVal parWhereFlag As String = Nothing, _
            Optional ByVal parSelectTxt As String = Nothing, _
            Optional ByVal parWhereTxt As String = Nothing, _
            Optional ByVal parOrderTxt As String = Nothing _
        ) As String
        ' The left join keeps user rows that have no matching base field. For those rows the B
        ' columns are null, so the IsNull defaults below treat their flags as '0' and their level
        ' as 0.
        Dim strSql As String = _
        " Select * From seaUseFieldData U  " & vbCrLf & _
        "          Left Join seaBaseFieldData B On U.seaFieldNo=B.seaFieldNo " & vbCrLf & _
        "       Where 1=1 "

        ' Values are written into the text with single quotes doubled rather than sent as
        ' parameters. An empty or null stored code is replaced by the argument itself, so it
        ' always matches. Otherwise the stored code must start with the argument. For example,
        ' with "A1", the codes "A12" and "" match and "B2" does not.
        If parDepCode <> Nothing Then
            strSql += " And IsNull(NullIF(U.seaDepCode,''),'" & Replace(parDepCode, "'", "''") & "') Like '" & Replace(parDepCode, "'", "''") & "%'"
        End If

        If parSubDepCode <> Nothing Then
            strSql += " And IsNull(NullIF(U.seaSubDepCode,''),'" & Replace(parSubDepCode, "'", "''") & "') Like '" & Replace(parSubDepCode, "'", "''") & "%'"
        End If

        If parTeamCode <> Nothing Then
            strSql += " And IsNull(NullIF(U.seaTeamCode,''),'" & Replace(parTeamCode, "'", "''") & "') Like '" & Replace(parTeamCode, "'", "''") & "%'"
        End If

        ' Each flag test maps a null B flag to '0', so "0" matches both unset flags and user rows
        ' that have no base row.
        If parSelectFlag <> Nothing Then
            strSql += " And IsNull(B.seaSelectFlag, '0')='" & Replace(parSelectFlag, "'", "''") & "'"
        End If

        If parGroupFlag <> Nothing Then
            strSql += " And IsNull(B.seaGroupFlag, '0')='" & Replace(parGroupFlag, "'", "''") & "'"
        End If

        If parOrderFlag <> Nothing Then
            strSql += " And IsNull(B.seaOrderFlag, '0')='" & Replace(parOrderFlag, "'", "''") & "'"
        End If

        If parWhereFlag <> Nothing Then
            strSql += " And IsNull(B.seaWhereFlag, '0')='" & Replace(parWhereFlag, "'", "''") & "'"
        End If

        If parStopFlag <> Nothing Then
            strSql += " And IsNull(B.seaStopFlag,'0')='" & Replace(parStopFlag, "'", "''") & "'"
        End If

        If parSeaLevel <> Nothing Then
            If IsNumeric(parSeaLevel) Then
                ' This value is appended unquoted, but only after IsNumeric has accepted it.
                ' Non-numeric text goes to the quoted comma-list branch, which works the same way
                ' as in GetSeaBaseFieldDataSql.
                strSql += " And IsNull(B.seaLevel, 0) = " & parSeaLevel
            Else
                strSql += " And CharIndex(',' + Cast(IsNull(B.seaLevel, 0) As varchar(6)) + ',', ',' + Replace('" & Replace(parSeaLevel, "'", "''") & "', ' ', '') + ',') > 0"
            End If
        End If

        Return strSql
    End Function


#End Region 'SeaUseFieldData Method-----------------------------------------------------


#Region " SeaRuleData " 'SeaRuleData Method--------------------------------------

    ''' <summary>
    ''' 返回SeaRuleData 查询 SQL 指令 
    ''' </summary>
    Public Shared Function GetSeaRuleDataSql( _
            Optional ByVal parSrmNo As Integer = Nothing, _
            Optional ByVal parSrmBgtDepCode As String = Nothing, _
            Optional ByVal parSrmWorkDepCode As String = Nothing, _
            Optional ByVal parSrmEmpName As String = Nothing, _
            Optional ByVal parSrmEmpNo As String = Nothing, _
            Optional ByVal parSrmTeamCode As String = Nothing, _
            Optional ByVal parSelectTxt As String = Nothing, _
            Optional ByVal parWhereTxt As String = Nothing, _
            Optional ByVal parOrderTxt As String = Nothing _
        ) As String
        ' The inner join keeps only rule rows whose srmNo exists in seaRuleMain. FullFieldValue
        ' joins the selected and unselected values and adds ", " only when the unselected part is
        ' non-empty. For example, "A" and "B" give "A, B", "A" and null give "A", and null and "B"
        ' give ", B". Distinct removes duplicate result rows.
        Dim strSql As String = _
            "Select Distinct " & vbCrLf & _
            "           R.* , IsNull(srdSelectValue,'') " & _
            "+ (Case When IsNull(srdUnSelectValue,'')<>'' Then ', ' Else '' End) " & _
            " + IsNull(srdUnSelectValue,'') As FullFieldValue " & vbCrLf & _
            "       From seaRuleMain M Join seaRuleData R On M.srmNo=R.srmNo " & vbCrLf & vbCrLf & _
            "           Where 1=1 "

        ' The Integer parameter defaults to 0 when omitted, so only a positive number adds the
        ' srmNo filter. It is inlined as a number, needing no quoting.
        If parSrmNo > 0 Then
            strSql += " And R.srmNo=" & parSrmNo & vbCrLf
        End If
        If parSrmBgtDepCode <> Nothing Then
            strSql += " And R.srmBgtDepCode='" + Replace(parSrmBgtDepCode, "'", "''") + "'" + vbCrLf
        End If
        If parSrmWorkDepCode <> Nothing Then
            strSql += " And R.srmWorkDepCode='" + Replace(parSrmWorkDepCode, "'", "''") + "'" + vbCrLf
        End If

        If parSrmTeamCode <> Nothing Then
            strSql += " And R.srmTeamCode='" + Replace(parSrmTeamCode, "'", "''") + "'" + vbCrLf
        End If

        Return strSql
    End Function

    Public Shared Function GetSeaRuleDataDT( _
           Optional ByVal parSrmNo As Integer = Nothing, _
            Optional ByVal parSrmBgtDepCode As String = Nothing, _
            Optional ByVal parSrmWorkDepCode As String = Nothing, _
            Optional ByVal parSrmEmpName As String = Nothing, _
            Optional ByVal parSrmEmpNo As String = Nothing, _
            Optional ByVal parSrmTeamCode As String = Nothing _
        ) As DataTable
        ' The three text arguments are passed as Nothing. The rule values are already inlined in
        ' the SQL, so GetDBTable is called without a parameter collection.
        Dim strSql As String = GetSeaRuleDataSql( _
            parSrmNo, _
            parSrmBgtDepCode, _
            parSrmWorkDepCode, _
            parSrmEmpName, _
            parSrmEmpNo, _
            parSrmTeamCode, _
            Nothing, Nothing, Nothing)

        Return GetDBTable(strSql)
    End Function

#End Region 'SeaRuleData Method-----------------------------------------------------

    ''' <summary>
    ''' Builds a column list from seaBaseFieldData for the category. Each requested name is looked
    ''' up by seaFieldName and replaced by its seaFieldSQL expression, optionally wrapped in an
    ''' aggregate and aliased back to the name.
    ''' </summary>
    Public Shared Function GetFieldSQLFrmDB(ByVal parSeaCateCode As String, _
                                            ByVal parSQLField As String, _
                                            Optional ByVal parGroupFlag As Boolean = False, _
                                            Optional ByVal parAsNewName As Boolean = True) As String

        ' Only the category is passed, so every base-field row of the category is loaded, whatever
        ' its flags.
        Dim dtbFieldData As DataTable = GetSeaBaseFieldDataDT( _
                                        parSeaCateCode)

        Dim strFieldSQL As String = ""

        ' Names are split on commas and trimmed before lookup. A name with no matching row is
        ' skipped without error, and when several rows match, only the first in the view is used.
        Dim strFields() As String = parSQLField.Split(","c)
        For lngI As Integer = 0 To UBound(strFields)
            ' RowFilter is reset on the table's default view for each name, so Count and Item(0)
            ' refer only to the current name.
            With dtbFieldData.DefaultView
                .RowFilter = "seaFieldName='" & Trim(strFields(lngI)) & "'"
                If .Count > 0 Then
                    If strFieldSQL <> "" Then strFieldSQL &= ", "
                    If parGroupFlag Then
                        ' Appending "" turns a DBNull SeaGroupTag into an empty string, and an
                        ' empty tag falls back to Max. For example, with "Amt, Dept", where Amt
                        ' has tag "Sum" and SQL "T.Amt" and Dept has no tag, grouping with aliases
                        ' gives "Sum(T.Amt) As Amt", a line break, then ", Max(T.Dept) As Dept".
                        strFieldSQL &= IIf(.Item(0)("SeaGroupTag") & "" = "", "Max", .Item(0)("SeaGroupTag") & "") & "(" & .Item(0)("seaFieldSQL") & ")"
                        If parAsNewName Then strFieldSQL &= " As " & .Item(0)("seaFieldName") & vbCrLf
                    Else
                        ' Without grouping, the stored expression is used as is. The line break is
                        ' added only together with the alias, so without aliases the items are
                        ' separated by ", " alone.
                        strFieldSQL &= .Item(0)("seaFieldSQL")
                        If parAsNewName Then strFieldSQL &= " As " & .Item(0)("seaFieldName") & vbCrLf
                    End If
                End If
            End With
        Next

        Return strFieldSQL
    End Function

End Class
