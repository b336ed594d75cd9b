Namespace FVAPI_APP
    Public Module m_MyFunctions
        Public Function AddUsingDelimiter(ByVal Value As String, ByVal Text As String, ByVal Delimiter As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function ChNum(ByVal Text As String, ByVal Character As String) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function IsItNumber(ByVal Text As String) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function InCorrectDir(ByVal Folder As String) As String
            Throw New NotImplementedException()
        End Function
        Public Function ShellCopyFileFolder(ByVal Source As String, ByVal TargetFolder As String, ByVal RenameOnCollision As Boolean, ByVal AllowUndo As Boolean, ByVal NoConfirmation As Boolean, ByVal NoErrorUI As Boolean, ByVal Silent As Boolean, ByVal NoConfirmMkDir As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Sub ShellExplorerFolder(ByVal Folder As String)
            Throw New NotImplementedException()
        End Sub
    End Module
End Namespace
