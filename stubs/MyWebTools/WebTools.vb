' Stands in for the outside library MyWebTools (ConfigTool, srvVariables, WebMsgBox), written from the parts' call sites.
Imports System.Configuration
Imports System.Web

Namespace MyWebTools
    Public NotInheritable Class ConfigTool
        ''' <summary>The appSettings value of the key, or Nothing when it is not set.</summary>
        Public Shared Function GetAppSettingVal(ByVal key As String) As String
            Return ConfigurationManager.AppSettings(key)
        End Function
    End Class

    Public NotInheritable Class srvVariables
        ''' <summary>The address of the client of the current request ("" outside a request).</summary>
        Public Shared ReadOnly Property GetClientIP As String
            Get
                If HttpContext.Current Is Nothing Then Return ""
                Return HttpContext.Current.Request.UserHostAddress & ""
            End Get
        End Property
    End Class

    Public NotInheritable Class WebMsgBox
        ''' <summary>Shows a message to the user of the page: an alert script written to the response, or a trace line outside a web request.</summary>
        Public Shared Sub Show(ByVal msg As String)
            If HttpContext.Current IsNot Nothing Then
                HttpContext.Current.Response.Write("<script>alert(" & HttpUtility.JavaScriptStringEncode(msg & "", True) & ");</script>")
            Else
                Trace.WriteLine(msg)
            End If
        End Sub
    End Class
End Namespace
