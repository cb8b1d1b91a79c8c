Option Strict Off
Option Explicit On


Imports System.Web.UI.WebControls
Imports MyExtensionsTools

Public Class ParamsBox
    '使用Hashtable,Key亦不分大小寫
    Private objHTParams As Hashtable
    Private strDefUrlParamsTxt As String
    Private strDefMenuParamsTxt As String
    Private strDefOtherParamsTxt As String
    Private strDefEncryptParamsTxt As String
    Private strDefParamTxt As String
    Public ReadOnly Property MenuModeParams() As String
        Get
            Return strDefMenuParamsTxt
        End Get
    End Property
    '取得頁面使用的參數,需排除MyParams這個key
    Public ReadOnly Property PageUrlParams() As String
        Get
            If objHTParams.ContainsKey("MyParams") Then
                '由於Url參數會帶入於Form的Action中,故需排除PageParams
                strDefUrlParamsTxt = strDefUrlParamsTxt.Replace("MyParams=" & objHTParams("MyParams").ToString, "")
            End If
            Return strDefUrlParamsTxt
        End Get
    End Property
    '取得不明來源(因為未必指定MyParams)參數
    Public ReadOnly Property OtherParams() As String
        Get
            Return strDefOtherParamsTxt
        End Get
    End Property
    Public Sub New()
        objHTParams = New Hashtable(New MyHashTableTools.IgnoreCaseSensitiveComparer)
    End Sub
    '初始化時放入參數,一定是OtherParams
    Public Sub New(ByVal parParams As String)
        objHTParams = New Hashtable(New MyHashTableTools.IgnoreCaseSensitiveComparer)
        strDefParamTxt = parParams
        SaveDataToHashTable(parParams)
    End Sub

    Public Sub New(ByVal parParams As String, ByVal parParamsType As EnumFun.ParamsType)
        objHTParams = New Hashtable(New MyHashTableTools.IgnoreCaseSensitiveComparer)
        strDefParamTxt = parParams
        SaveDataToHashTable(parParams, parParamsType)
    End Sub
    '放入參數
    Public Sub SaveDataToHashTable(ByVal parParams As String)
        SaveDataToHashTable(parParams, False, EnumFun.ParamsType.OtherParams)
    End Sub
    Public Sub SaveDataToHashTable(ByVal parParams As String, ByVal parParamsType As EnumFun.ParamsType)
        SaveDataToHashTable(parParams, False, parParamsType)
    End Sub
    Public Sub SaveDataToHashTable(ByVal parParams As String, ByVal parReplaceVal As Boolean, ByVal parParamsType As EnumFun.ParamsType)
        Dim strParams() As String
        Dim intI As Integer
        Dim strK, strV As String
        strDefParamTxt = parParams.Replace("?", "")
        strParams = strDefParamTxt.Split("&")
        For intI = 0 To UBound(strParams)
            If Trim(strParams(intI) & "").IndexOf("=") > -1 Then
                strK = Trim(strParams(intI).Split("=")(0))
                strV = Trim(strParams(intI).Split("=")(1))
                If objHTParams.ContainsKey(strK) = False Then
                    objHTParams.Add(strK, strV)
                ElseIf parReplaceVal Then
                    objHTParams(strK) = strV
                End If
            End If
        Next
        If strDefParamTxt <> Nothing Then
            Select Case parParamsType
                Case EnumFun.ParamsType.URLParams
                    If strDefUrlParamsTxt <> Nothing AndAlso Right(Trim(strDefUrlParamsTxt), 1) <> "&" Then
                        strDefUrlParamsTxt &= "&"
                    End If
                    strDefUrlParamsTxt &= strDefParamTxt
                Case EnumFun.ParamsType.MenuParams
                    If strDefMenuParamsTxt <> Nothing AndAlso Right(Trim(strDefMenuParamsTxt), 1) <> "&" Then
                        strDefMenuParamsTxt &= "&"
                    End If
                    strDefMenuParamsTxt &= strDefParamTxt
                Case EnumFun.ParamsType.OtherParams
                    If strDefOtherParamsTxt <> Nothing AndAlso Right(Trim(strDefOtherParamsTxt), 1) <> "&" Then
                        strDefOtherParamsTxt &= "&"
                    End If
                    strDefOtherParamsTxt &= strDefParamTxt
            End Select
        End If
    End Sub
    Public Function Items() As System.Collections.Hashtable
        Return objHTParams
    End Function
    Public Function Request(ByVal parParamName As String) As String
        If objHTParams.Contains(parParamName) Then
            Return objHTParams(parParamName).ToString
        Else
            Return ""
        End If
    End Function
    '以參數的Key值取得參數的值
    Public Function Item(ByVal parParamName As String) As String
        If objHTParams.Contains(parParamName) Then
            Return objHTParams(parParamName).ToString
        Else
            Return String.Empty
        End If
    End Function
    '以參數的順序Index取得參數的值
    Public Function Item(ByVal parParamIndex As Integer) As String
        If parParamIndex > objHTParams.Count - 1 Then
            Throw New Exception("索引超出數量。")
        Else

            Dim strKeys(objHTParams.Count) As String

            objHTParams.Keys.CopyTo(strKeys, 0)

            Return Item(strKeys(parParamIndex))
        End If
    End Function

    '移除參數
    Public Sub Remove(ByVal parParamName As String)
        If objHTParams.Contains(parParamName) Then
            objHTParams.Remove(parParamName)
        End If
    End Sub
    Public Function Contains(ByVal parParamName As String) As Boolean
        Return objHTParams.Contains(parParamName)
    End Function
    '設定若為空值或空字元或為Nothing時設為"0"
    Private Function SetDefValZero(ByVal parVal As String) As String
        If String.IsNullOrEmpty(parVal) OrElse parVal = "" Then
            parVal = "0"
        End If
        Return parVal
    End Function
    '參數個數
    Public ReadOnly Property Count() As Integer
        Get
            Return objHTParams.Count
        End Get
    End Property
    Public ReadOnly Property Get_Mode() As String
        Get
            Dim mode As String
            mode = Item("mode")
            If mode = Nothing Then
                mode = Item("mod")
            End If
            Return mode
        End Get
    End Property

    Public ReadOnly Property Get_ReportName() As String
        Get
            Return Item("RptName")
        End Get
    End Property

    Public ReadOnly Property Get_ReportFlag() As String
        Get
            Return Item("RptFlag")
        End Get
    End Property

    Public ReadOnly Property Get_acmCateGrpFlag() As String
        Get
            Return Item("CateGrpFlag")
        End Get
    End Property

    Public ReadOnly Property Get_acmBgtKind() As String
        Get
            Return SetDefValZero(Item("DefBgtKind"))
        End Get
    End Property


    '是否在單位生產後,載入以針對購買起案者單位及總務承辦人為主的人員清單,預設為0(不是)
    Public ReadOnly Property Get_LoadWorkDepFlag() As String
        Get
            Return SetDefValZero(Item("LoadWorkDepFlag"))
        End Get
    End Property

    '是否強制指定購買起案者姓名,若不是,則不用
    Public ReadOnly Property Get_EnableWorkUserName() As String
        Get
            Return SetDefValZero(Item("EnableWorkUserName"))
        End Get
    End Property

    Public ReadOnly Property Get_EnableMarkDate() As String
        Get
            Return SetDefValZero(Item("EnableMarkDate"))
        End Get
    End Property

    '是否是以單位生產排序清單,預設為0(不是)
    Public ReadOnly Property Get_LoadSortDepFlag() As String
        Get
            Return SetDefValZero(Item("LoadSortDepFlag"))
        End Get
    End Property

    Public ReadOnly Property Get_AllowAddData() As Boolean
        Get
            Return Item("AllowAdd").ToMyBoolean
        End Get
    End Property

    Public ReadOnly Property Get_AllowEditData() As Boolean
        Get
            Return Item("AllowEdit").ToMyBoolean
        End Get
    End Property
    Public ReadOnly Property Get_AcmKidNum() As String
        Get
            Return Item("acmKidNum")
        End Get
    End Property

    Public ReadOnly Property Get_HisListFlag() As String
        Get
            Return Item("HisListFlag")
        End Get
    End Property

    Public ReadOnly Property Get_ShowNotUnitPassData() As Boolean
        Get
            Return Item("shownotunitpass").ToMyBoolean
        End Get
    End Property
    ''' <summary> 是否以修改資料來驅動後續的審核流程 </summary>
    ''' <returns>True/False</returns>
    Public ReadOnly Property Get_AutoPassByModify() As Boolean
        Get
            Return Item("AutoPassByModify").ToMyBoolean
        End Get
    End Property


End Class
