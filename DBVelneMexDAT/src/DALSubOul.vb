Imports System.EventArgs
Imports System.Data.SqlClient
Imports MyToolFun.SQLDBTool

''' <summary>
''' Builds SQL text for the codSubsidyOutlay link table, which pairs a code version and subsidy
''' subcategory with outlay codes; callers add the named parameters themselves.
''' </summary>
Public Class DALSubOul


    Public Shared Function GetDeleteSql()
        Dim sqlCommand As String = _
            " Delete From  codSubsidyOutlay" & vbCrLf & _
            "                                Where 1=1 " & vbCrLf & _
            "    And codCodeVer = @parcodCodeVer And SubCatCode = @parSubCatCode " & vbCrLf
        Return sqlCommand
    End Function


    Public Shared Function GetEditSql() As String
        Dim sqlCommand As String = _
            " Update codSubsidyOutlay Set " & vbCrLf & _
            "   codCodeVer = @parcodCodeVer, SubCatCode = @parSubCatCode " & vbCrLf & _
            ", OutlayCode = @parOutlayCode " & vbCrLf & _
            "                             Where 1=1 " & vbCrLf & _
            " And codCodeVer = @parOldcodCodeVer And SubCatCode = @parOldSubCatCode " & vbCrLf & _
            " And OutlayCode = @parOldOutlayCode "
        Return sqlCommand
    End Function

    ''' <summary>
    ''' Inserts one link; callers supply the version, subcategory and outlay code parameters.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim sqlcommand As String = _
            " Insert Into codSubsidyOutlay ( " & vbCrLf & _
            "   codCodeVer , SubCatCode , OutlayCode                       " & vbCrLf & _
            "                                    ) Values (" & vbCrLf & _
            "   @parcodCodeVer , @parSubCatCode , @parOutlayCode                       " & vbCrLf & _
            "                            )"
        Return sqlcommand
    End Function

    ''' <summary>
    ''' Plain variant of GetSelectSql that reads the link table alone, without the outlay-name join.
    ''' </summary>
    Public Shared Function GetSelectSqlV1(Optional ByVal parcodCodeVer As Integer = Nothing, _
                        Optional ByVal parSubCatCode As String = Nothing, _
                        Optional ByVal parOutlayCode As String = Nothing, _
                               Optional ByVal parSelectTxt As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, _
                               Optional ByVal parOrderTxt As String = Nothing)
        Dim sqlCommand As String
        ' Caller select text replaces the default column list and must stop before From, since
        ' From is always appended next.
        If parSelectTxt <> Nothing Then
            sqlCommand = parSelectTxt
        Else
            sqlCommand = " Select * "
        End If
        ' Where 1=1 lets each optional filter below start with And, whichever of them are present.
        sqlCommand &= "  From  codSubsidyOutlay" & vbCrLf & _
                      "                                Where 1=1 " & vbCrLf
        If parcodCodeVer > 0 Then
            sqlCommand &= " And codCodeVer =  @parcodCodeVer"
        End If
        If parSubCatCode <> Nothing Then
            sqlCommand &= " And SubCatCode =  @parSubCatCode"
        End If
        If parOutlayCode <> Nothing Then
            sqlCommand &= " And OutlayCode =  @parOutlayCode"
        End If
        ' Extra conditions are appended as written, so they need their own leading space and And.
        If parWhereTxt <> Nothing Then
            sqlCommand &= parWhereTxt
        End If
        ' Without an order text the query sorts by column ordinal 1, the first selected column.
        sqlCommand &= "  Order By  "
        If parOrderTxt <> Nothing Then
            sqlCommand &= parOrderTxt
        Else
            sqlCommand &= "  1  "
        End If
        Return sqlCommand
    End Function

    ''' <summary>
    ''' Reads links left-joined to codOutlayCode, so a link whose outlay code has no match in the
    ''' same version still returns, with null outlay columns.
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal parcodCodeVer As Integer = Nothing, _
                        Optional ByVal parSubCatCode As String = Nothing, _
                        Optional ByVal parOutlayCode As String = Nothing, _
                               Optional ByVal parSelectTxt As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, _
                               Optional ByVal parOrderTxt As String = Nothing)
        Dim sqlCommand As String
        If parSelectTxt <> Nothing Then
            sqlCommand = parSelectTxt
        Else
            ' Builds an indented label: REPLICATE adds one full-width space per level below 1, so
            ' an outlay at level 3 is shown as two full-width spaces, the code, a space and the
            ' name.
            sqlCommand &= " Select S.codCodeVer, O.oulOutlayCode, " & _
                            " REPLICATE('　', ISNULL( O.oulLevel, 0) - 1) + " & _
                            " O.oulOutlayCode + ' ' + " & _
                            " O.oulOutlayName As oulOutlayName, O.oulLevel " & vbCrLf
        End If
        sqlCommand &= "  From  codSubsidyOutlay S Left Join codOutlayCode O ON S.codCodeVer = O.codCodeVer And S.OutlayCode = O.oulOutlayCode " & vbCrLf & _
                      "                                Where 1=1 " & vbCrLf
        ' Qualified with S because both joined tables have a codCodeVer column.
        If parcodCodeVer > 0 Then
            sqlCommand &= " And S.codCodeVer =  @parcodCodeVer"
        End If
        If parSubCatCode <> Nothing Then
            sqlCommand &= " And SubCatCode =  @parSubCatCode"
        End If
        If parOutlayCode <> Nothing Then
            sqlCommand &= " And OutlayCode =  @parOutlayCode"
        End If
        If parWhereTxt <> Nothing Then
            sqlCommand &= parWhereTxt
        End If
        sqlCommand &= "  Order By  "
        If parOrderTxt <> Nothing Then
            sqlCommand &= parOrderTxt
        Else
            sqlCommand &= "  1  "
        End If
        Return sqlCommand
    End Function

    ''' <summary>
    ''' Lists the outlay codes linked to one version and subcategory with their indented labels; the
    ''' inner join drops links whose code has no outlay row. The select list and both filters are
    ''' fixed, so only parWhereTxt and parOrderTxt change the text.
    ''' </summary>
    Public Shared Function LoadSelecteOutlaySql(Optional ByVal parcodCodeVer As Integer = Nothing, _
                        Optional ByVal parSubCatCode As String = Nothing, _
                        Optional ByVal parOutlayCode As String = Nothing, _
                               Optional ByVal parSelectTxt As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, _
                               Optional ByVal parOrderTxt As String = Nothing)
        Dim sqlCommand As String
        sqlCommand &= " Select S.codCodeVer, O.oulOutlayCode, " & _
                        " REPLICATE('　', ISNULL( O.oulLevel, 0) - 1) + " & _
                        " O.oulOutlayCode + ' ' + " & _
                        " O.oulOutlayName As oulOutlayName, O.oulLevel " & vbCrLf
        ' @parCodCodeVer appears in both the join and the Where clause, and @parSubCatCode in the
        ' Where clause, so both parameters must be on the command.
        sqlCommand &= "       From codSubsidyOutlay S " & vbCrLf & _
                      "                Join codOutlayCode O ON S.codCodeVer=@parCodCodeVer And S.codCodeVer = O.codCodeVer " & vbCrLf & _
                      "                           And S.OutlayCode = O.oulOutlayCode  " & vbCrLf & _
                      "       Where S.codCodeVer=@parCodCodeVer And S.SubCatCode=@parSubCatCode " & vbCrLf

        If parWhereTxt <> Nothing Then
            sqlCommand &= parWhereTxt
        End If
        sqlCommand &= "  Order By  "
        If parOrderTxt <> Nothing Then
            sqlCommand &= parOrderTxt
        Else
            ' Default order is by outlay code, so the labels come out in code order.
            sqlCommand &= "    O.oulOutlayCode   "
        End If
        Return sqlCommand
    End Function

    ''' <summary>
    ''' Lists the outlay codes of one version not yet linked to the subcategory, using Not In over
    ''' that subcategory's links; no code returned here is returned by LoadSelecteOutlaySql for the
    ''' same arguments.
    ''' </summary>
    Public Shared Function LoadUnSelectOutlaySql(Optional ByVal parcodCodeVer As Integer = Nothing, _
                        Optional ByVal parSubCatCode As String = Nothing, _
                        Optional ByVal parOutlayCode As String = Nothing, _
                               Optional ByVal parSelectTxt As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, _
                               Optional ByVal parOrderTxt As String = Nothing)
        Dim sqlCommand As String
        sqlCommand &= " Select O.codCodeVer, O.oulOutlayCode, " & _
                        " REPLICATE('　', ISNULL( O.oulLevel, 0) - 1) + " & _
                        " O.oulOutlayCode + ' ' + " & _
                        "O.oulOutlayName As oulOutlayName , O.oulLevel " & vbCrLf
        ' The version parameter is used twice, once for the outlay list and once inside the
        ' subquery, so the excluded links come from the same version.
        sqlCommand &= "       From codOutlayCode O Where O.codCodeVer=@parCodCodeVer " & vbCrLf & _
                      "                           And O.oulOutlayCode Not In (Select S.OutlayCode From codSubsidyOutlay S " & _
                                                                                         "   " & vbCrLf & _
                      "       Where S.codCodeVer=@parCodCodeVer And S.SubCatCode=@parSubCatCode ) " & vbCrLf

        If parWhereTxt <> Nothing Then
            sqlCommand &= parWhereTxt
        End If
        sqlCommand &= "  Order By  "

        If parOrderTxt <> Nothing Then
            sqlCommand &= parOrderTxt
        Else
            sqlCommand &= "    O.oulOutlayCode  "
        End If
        Return sqlCommand
    End Function

End Class
