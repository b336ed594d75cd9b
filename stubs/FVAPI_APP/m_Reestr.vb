Namespace FVAPI_APP
    Public Module m_Reestr
        Public ReadOnly HKEY_LOCAL_MACHINE As IntPtr = New IntPtr(&H80000002)

        Public Structure SECURITY_ATTRIBUTES
            Public nLength As Integer
            Public lpSecurityDescriptor As IntPtr
            Public bInheritHandle As Boolean
        End Structure

        Public Function GetRegValue(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal ValueName As String, ByVal DefaultValue As String, ByVal View32 As Boolean, ByVal View64 As Boolean) As String
            Throw New NotImplementedException()
        End Function
        Public Function RenameRegValue(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal OldName As String, ByVal NewName As String, ByVal View32 As Boolean, ByVal View64 As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function RenameRegValueDWORD(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal OldName As String, ByVal NewName As String, ByVal View32 As Boolean, ByVal View64 As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function SHDeleteKey(ByVal hKey As IntPtr, ByVal SubKey As String) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function IsRegistryKeyExists(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal View32 As Boolean, ByVal View64 As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function RegistrySaveKey(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal FileName As String, ByVal Flags As Integer, ByVal View32 As Boolean, ByVal View64 As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function RegistryRestoreKey(ByVal hKey As IntPtr, ByVal SubKey As String, ByVal FileName As String, ByVal View32 As Boolean, ByVal View64 As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function RegCreateKeyEx(ByVal hKey As IntPtr, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByRef phkResult As IntPtr, ByRef lpdwDisposition As Integer) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function RegCloseKey(ByVal hKey As IntPtr) As Integer
            Throw New NotImplementedException()
        End Function
    End Module
End Namespace
