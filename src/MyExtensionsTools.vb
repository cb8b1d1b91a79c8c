Imports System.Runtime.CompilerServices

Namespace Global.MyExtensionsTools
    Public Module StringExtensions
        '參數旗標"1"或"true"為True,其餘(含"0"、"false"、空值)為False
        <Extension()>
        Public Function ToMyBoolean(ByVal parVal As String) As Boolean
            ' Appending "" turns Nothing into "", so a missing flag gives False. For example, "
            ' TRUE " trims and lowercases to "true", giving True.
            Select Case Trim(parVal & "").ToLower
                Case "1", "true"
                    Return True
                Case Else
                    Return False
            End Select
        End Function
    End Module
End Namespace
