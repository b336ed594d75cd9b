Namespace FVAPI_APP
    Public Module m_Authorization
        Public Function DoFullAccessRegistryEntry(ByVal RegistryPath As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function DoFullAccessFileFolder(ByVal Folder As String) As Boolean
            Throw New NotImplementedException()
        End Function
    End Module
End Namespace
