Imports DB.EMail.DAT.DataModule
Imports MyDBTools.DBBaseTool

Public Class mmsMsgTemplateFun

    Public Shared Function GetSelectDTByMmtAliasName(ByVal parMmtAliasName As String) As DataTable
        Dim wStrWhere As String
        Dim wParameterCollection As New ParameterCollection()

        ' The clause begins with " And" and refers to @parMmtAliasName, the parameter added on the
        ' next line.
        wStrWhere = " And mmtAliasName=@parMmtAliasName "
        wParameterCollection.Add(mmsMsgTemplate.TableDBParameter.mmtAliasName(parMmtAliasName))

        ' The alias reaches the query only as a bound parameter, and the caller reads just the
        ' first row returned.
        Return DAL.MmsMsgTemplate.GetSelectDT(, , wStrWhere, , wParameterCollection)
    End Function
    Public Shared Function FillEMailTemplateContent(ByRef parDataRow As DataRow, ByVal parTemplate As String) As String
        For Each wColumn As DataColumn In parDataRow.Table.Columns
            parTemplate = parTemplate.Replace("{@" & wColumn.ColumnName & "}", parDataRow(wColumn.ColumnName).ToString)
        Next

        Return parTemplate
    End Function

    ''' <summary>
    ''' Returns "" when the alias is Nothing or empty, or when no template has that alias. Only the
    ''' first matching template is used.
    ''' </summary>
    Public Shared Function GetEMailContent(ByRef parDataRow As DataRow, ByVal parMmtAliasName As String) As String
        Dim wDT As DataTable
        If parMmtAliasName <> Nothing Then
            wDT = GetSelectDTByMmtAliasName(parMmtAliasName)
            If wDT.Rows.Count > 0 Then
                Return FillEMailTemplateContent(parDataRow, wDT.Rows(0).Item(mmsMsgTemplate.TableColName.mmtContent))
            End If
        End If

        Return ""
    End Function
End Class
