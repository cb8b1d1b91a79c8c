Imports System.Web

Namespace Global.MySessionTools
    Public Class SessionManager
        '登入時存入Session的使用者編號;未登入時為空字串
        Public Shared ReadOnly Property Default_UserSysNo() As String
            Get
                ' Appending "" turns a missing or Nothing entry into "". Without
                ' HttpContext.Current this throws NullReferenceException.
                Return HttpContext.Current.Session("Default_UserSysNo") & ""
            End Get
        End Property
    End Class
End Namespace
