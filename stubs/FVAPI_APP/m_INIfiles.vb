Namespace FVAPI_APP
    Public Module m_INIfiles
        Public Function ReadIni(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal FileName As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function ReadIniMultiString(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal FileName As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function WritePrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function GetPrivateProfileInt(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function IniKeyExists(ByVal Section As String, ByVal Key As String, ByVal FileName As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function IniSectionExists(ByVal Section As String, ByVal FileName As String) As Boolean
            Throw New NotImplementedException()
        End Function
    End Module
End Namespace
