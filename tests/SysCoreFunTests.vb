Imports System.IO
Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' Tests SysCoreFun.CheckMenuID against SqlServerStub loaded with schema.sql and data.sql. The
''' shared field starts the stub once and writes a Web.config naming its port into a temp site
''' folder. It then points the AppDomain at that folder, so ConfigurationManager finds the MyDBTools
''' connection string. OpenPage replaces HttpContext.Current with a fresh request and session, and
''' it must run before any check whose user or menu comes from the session or the query.
''' </summary>
Public Class SysCoreFunTests
    Private Shared ReadOnly objStub As SqlServerStub = StartStub()

    '以可用的埠號啟動SQL Server替身,並以指向它的Web.config建立網站目錄
    Private Shared Function StartStub() As SqlServerStub
        Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Port 0 lets the system choose a free port. The port also names the temp site folder,
        ' which keeps separate runs apart.
        Dim objNew As New SqlServerStub(0, {Path.Combine(strDir, "schema.sql"), Path.Combine(strDir, "data.sql")})
        Dim strSite As String = Path.Combine(Path.GetTempPath(), "MyCoreToolsTests" & objNew.Port)
        Directory.CreateDirectory(strSite)
        File.WriteAllText(Path.Combine(strSite, "Web.config"), "<configuration><connectionStrings><add name=""MyDBTools"" connectionString=""Server=127.0.0.1," & objNew.Port & ";User ID=test;Password=test"" /></connectionStrings></configuration>")
        '如同Mono的ASP.NET主機:網站目錄及其虛擬路徑,並標記為網站,設定才由網站目錄的Web.config讀取
        AppDomain.CurrentDomain.SetData(".appPath", strSite)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
        OpenPage(Nothing, "")
        Return objNew
    End Function

    Private Shared Sub OpenPage(ByVal parUserNo As String, ByVal parQuery As String)
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/page.aspx", parQuery), New HttpResponse(New StringWriter))
        SessionStateUtility.AddHttpSessionStateToContext(HttpContext.Current, New HttpSessionStateContainer("test", New SessionStateItemCollection, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current.Session("Default_UserSysNo") = parUserNo
    End Sub

    <Theory>
    <InlineData(1, "M01", "/acm/Edit.aspx")>
    <InlineData(2, "M01", Nothing)>
    <InlineData(3, "M04", "/Home.aspx")>
    <InlineData(3, "M05", Nothing)>
    <InlineData(1, " ", Nothing)>
    Public Sub ChecksUsersMenu(ByVal parUserNo As Integer, ByVal parMenuID As String, ByVal parUrl As String)
        Dim rowMenu As DataRow = Nothing
        ' The expected result is whether a URL is given. A permitted menu returns True and fills
        ' rowMenu, while a refused or blank ID returns False and leaves rowMenu as Nothing.
        Assert.Equal(parUrl IsNot Nothing, SysCoreFun.CheckMenuID(parUserNo, parMenuID, rowMenu))
        Assert.Equal(parUrl, If(rowMenu Is Nothing, Nothing, rowMenu("mnuUrl").ToString))
    End Sub

    <Fact>
    Public Sub ChecksMenuOfPageRequest()
        Dim rowMenu As DataRow = Nothing
        OpenPage("1", "MenuID=M01")
        Assert.True(SysCoreFun.CheckMenuID(rowMenu))
        Assert.Equal("M01", rowMenu("PK_mnuNo"))
        Assert.False(SysCoreFun.CheckMenuID("M03"))
        Assert.True(SysCoreFun.CheckMenuID(3))
        '未登入(Session無使用者編號)時無權限,即使有群組掛靠此選單
        OpenPage(Nothing, "MenuID=M03")
        Assert.False(SysCoreFun.CheckMenuID())
        ' User 1 may open M01 in the earlier check, so this False comes only from the session
        ' having no user.
        Assert.False(SysCoreFun.CheckMenuID("M01"))
    End Sub
End Class
