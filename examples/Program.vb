' Does a page's part: builds the request and session that ASP.NET would give, reads the page's
' parameters with ParamsBox and asks SysCoreFun.CheckMenuID whether the user may open the menu.
' Run: mono Example.exe USERNO "?MenuID=M01&mode=E"
Imports System.IO
Imports System.Web
Imports System.Web.SessionState

Module Program
    Sub Main(ByVal args() As String)
        Dim strQuery As String = args(1).TrimStart("?"c)
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/page.aspx", strQuery), New HttpResponse(New StringWriter))
        SessionStateUtility.AddHttpSessionStateToContext(HttpContext.Current, New HttpSessionStateContainer("example", New SessionStateItemCollection, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current.Session("Default_UserSysNo") = args(0)

        Dim objParams As New ParamsBox(strQuery)
        Console.WriteLine("mode: " & objParams.Get_Mode & ", AllowEdit: " & objParams.Get_AllowEditData & ", LoadWorkDepFlag: " & objParams.Get_LoadWorkDepFlag)

        Dim rowMenu As DataRow = Nothing
        Console.WriteLine("CheckMenuID: " & SysCoreFun.CheckMenuID(rowMenu))
        If rowMenu IsNot Nothing Then
            Console.WriteLine("menu: " & String.Join(", ", rowMenu.ItemArray))
        End If
    End Sub
End Module
