Imports System.Data.OleDb

Partial Public Class ReportFun

End Class
