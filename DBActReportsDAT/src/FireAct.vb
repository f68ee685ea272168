' Declares an empty FireAct class with no members or behavior.
Imports System.Data.SqlClient

Public Class FireAct
End Class
