' Stands in for the outside library MyDataTableTool (DataColumnTool), written from the parts' call sites.
Namespace MyDataTableTool
    Public NotInheritable Class DataColumnTool
        Public Enum DataColumnDataType
            TypeString
        End Enum

        ''' <summary>A new column of the given name holding values of the given kind.</summary>
        Public Shared Function GetNewDataColumnObj(ByVal colName As String, ByVal colType As DataColumnDataType) As DataColumn
            Select Case colType
                Case DataColumnDataType.TypeString : Return New DataColumn(colName, GetType(String))
                Case Else : Throw New ArgumentOutOfRangeException(NameOf(colType))
            End Select
        End Function
    End Class
End Namespace
