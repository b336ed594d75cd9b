Namespace FVAPI_APP
    Public Module m_CommonDialog
        Public Delegate Function DialogProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

        Public Function GetBrowseForFolder(ByVal hWndOwner As IntPtr, ByVal InitialFolder As String, ByVal Title As String) As String
            Throw New NotImplementedException()
        End Function
    End Module

    Public Class ISelectFolderDialog
        Implements IDisposable
        Public Property InitialFolder As String
        Public Property Folder As String
        Public Function ShowDialog(ByVal hWndOwner As IntPtr) As DialogResult
            Throw New NotImplementedException()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
