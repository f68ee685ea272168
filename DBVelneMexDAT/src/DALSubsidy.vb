Imports System.EventArgs
Imports System.Data.SqlClient
Imports MyToolFun.SQLDBTool

''' <summary>
''' Builds SQL text for codSubsidyCatName, which holds a name and level for each subsidy subcategory
''' within a code version.
''' </summary>
Public Class DALSubsidy


    ''' <summary>
    ''' This text touches only codSubsidyCatName; DALSubOul.GetDeleteSql takes the same two
    ''' parameters for the matching link rows.
    ''' </summary>
    Public Shared Function GetDeleteSql()
        Dim sqlCommand As String = _
            " Delete From  codSubsidyCatName" & vbCrLf & _
            "                                Where 1=1 " & vbCrLf & _
            "    And codCodeVer = @parcodCodeVer And SubCatCode = @parSubCatCode " & vbCrLf & _
            " " & vbCrLf
        Return sqlCommand
    End Function


    Public Shared Function GetEditSql() As String
        Dim sqlCommand As String = _
            " Update codSubsidyCatName Set " & vbCrLf & _
            "   codCodeVer = @parcodCodeVer, SubCatCode = @parSubCatCode " & vbCrLf & _
            ", SubCatName = @parSubCatName, SubCatLevel = @parSubCatLevel " & vbCrLf & _
            "                             Where 1=1 " & vbCrLf & _
            " And codCodeVer = @parOldcodCodeVer And SubCatCode = @parOldSubCatCode " & vbCrLf
        Return sqlCommand
    End Function

    ''' <summary>
    ''' Insert needs all four parameters, name and level included.
    ''' </summary>
    Public Shared Function GetInsertSql() As String
        Dim sqlcommand As String = _
            " Insert Into codSubsidyCatName ( " & vbCrLf & _
            "   codCodeVer , SubCatCode , SubCatName                       " & vbCrLf & _
            " , SubCatLevel                       " & vbCrLf & _
            "                                    ) Values (" & vbCrLf & _
            "   @parcodCodeVer , @parSubCatCode , @parSubCatName                       " & vbCrLf & _
            " , @parSubCatLevel                       " & vbCrLf & _
            "                            )"
        Return sqlcommand
    End Function

    ''' <summary>
    ''' Same shape as DALSubOul.GetSelectSqlV1 without an outlay filter: a positive version and a
    ''' non-empty code each add one And clause, caller text is inserted verbatim, and the default
    ''' order is the first column.
    ''' </summary>
    Public Shared Function GetSelectSql(Optional ByVal parcodCodeVer As Integer = Nothing, _
                        Optional ByVal parSubCatCode As String = Nothing, _
                               Optional ByVal parSelectTxt As String = Nothing, _
                               Optional ByVal parWhereTxt As String = Nothing, _
                               Optional ByVal parOrderTxt As String = Nothing)
        Dim sqlCommand As String
        If parSelectTxt <> Nothing Then
            sqlCommand = parSelectTxt
        Else
            sqlCommand = " Select * "
        End If
        sqlCommand &= "  From  codSubsidyCatName  " & vbCrLf & _
                      "                                Where 1=1 " & vbCrLf
        If parcodCodeVer > 0 Then
            sqlCommand &= " And codCodeVer =  @parcodCodeVer"
        End If
        If parSubCatCode <> Nothing Then
            sqlCommand &= " And SubCatCode =  @parSubCatCode"
        End If
        ' Appended directly after the filters, so caller text needs its own leading space and And.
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

End Class
