' Stands in for the outside library MyToolFun (SQLDBTool), written from the parts' call sites.
Namespace MyToolFun
    Public NotInheritable Class SQLDBTool
        ''' <summary>The parameters of a command built by CreateSqlCommand.</summary>
        Public Class ParameterCollection
            Inherits List(Of SqlParameter)
        End Class

        ''' <summary>A command holding the SQL and its parameters, not yet bound to a connection.</summary>
        Public Shared Function CreateSqlCommand(ByVal sqlTxt As String, ByVal params As ParameterCollection) As SqlCommand
            Dim cm As New SqlCommand(sqlTxt)
            If params IsNot Nothing Then cm.Parameters.AddRange(params.ToArray())
            Return cm
        End Function
    End Class
End Namespace
