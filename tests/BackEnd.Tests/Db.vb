''' <summary>Plain SQL on the test database, for the rows a test sets up and the checks it makes.</summary>
Public NotInheritable Class Db
    Public Shared Function Connection() As SqlConnection
        Return New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("SqlDbConnStr").ConnectionString)
    End Function

    Public Shared Function Exec(ByVal sql As String, ParamArray ByVal values As Object()) As Integer
        Using cn = Connection(), cm = Command(sql, cn, values)
            cn.Open()
            Return cm.ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function Value(ByVal sql As String, ParamArray ByVal values As Object()) As Object
        Using cn = Connection(), cm = Command(sql, cn, values)
            cn.Open()
            Return cm.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The values are bound to @p0, @p1, ...</summary>
    Private Shared Function Command(ByVal sql As String, ByVal cn As SqlConnection, ByVal values As Object()) As SqlCommand
        Dim cm As New SqlCommand(sql, cn)
        For i As Integer = 0 To values.Length - 1
            cm.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Return cm
    End Function
End Class
