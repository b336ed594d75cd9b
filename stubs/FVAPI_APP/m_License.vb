' Stand-in for the maker's FVAPI_APP library, licence part: the calls into the console's licence
' DLL (License.dll). This stand-in ALWAYS REFUSES: it reports no key, no name and no hardware ID,
' and every check and removal fails. It makes no key and nothing passes it, so the wizard never
' backs up a licence and never offers one for restore.
Namespace FVAPI_APP
    Public Module m_License
        Public Function My7_Get_RegistrationInformation_Key(ByVal LicenseDll As String, ByVal Index As Integer) As String
            Return ""
        End Function
        Public Function My7_Get_RegistrationInformation_Name(ByVal LicenseDll As String, ByVal Index As Integer) As String
            Return ""
        End Function
        Public Function My7_Get_HardwareIDEx(ByVal LicenseDll As String, ByVal Index As Integer) As String
            Return ""
        End Function
        Public Function My7_Check_Key(ByVal LicenseDll As String, ByVal Key As String, ByVal RegInfo As String) As Boolean
            Return False
        End Function
        Public Function My7_Check_KeyAndDecrypt(ByVal LicenseDll As String, ByVal Key As String, ByVal RegInfo As String, ByVal Store As Boolean) As Boolean
            Return False
        End Function
        Public Function My7_Remove_Key(ByVal LicenseDll As String, ByVal Index As Integer) As Boolean
            Return False
        End Function
    End Module
End Namespace
