' Declares the class actVisa1, which so far has no members.
Imports System.Data.SqlClient
Imports MyDBTools
Imports ToolsFun

Public Class actVisa1
End Class
