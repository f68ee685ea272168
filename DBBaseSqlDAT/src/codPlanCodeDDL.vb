Imports System.Windows.Forms
Imports ToolsFun.StrFun
Imports ToolsFun.MsDbFun

''' <summary>
''' Declares an empty class that holds no members.
''' </summary>
Public Class codPlanCodeDDL

End Class
