Namespace Global.MyHashTableTools
    'Hashtable使用,Key不分大小寫
    Public Class IgnoreCaseSensitiveComparer
        Implements IEqualityComparer

        ''' <summary>
        ''' This uses Shadows, not Overrides, so only calls made through IEqualityComparer, such as
        ''' Hashtable's, reach it.
        ''' </summary>
        Public Shadows Function Equals(ByVal x As Object, ByVal y As Object) As Boolean Implements IEqualityComparer.Equals
            Return StringComparer.OrdinalIgnoreCase.Equals(x, y)
        End Function

        ''' <summary>
        ''' This agrees with Equals, so "MenuID" and "menuid" hash alike and share one Hashtable
        ''' entry.
        ''' </summary>
        Public Shadows Function GetHashCode(ByVal obj As Object) As Integer Implements IEqualityComparer.GetHashCode
            Return StringComparer.OrdinalIgnoreCase.GetHashCode(obj)
        End Function
    End Class
End Namespace
