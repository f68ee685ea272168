' Stands in for the outside library MySessionTools (SessionManager): the signed-in user's values kept in
' the web session by the sign-in pages, written from the parts' call sites. It signs nobody in: it only
' reads what the program put into the session.
Imports System.Web

Namespace MySessionTools
    Public NotInheritable Class SessionManager
        ''' <summary>The work year chosen at sign-in (session "Default_Year").</summary>
        Public Shared ReadOnly Property Default_Year As Integer
            Get
                Return CInt(Val(Item("Default_Year") & ""))
            End Get
        End Property

        ''' <summary>The signed-in user's number (session "Default_UserName").</summary>
        Public Shared ReadOnly Property Default_UserName As String
            Get
                Return Item("Default_UserName") & ""
            End Get
        End Property

        ''' <summary>The signed-in user's unit (session "Default_UnitNo").</summary>
        Public Shared ReadOnly Property Default_UnitNo As String
            Get
                Return Item("Default_UnitNo") & ""
            End Get
        End Property

        ''' <summary>The signed-in user's name (session "Login_UserName").</summary>
        Public Shared ReadOnly Property Login_UserName As String
            Get
                Return Item("Login_UserName") & ""
            End Get
        End Property

        Private Shared Function Item(ByVal key As String) As Object
            If HttpContext.Current Is Nothing OrElse HttpContext.Current.Session Is Nothing Then Return Nothing
            Return HttpContext.Current.Session(key)
        End Function
    End Class
End Namespace
