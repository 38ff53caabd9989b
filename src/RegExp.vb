Namespace Global.RegExp
    Public Class Engine
        ' Ersetzt jeden Treffer des regulären Ausdrucks strPattern in strText durch strReplacement
        Public Function Replace(ByVal strText As String, ByVal strPattern As String, ByVal strReplacement As String) As String
            Replace = System.Text.RegularExpressions.Regex.Replace(strText, strPattern, strReplacement)
        End Function
    End Class
End Namespace
