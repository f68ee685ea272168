' Stands in for the outside library ToolsFun (WebMsgFun, WebStateFun, DbClass, DbHelper, DbFun, ComFun):
' web and data helpers written from the parts' call sites.
Imports System.Configuration
Imports System.Web

Namespace ToolsFun
    Public Module WebMsgFun
        ''' <summary>Shows a message to the user of the page: an alert script written to the response, or a trace line outside a web request.</summary>
        Public Sub Show(ByVal Msg As String)
            If HttpContext.Current IsNot Nothing Then
                HttpContext.Current.Response.Write("<script>alert(" & HttpUtility.JavaScriptStringEncode(Msg & "", True) & ");</script>")
            Else
                Trace.WriteLine(Msg)
            End If
        End Sub
    End Module

    Public Module ComFun
        Public Const CrLf As String = vbCrLf
    End Module

    Public Module DbHelper
        ''' <summary>The command time-out set in appSettings CommandTimeOut, or -1 to keep the default.</summary>
        Public Function GetCmdTimeOut(ByVal ConnStr As String) As Integer
            Dim n As Integer
            If Integer.TryParse(ConfigurationManager.AppSettings("CommandTimeOut"), n) Then Return n
            Return -1
        End Function
    End Module

    Public Module DbFun
        Public Function GetCmdTimeOut(ByVal ConnStr As String) As Integer
            Return DbHelper.GetCmdTimeOut(ConnStr)
        End Function
    End Module

    Public Module WebStateFun
        ''' <summary>A control that keeps values in the page's view state across postbacks.</summary>
        Public Class StateCtrl
            Inherits System.Web.UI.Control

            Public Sub New(ByVal CtrlID As String)
                ID = CtrlID
            End Sub

            Public Property List(ByVal Key As String) As Object
                Get
                    Return ViewState(Key)
                End Get
                Set(ByVal value As Object)
                    ViewState(Key) = value
                End Set
            End Property
        End Class
    End Module

    Public Module DbClass
        ''' <summary>A list of SqlParameters that can be looked up by name.</summary>
        Public Class ParameterCollection
            Inherits List(Of SqlParameter)
            Implements IDataParameterCollection

            Default Public Overloads Property Item(ByVal ParameterName As String) As Object Implements IDataParameterCollection.Item
                Get
                    Return MyBase.Item(IndexOf(ParameterName))
                End Get
                Set(ByVal value As Object)
                    MyBase.Item(IndexOf(ParameterName)) = CType(value, SqlParameter)
                End Set
            End Property

            Public Overloads Function Contains(ByVal ParameterName As String) As Boolean Implements IDataParameterCollection.Contains
                Return IndexOf(ParameterName) >= 0
            End Function

            Public Overloads Function IndexOf(ByVal ParameterName As String) As Integer Implements IDataParameterCollection.IndexOf
                Return FindIndex(Function(p) String.Equals(p.ParameterName, ParameterName, StringComparison.OrdinalIgnoreCase))
            End Function

            Public Overloads Sub RemoveAt(ByVal ParameterName As String) Implements IDataParameterCollection.RemoveAt
                RemoveAt(IndexOf(ParameterName))
            End Sub
        End Class
    End Module
End Namespace
