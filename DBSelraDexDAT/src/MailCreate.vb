' Declares an empty public class that has no members or behavior.
Imports System.Web

Imports MyWebTools
Public Class MailCreate
  
End Class
