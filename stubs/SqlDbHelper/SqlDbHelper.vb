' Stands in for the outside library SqlDbHelper: a module of the global namespace, so its members are
' reached bare or as SqlDbHelper.X. It runs the SQL through the ToolsFun stand-in, whose shapes it shares.
Imports ToolsFun

Public Module SqlDbHelper
    Public Function NewConn(Optional ByVal ConnName As Object = Nothing, Optional ByVal Owner As Object = Nothing) As SqlConnection
        Return MsDbFun.NewConn(ConnName, Owner)
    End Function

    Public Sub CloseConn(ByRef Conn As SqlConnection)
        MsDbFun.CloseConn(Conn)
    End Sub

    Public Function GetDbTable(ByVal SQL As String, Optional ByVal Params As IEnumerable = Nothing, Optional ByRef Conn As SqlConnection = Nothing,
                               Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As DataTable
        Return MsDbFun.GetDbTable(SQL, Params, Conn, Transaction, TimeOut)
    End Function

    Public Function GetDbTable(ByVal Cmd As SqlCommand, Optional ByRef Conn As SqlConnection = Nothing,
                               Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As DataTable
        Return MsDbFun.GetDbTable(Cmd, Conn, Transaction, TimeOut)
    End Function

    Public Function GetDbVal(ByVal SQL As String, Optional ByVal Params As IEnumerable = Nothing, Optional ByRef Conn As SqlConnection = Nothing,
                             Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As Object
        Return MsDbFun.GetDbVal(SQL, Params, Conn, Transaction, TimeOut)
    End Function

    Public Function GetDbVal(ByVal Cmd As SqlCommand, Optional ByRef Conn As SqlConnection = Nothing,
                             Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As Object
        Return MsDbFun.GetDbVal(Cmd, Conn, Transaction, TimeOut)
    End Function

    Public Function GetDbExec(ByVal SQL As String, Optional ByVal Params As IEnumerable = Nothing, Optional ByRef Conn As SqlConnection = Nothing,
                              Optional ByRef Transaction As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As Integer
        Return MsDbFun.GetDbExec(SQL, Params, Conn, Transaction, TimeOut)
    End Function
End Module
