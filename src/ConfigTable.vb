''' <summary>
''' Values of the CONFIG table by key, read through GetConfigKeyValue.
''' </summary>
Public NotInheritable Class ConfigTable
    Private Sub New()
    End Sub

    Public Shared Function GetValue(strKey As String) As String
        Return GetConfigKeyValue(strKey)
    End Function

    ''' <summary>
    ''' A missing key, a null value or an empty value gives strDefault.
    ''' </summary>
    Public Shared Function GetValue(strKey As String, strDefault As String) As String
        Dim strValue As String = GetConfigKeyValue(strKey)
        Return If(String.IsNullOrEmpty(strValue), strDefault, strValue)
    End Function
End Class
