' Stand-in for the maker's FVAPI_APP library, common dialog part: the dialog procedure type of a
' wizard page, and the two folder pickers (the Vista folder dialog and the older browse dialog),
' both over Windows Forms' FolderBrowserDialog.
Namespace FVAPI_APP
    Public Module m_CommonDialog
        Public Delegate Function DialogProc(ByVal hwndDlg As IntPtr, ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

        ''' <summary>
        ''' Returns the chosen folder, or "" when the dialog is cancelled.
        ''' </summary>
        Public Function GetBrowseForFolder(ByVal hWndOwner As IntPtr, ByVal InitialFolder As String, ByVal Title As String) As String
            Using dialog As New FolderBrowserDialog
                dialog.Description = Title
                If Len(InitialFolder) > 0 Then dialog.SelectedPath = InitialFolder
                If dialog.ShowDialog(ControlOf(hWndOwner)) = DialogResult.OK Then Return dialog.SelectedPath
            End Using
            Return ""
        End Function
    End Module

    ''' <summary>
    ''' The folder dialog: InitialFolder is where it opens, Folder what was chosen on OK.
    ''' </summary>
    Public Class ISelectFolderDialog
        Implements IDisposable

        Private ReadOnly dialog As New FolderBrowserDialog

        Public Property InitialFolder As String
        Public Property Folder As String

        Public Function ShowDialog(ByVal hWndOwner As IntPtr) As DialogResult
            If Len(InitialFolder) > 0 Then dialog.SelectedPath = InitialFolder
            Dim result As DialogResult = dialog.ShowDialog(ControlOf(hWndOwner))
            If result = DialogResult.OK Then Folder = dialog.SelectedPath
            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            dialog.Dispose()
        End Sub
    End Class
End Namespace
