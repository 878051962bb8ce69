Module LocalizationProvider
    Public Function GetLocalizedValue(key As String) As String
        Return My.Resources.Strings.ResourceManager.GetString(key)
    End Function
End Module
