' Decides whether the logged-in user may open a menu item and, when allowed, hands back that
' menu's row (PK_mnuNo, mnuMode, mnuUrl) through the ByRef DataRow. The first three CheckMenuID
' overloads fill in the user number from the session or the menu ID from the request's MenuID
' value, then call the overload that takes both. That overload queries the user's group menus
' through GetMenuDT, which builds SQL with GetMenuSql and runs it with DBSQLTool. Only when the
' user has no group menus at all does it fall back to the group named 預設 through GetDefMenuDT and
' GetDefMenuSql. Nothing is cached, so each check can run up to three queries.
Imports System.Text
Imports MyDBTools
Imports System.Data.SqlClient
Imports System.Web


Public Class SysCoreFun


    ''' <summary>
    ''' 檢查回傳目前登入者的權限
    ''' </summary>
    ''' <param name="parDataRow">回傳登入者掛靠的選單資料</param>
    ''' <returns>Boolean</returns>
    Public Shared Function CheckMenuID(Optional ByRef parDataRow As DataRow = Nothing) As Boolean
        '取得目前登入者ID,進而查詢所掛靠的群組,再以群組編號來檢查所對應的功能選單
        '傳回所掛靠的群組選單資料(主要使用的是功能編號:mnuMode)
        '再以網址之module來檢查是否有在權限內的MenuModeURL,假如無則表示無權限

        Dim intUserNo As Integer
        Dim strMenuID As String

        ' Without a user number in the session (not logged in, or expired) intUserNo stays 0, which
        ' GetMenuSql would take as no user filter: such a visitor has no permission.
        Int32.TryParse(MySessionTools.SessionManager.Default_UserSysNo, intUserNo)
        If intUserNo = 0 Then
            Return False
        End If
        ' HttpRequest's indexer looks the name up in the query string, form, cookies and server
        ' variables in turn; if none has it, the result is Nothing, which the final overload
        ' treats as no permission.
        strMenuID = System.Web.HttpContext.Current.Request("MenuID")

        Return CheckMenuID(intUserNo, strMenuID, parDataRow)
    End Function

    Public Shared Function CheckMenuID(ByVal parMenuID As String, Optional ByRef parDataRow As DataRow = Nothing) As Boolean
        '取得目前登入者ID,進而查詢所掛靠的群組,再以群組編號來檢查所對應的功能選單
        '傳回所掛靠的群組選單資料(主要使用的是功能編號:mnuMode)
        '再以網址之module來檢查是否有在權限內的MenuModeURL,假如無則表示無權限

        Dim intUserNo As Integer

        Int32.TryParse(MySessionTools.SessionManager.Default_UserSysNo, intUserNo)
        ' This is the same session guard as the parameterless overload, but here the caller names
        ' the menu instead of the request.
        If intUserNo = 0 Then
            Return False
        End If

        Return CheckMenuID(intUserNo, parMenuID, parDataRow)

    End Function

    ''' <summary>
    ''' The user number comes from the caller instead of the session, and the menu ID comes from the
    ''' request.
    ''' </summary>
    Public Shared Function CheckMenuID(ByVal parUserNo As Integer, Optional ByRef parDataRow As DataRow = Nothing) As Boolean
        Dim strMenuID As String

        strMenuID = HttpContext.Current.Request("MenuID")

        Return CheckMenuID(parUserNo, strMenuID, parDataRow)
    End Function

    ''' <summary>
    ''' Example: user 5 asks for A01. If any of user 5's groups holds A01, the result is True and
    ''' that row is returned. If user 5 has other menus but not A01, the result is False. If user 5
    ''' has no menus at all, the 預設 group decides. On any False path parDataRow is left as the
    ''' caller passed it.
    ''' </summary>
    Public Shared Function CheckMenuID(ByVal parUserNo As Integer, ByVal parMenuID As String, Optional ByRef parDataRow As DataRow = Nothing) As Boolean
        Dim dtbMenu As DataTable

        '未指定MenuID時無從比對選單,視為無權限
        If String.IsNullOrWhiteSpace(parMenuID) Then
            Return False
        End If

        '依登入者所掛靠的部門編號
        dtbMenu = GetMenuDT(parUserNo, parMenuID)

        If dtbMenu.Rows.Count > 0 Then
            ' Distinct collapses the duplicates that arise when several of the user's groups hold
            ' the same menu, so row 0 is that menu.
            parDataRow = dtbMenu.Rows(0)
            Return True
        Else
            '檢查是否有"User掛靠!!特定"的Menu,假如有而被上述檢查驅出,則表示無權看此Menu
            dtbMenu = GetMenuDT(parUserNo)
            If dtbMenu.Rows.Count > 0 Then
                ' The user has group menus, just not this one, so the default group is never
                ' consulted for them.
                Return False
            Else
                '再加一道檢查，當若無特定群組掛靠此MenuID時，則檢查預設權限(群組名為"預設")是否有掛靠此MenuID，假如沒則為無權限。
                dtbMenu = GetDefMenuDT(parMenuID)
                If dtbMenu.Rows.Count > 0 Then
                    parDataRow = dtbMenu.Rows(0)
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    Private Shared Function GetMenuSql(Optional ByVal parUserNo As Integer = 0, _
    Optional ByVal parMenuNo As String = Nothing, _
    Optional ByVal parSelectTxt As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing) As String

        Dim sbrSQL As System.Text.StringBuilder
        Dim strSQL As String

        sbrSQL = New StringBuilder

        With sbrSQL
            ' VB compares a String with Nothing as if it were empty, so an empty string also
            ' counts as not given here and in the tests below.
            If parSelectTxt <> Nothing Then
                .AppendLine(parSelectTxt)
            Else
                .AppendLine("Select Distinct Top 100 Percent ")
                .AppendLine("      M.PK_mnuNo, M.mnuMode, M.mnuUrl ")
            End If
            .AppendLine("From sysBaseUser B")
            .AppendLine("Join sysUserPower P On B.PK_usrNo=P.PK_usrNo")
            .AppendLine("Join sysGroupData G On G.PK_grpNo=P.PK_grpNo")
            .AppendLine("Join sysMenuBase M On M.PK_MnuNo = G.PK_mnuNo")
            .AppendLine("Join sysGroupName GN On GN.PK_grpNo = G.PK_grpNo ")
            ' 1=1 lets every optional filter, including caller text, begin with And.
            .AppendLine("Where 1=1 ")
            If parUserNo <> 0 Then
                .AppendLine("   And B.PK_usrNo=@parUserNo ")
            End If
            If parMenuNo <> Nothing Then
                .AppendLine("   And G.PK_mnuNo=@parMenuNo ")
            End If
            If parWhereTxt <> Nothing Then
                .AppendLine(parWhereTxt)
            End If
            .AppendLine(" Order By ")
            If parOrderTxt <> Nothing Then
                .AppendLine(parOrderTxt)
            Else
                ' Order By 1 sorts by the first selected column, which is PK_mnuNo with the
                ' default select list.
                .AppendLine(" 1 ")
            End If

            strSQL = .ToString
        End With

        Return strSQL


    End Function

    '傳入使用者編號,再以傳出對話後產生選單連結
    Private Shared Function GetMenuDT(Optional ByVal parUserNo As Integer = 0, _
    Optional ByVal parMenuNo As String = Nothing, _
    Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing, _
    Optional ByVal parSelectTxt As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim strSQL As String

        strSQL = GetMenuSql(parUserNo, parMenuNo, parSelectTxt, parWhereTxt, parOrderTxt)

        ' Because parParams is ByRef, a new collection is handed back to the caller, while a
        ' supplied one has these parameters appended to whatever it already holds.
        If parParams Is Nothing Then
            parParams = New DBBaseTool.ParameterCollection
        End If

        If parUserNo <> 0 Then
            parParams.Add(DBSQLTool.GetSqlParameter("@parUserNo", parUserNo, SqlDbType.Int))
        End If
        If parMenuNo <> Nothing Then
            ' Trim strips surrounding spaces, so " A01 " matches A01.
            parParams.Add(DBSQLTool.GetSqlParameter("@parMenuNo", Trim(parMenuNo & ""), SqlDbType.VarChar))
        End If

        Return DBSQLTool.GetDBTable(strSQL, parParams)

    End Function

    ''' <summary>
    ''' This has the same shape and optional parts as GetMenuSql, but it starts from the group named
    ''' 預設 and has no user join, so it lists the menus every user gets by default.
    ''' </summary>
    Private Shared Function GetDefMenuSql(Optional ByVal parMenuNo As String = Nothing, _
    Optional ByVal parSelectTxt As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing) As String

        Dim sbrSQL As System.Text.StringBuilder
        Dim strSQL As String

        sbrSQL = New StringBuilder

        With sbrSQL
            If parSelectTxt <> Nothing Then
                .AppendLine(parSelectTxt)
            Else
                .AppendLine("Select Distinct Top 100 Percent ")
                .AppendLine("      M.PK_mnuNo, M.mnuMode, M.mnuUrl ")
            End If
            .AppendLine("From sysGroupName GN ")
            .AppendLine("Join sysGroupData G On GN.PK_grpNo = G.PK_grpNo")
            .AppendLine("Join sysMenuBase M On M.PK_MnuNo = G.PK_mnuNo")
            .AppendLine("Where 1=1 ")
            .AppendLine("   And GN.grpName='預設' ")
            If parMenuNo <> Nothing Then
                .AppendLine("   And G.PK_mnuNo=@parMenuNo ")
            End If
            If parWhereTxt <> Nothing Then
                .AppendLine(parWhereTxt)
            End If
            .AppendLine(" Order By ")
            If parOrderTxt <> Nothing Then
                .AppendLine(parOrderTxt)
            Else
                .AppendLine(" 1 ")
            End If

            strSQL = .ToString
        End With

        Return strSQL

    End Function

    Private Shared Function GetDefMenuDT(Optional ByVal parMenuNo As String = Nothing, _
    Optional ByRef parParams As DBBaseTool.ParameterCollection = Nothing, _
    Optional ByVal parSelectTxt As String = Nothing, _
    Optional ByVal parWhereTxt As String = Nothing, _
    Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim strSQL As String

        strSQL = GetDefMenuSql(parMenuNo, parSelectTxt, parWhereTxt, parOrderTxt)

        If parParams Is Nothing Then
            parParams = New DBBaseTool.ParameterCollection
        End If

        ' This uses the same test as GetDefMenuSql, so @parMenuNo is supplied exactly when the
        ' query contains it.
        If parMenuNo <> Nothing Then
            parParams.Add(DBSQLTool.GetSqlParameter("@parMenuNo", Trim(parMenuNo & ""), SqlDbType.VarChar))
        End If

        Return DBSQLTool.GetDBTable(strSQL, parParams)

    End Function
End Class
