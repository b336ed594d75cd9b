Namespace FVAPI_APP
    Public Module m_Process
        Public Function IsAdministrator() As Boolean
            Throw New NotImplementedException()
        End Function
        Public Sub ExecuteProcessAndExit(ByVal FileName As String, ByVal WindowStyle As System.Diagnostics.ProcessWindowStyle, ByVal Arguments As String, ByVal RunAsAdministrator As Boolean)
            Throw New NotImplementedException()
        End Sub
    End Module
End Namespace
