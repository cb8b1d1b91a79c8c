''' <summary>
''' Checks ParamsBox parsing without a web request: case-insensitive lookup, the leading "?", when a
''' later string may overwrite a key, the raw text kept per EnumFun.ParamsType, and the page-option
''' getters.
''' </summary>
Public Class ParamsBoxTests
    <Fact>
    Public Sub ReadsValuesByNameWithoutCase()
        Dim objBox As New ParamsBox("?a=1&B=2")
        Assert.Equal(2, objBox.Count)
        Assert.Equal("1", objBox.Item("A"))
        Assert.Equal("2", objBox.Request("b"))
        Assert.True(objBox.Contains("b"))
        Assert.Equal("", objBox.Item("c"))
        Assert.Contains(objBox.Item(1), {"1", "2"})
        ' With two entries, Item(1) works while Item(2) throws, so the integer index is
        ' zero-based. Assert.Throws requires exactly Exception, not a subclass.
        Assert.Throws(Of Exception)(Function() objBox.Item(2))
        objBox.Remove("A")
        Assert.False(objBox.Items.ContainsKey("a"))
    End Sub

    <Fact>
    Public Sub SecondStringKeepsValuesUnlessReplaced()
        Dim objBox As New ParamsBox("a=1")
        ' Without the overwrite flag, an existing key keeps its value even when the new string
        ' spells it in another case.
        objBox.SaveDataToHashTable("A=2&b=3")
        Assert.Equal("1", objBox.Item("a"))
        Assert.Equal("3", objBox.Item("b"))
        objBox.SaveDataToHashTable("a=4", True, EnumFun.ParamsType.OtherParams)
        Assert.Equal("4", objBox.Item("a"))
    End Sub

    <Fact>
    Public Sub KeepsRawTextByKind()
        Dim objBox As New ParamsBox()
        objBox.SaveDataToHashTable("?id=7&MyParams=xyz", EnumFun.ParamsType.URLParams)
        objBox.SaveDataToHashTable("p=2", EnumFun.ParamsType.URLParams)
        objBox.SaveDataToHashTable("mode=A&", EnumFun.ParamsType.MenuParams)
        objBox.SaveDataToHashTable("m=1", EnumFun.ParamsType.MenuParams)
        objBox.SaveDataToHashTable("x=1")
        ' MyParams=xyz is missing from the URL text and a doubled "&" remains, while "mode=A&"
        ' followed by "m=1" yields a single "&".
        Assert.Equal("id=7&&p=2", objBox.PageUrlParams)
        Assert.Equal("mode=A&m=1", objBox.MenuModeParams)
        Assert.Equal("x=1", objBox.OtherParams)
    End Sub

    <Fact>
    Public Sub ReadsPageOptions()
        Dim objBox As New ParamsBox("?mod=E&RptName=R1&RptFlag=1&DefBgtKind=2&AllowAdd=1&AllowEdit=TRUE&shownotunitpass=0")
        Assert.Equal("E", objBox.Get_Mode)
        Assert.Equal("R1", objBox.Get_ReportName)
        Assert.Equal("1", objBox.Get_ReportFlag)
        Assert.Equal("2", objBox.Get_acmBgtKind)
        Assert.Equal("0", objBox.Get_LoadWorkDepFlag)
        Assert.True(objBox.Get_AllowAddData)
        Assert.True(objBox.Get_AllowEditData)
        Assert.False(objBox.Get_ShowNotUnitPassData)
        ' AutoPassByModify is absent from the query, so an unset flag reads False.
        Assert.False(objBox.Get_AutoPassByModify)
        Assert.Equal("A", New ParamsBox("mode=A&mod=E").Get_Mode)
    End Sub
End Class
