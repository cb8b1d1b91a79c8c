''' <summary>
''' Chooses which ParamsBox raw-text property, such as MenuModeParams, a saved string joins.
''' </summary>
Public Class EnumFun
    'ParamsBox依參數來源分別保存原始參數字串
    Public Enum ParamsType
        URLParams
        MenuParams
        OtherParams
    End Enum
End Class
