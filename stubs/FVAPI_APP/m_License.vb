Namespace FVAPI_APP
    Public Module m_License
        Public Function My7_Get_RegistrationInformation_Key(ByVal LicenseDll As String, ByVal Index As Integer) As String
            Throw New NotImplementedException()
        End Function
        Public Function My7_Get_RegistrationInformation_Name(ByVal LicenseDll As String, ByVal Index As Integer) As String
            Throw New NotImplementedException()
        End Function
        Public Function My7_Get_HardwareIDEx(ByVal LicenseDll As String, ByVal Index As Integer) As String
            Throw New NotImplementedException()
        End Function
        Public Function My7_Check_Key(ByVal LicenseDll As String, ByVal Key As String, ByVal RegInfo As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function My7_Check_KeyAndDecrypt(ByVal LicenseDll As String, ByVal Key As String, ByVal RegInfo As String, ByVal Store As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function My7_Remove_Key(ByVal LicenseDll As String, ByVal Index As Integer) As Boolean
            Throw New NotImplementedException()
        End Function
    End Module
End Namespace
